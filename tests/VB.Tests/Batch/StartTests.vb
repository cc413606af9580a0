Imports System.IO
Imports System.Net

''' <summary>B1 (start: version check, settings, parameters, batch user, branches) of InsightBatchProcess.</summary>
<Collection("Batch")>
Public Class StartTests

    Private Const FirstJob As String = "Processsing ProcessRecurringPayments"

    <Fact>
    Public Sub B1_SeededDatabase_PassesStartUp()
        Dim output = Run()
        Assert.Contains("Branch ID:  1", output)
        Assert.Contains(FirstJob, output)
        Assert.Contains("Process Completed", output)
    End Sub

    <Fact>
    Public Sub B1_WrongPassword_DoesNotStart()
        Dim output = Run(NorteVo.TDES.EncryptString("wrong"))
        Assert.Contains("Process Unable to start - Unable to connect to the Database server", output)
        Assert.DoesNotContain(FirstJob, output)
    End Sub

    <Fact>
    Public Sub B1_OneBranch_IsRefused()
        Sql("UPDATE tblParameters SET Code = -50 WHERE Code = 50 AND ID <> '1'")
        Try
            Dim output = Run()
            Assert.Contains("Please setup branches in the System Parameters", output)
            Assert.DoesNotContain(FirstJob, output)
        Finally
            Sql("UPDATE tblParameters SET Code = 50 WHERE Code = -50")
        End Try
    End Sub

    <Fact>
    Public Sub B1_MissingBatchUser_IsRefused()
        Dim saved = Sql("SELECT SettingValue FROM tblSettings WHERE SettingName = 'UserIDForBatch'")
        Sql("UPDATE tblSettings SET SettingValue = 'NOBODY' WHERE SettingName = 'UserIDForBatch'")
        Try
            Dim output = Run()
            Assert.Contains("SYSTEM User not setup", output)
            Assert.DoesNotContain(FirstJob, output)
        Finally
            Sql("UPDATE tblSettings SET SettingValue = @p0 WHERE SettingName = 'UserIDForBatch'", saved)
        End Try
    End Sub

End Class
