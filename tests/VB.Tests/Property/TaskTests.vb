Namespace PropertyArea

    ''' <summary>I18: tasks and checklists through InsightCommon's Task, ChecklistData and CommonFormsubs.</summary>
    Public Class TaskTests

        Public Sub New()
            Connect()
        End Sub

        Private Shared Function NewTask(pType As Char, pStatus As Char, pReference As String, Optional pText As String = "Call the tenant") As InsightCommon.Task
            Dim t As New InsightCommon.Task
            t.Initialise()
            t.Type = pType : t.Status = pStatus : t.UserID = "SYSTEM" : t.LinkedReference = pReference : t.TaskDetails = pText : t.Priority = "H"c
            t.DueDate = Today.AddDays(7) : t.AutoReminder = True
            t.AddTask("SYSTEM")
            Return t
        End Function

        Private Shared Function ReadTask(pID As Integer) As InsightCommon.Task
            Dim t As New InsightCommon.Task
            t.Initialise()
            t.ID = pID
            t.Read()
            Return t
        End Function

        <Fact>
        Public Sub I18_Task_AddReadUpdateCompleteAndDelete()
            Dim orgID = NewTenant("Task Client")
            Dim t = NewTask("U"c, "N"c, orgID)
            Try
                Dim read = ReadTask(t.ID)
                Assert.Equal(("N"c, "U"c, orgID, "Call the tenant", "H"c, Today.AddDays(7), Today.AddDays(2), True, "Task Client"),
                             (read.Status, read.Type, read.LinkedReference, read.TaskDetails, read.Priority, read.DueDate, read.ReminderDate, read.AutoReminder, read.LinkedDescription))
                read.TaskDetails = "Call the tenant again"
                read.Priority = "L"c
                Assert.Equal(1, read.UpdateTask("SYSTEM"))
                read = ReadTask(t.ID)
                Assert.Equal(("Call the tenant again", "L"c, True), (read.TaskDetails, read.Priority, read.AutoReminder))
                Assert.Equal(1, read.CompleteTask("SYSTEM"))
                read = ReadTask(t.ID)
                Assert.Equal(("C"c, Today), (read.Status, read.CompletedDate))
                Assert.Equal({t.ID}, CommonFormsubs.GetTasks(orgID, Nothing, "U"c, False, Nothing).Select(Function(x) x.ID).ToArray)
                Assert.Equal(1, read.DeleteTask())
                Assert.Equal(0, ReadTask(t.ID).Read())
            Finally
                Sql("DELETE FROM tblTask WHERE LinkedReference = @p0", orgID)
                Sql("DELETE FROM tblOrganisation WHERE ID = @p0", orgID)
            End Try
        End Sub

        <Fact>
        Public Sub UpdateTaskCheck_CompletesAndReopens_AndSkipsATaskAlreadyInThatState()
            Dim reference = Key("R")
            Dim t = ReadTask(NewTask("U"c, "N"c, reference).ID)
            Try
                Assert.Equal(1, CommonFormsubs.UpdateTaskCheck(t, True, "SYSTEM"))
                Dim done = ReadTask(t.ID)
                Assert.Equal(("C"c, Today), (done.Status, done.CompletedDate))
                Assert.Equal(0, CommonFormsubs.UpdateTaskCheck(done, True, "SYSTEM"))
                Assert.Equal(1, CommonFormsubs.UpdateTaskCheck(done, False, "SYSTEM"))
                Dim reopened = ReadTask(t.ID)
                Assert.Equal(("N"c, Date.MinValue), (reopened.Status, reopened.CompletedDate))
            Finally
                Sql("DELETE FROM tblTask WHERE LinkedReference = @p0", reference)
            End Try
        End Sub

        <Fact>
        Public Sub DeleteTasks_RemovesOnlyTheTypeAndStatusAsked()
            Dim reference = Key("R")
            NewTask("Z"c, "A"c, reference) : NewTask("Z"c, "N"c, reference) : NewTask("Y"c, "A"c, reference)
            Dim left = Function(pType As Char) CommonFormsubs.GetTasks(reference, Nothing, pType, False, Nothing).Select(Function(x) x.Status).ToArray
            Try
                Assert.Equal(1, CommonFormsubs.DeleteTasks("Z"c, "A"c))
                Assert.Equal({"N"c}, left("Z"c))
                Assert.Equal({"A"c}, left("Y"c))
                CommonFormsubs.DeleteTasks("Z"c, vbNullChar)
                Assert.Empty(left("Z"c))
            Finally
                Sql("DELETE FROM tblTask WHERE LinkedReference = @p0", reference)
            End Try
        End Sub

        <Fact>
        Public Sub SaveAppointmentTask_KeepsOneTaskPerReferenceAndText_AndDeleteByReferenceRemovesIt()
            Dim reference = Key("R")
            Try
                CommonFormsubs.SaveAppointmentTask(reference, "Inspection", Today.AddDays(20))
                CommonFormsubs.SaveAppointmentTask(reference, "Inspection", Today.AddDays(40))
                Dim found = CommonFormsubs.GetTasks(reference, Nothing, vbNullChar, False, Nothing)
                Assert.Equal({("Inspection", Today.AddDays(40), Today.AddDays(10), "I"c, "SYSTEM")},
                             found.Select(Function(x) (x.TaskDetails, x.DueDate, x.ReminderDate, x.Type, x.UserID)).ToArray)
                Dim t As New InsightCommon.Task With {.LinkedReference = reference, .TaskDetails = "Inspection"}
                t.DeleteTaskByLinkedReference()
                Assert.Empty(CommonFormsubs.GetTasks(reference, Nothing, vbNullChar, False, Nothing))
            Finally
                Sql("DELETE FROM tblTask WHERE LinkedReference = @p0", reference)
            End Try
        End Sub

        <Fact>
        Public Sub ChecklistData_ListsTheLinesOfTheKind_AndSavesOneAnswerPerLine()
            Dim kind = Key("K"), entity = Key("E")
            For Each line In {(kind, "Gas safety", 0), (Nothing, "Keys", 1), (kind & "X", "Fire doors", 0)}
                Sql("INSERT INTO tblCheckList (EntityType, TypeOfEntity, Title, Sequence, WarnIfNotComplete) VALUES ('Q', @p0, @p1, @p2, @p2)", line.Item1, line.Item2, line.Item3)
            Next
            Try
                Dim lines = CommonFormsubs.GetChecklistData(entity, "Q"c, kind)
                Assert.Equal({("Gas safety", False, 0), ("Keys", True, 0)}, lines.Select(Function(l) (l.Title, l.WarnIfNotComplete, l.DataID)).ToArray)
                Dim answer = lines(0)
                answer.EntityID = entity : answer.Date = Today : answer.Notes = "Certificate seen"
                answer.Update("SYSTEM")
                Dim first = answer.DataID
                answer.DataID = 0 : answer.Notes = "Certificate renewed"
                answer.Update("SYSTEM")
                Assert.Equal(first, answer.DataID)
                Dim saved = CommonFormsubs.GetChecklistData(entity, "Q"c, kind).First(Function(l) l.Title = "Gas safety")
                Assert.Equal((first, entity, Today, "Certificate renewed", "SYSTEM"), (saved.DataID, saved.EntityID, saved.Date, saved.Notes, saved.LastUpdatedUser))
            Finally
                Sql("DELETE d FROM tblCheckListData d JOIN tblCheckList c ON c.ID = d.CheckListID WHERE c.EntityType = 'Q' AND d.EntityID = @p0", entity)
                Sql("DELETE FROM tblCheckList WHERE EntityType = 'Q' AND (TypeOfEntity LIKE CONCAT(@p0, '%') OR (TypeOfEntity IS NULL AND Title = 'Keys'))", kind)
            End Try
        End Sub

    End Class

End Namespace
