Imports System.Windows.Forms
Imports DevExpress.XtraTreeList.Nodes
Imports InsightCommon.SplashScreen_ProcessCommand

''' <summary>I21: the screens and form helpers.</summary>
Public Class FormsTests

    <Fact>
    Public Sub AboutScreen_ShowsVersionAndLogo()
        gAppVersionMajor = "5"
        gAppVersionMinor = "12"
        gCompanyName = "Test Ltd"
        Using form As New frmAbout
            form.Show()
            Assert.StartsWith("Insight Version 5.12", form.Controls.Find("Label1", False)(0).Text)
            Assert.NotNull(CType(form.Controls.Find("PictureEdit1", False)(0), PictureBox).Image)
        End Using
    End Sub

    <Fact>
    Public Sub SplashProgress_SetProgressMovesTheBar()
        Using splash As New SplashProgress
            splash.ProcessCommand(SplashProgress.SplashScreenCommand.SetProgress, 42.9)
            Assert.Equal(42, CType(splash.Controls.Find("progressBarControl1", False)(0), DevExpress.XtraEditors.ProgressBarControl).Position)
            Assert.NotNull(CType(splash.Controls.Find("pictureEdit1", False)(0), PictureBox).Image)
        End Using
    End Sub

    <Fact>
    Public Sub NodeSearch_FindsPartialOrFullMatches()
        Dim nodes = {"Smith Ltd", "smith", "Jones"}.Select(Function(n)
                                                             Dim node As New TreeListNode
                                                             node("Name") = n
                                                             Return node
                                                         End Function).ToList
        Dim searchPart As New MyNodeOperation_Search("smith ", "Name")
        Dim searchFull As New MyNodeOperation_Search("SMITH", "Name", True)
        nodes.ForEach(Sub(n)
                          searchPart.Execute(n)
                          searchFull.Execute(n)
                      End Sub)
        Assert.Equal(2, searchPart.SearchCount)
        Assert.Equal({nodes(1)}, searchFull.SearchList)
    End Sub

End Class
