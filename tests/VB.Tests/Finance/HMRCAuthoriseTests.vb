Imports System.Net
Imports System.Windows.Forms

Namespace Finance

    ''' <summary>I10/S20: with no token held, an HMRC call opens the authorise dialog; a timer acts on it as the user would.</summary>
    <Collection("Batch")>
    Public Class HMRCAuthoriseTests

        <Fact>
        Public Sub I10_Authorise_CallWithoutATokenAuthorisesThroughTheDialogAndStoresTheTokens()
            Dim branch = FinanceDb.Connect()
            gParameters = CommonFormsubs.LoadParameters() : gTestSystem = False : gAppName = "Insight" : gAppVersionMajor = "1" : gAppVersionMinor = "0.0.0" : gSerialNumber = "INS-0001" : gDeviceUserGUID = Guid.NewGuid().ToString()
            gmtdBASE_URL = MtdTests.Url : gmtdCLIENT_ID = "authorise-" & branch : gmtdCLIENT_SECRET = "secret" : gmtdCALLBACK_URL = MtdTests.Redirect
            gHMRC_VRN = "9" & branch.ToString("D8") : gHMRC_UserID = "user" : gHMRC_Password = "pwd"
            gHMRCAuthorisationAccessToken = Nothing : gHMRCAuthorisationRefreshToken = Nothing
            Dim shown = False
            Dim user As New Timer With {.Interval = 50}
            ' After the dialog, any further modal form (the failure message box) is closed so that a fault fails the test rather than hanging it.
            AddHandler user.Tick, Sub()
                                      Dim form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal AndAlso Not f.InvokeRequired)
                                      If form Is Nothing Then Return
                                      If shown OrElse TypeOf form IsNot SOLMELIN.frmHMRCAuthorise Then form.Close() : Return
                                      shown = True
                                      Dim request = CType(WebRequest.Create(form.Controls.OfType(Of LinkLabel)().Single().Text), HttpWebRequest)
                                      request.AllowAutoRedirect = False
                                      Using response = request.GetResponse()
                                          form.Controls.OfType(Of TextBox)().Single().Text = response.Headers("Location")
                                      End Using
                                      form.Controls.OfType(Of Button)().Single(Function(b) b.Text = "OK").PerformClick()
                                  End Sub
            user.Start()
            Try
                Dim open = CommonFormsubs.GetObligations(New Date(2018, 4, 1), New Date(2018, 6, 30), "O", 1024, 768, 800, 600)
                Assert.True(shown)
                Assert.Equal("18A2", Assert.Single(open.obligations).periodKey)
                Dim stored = CStr(Sql("SELECT TextValue FROM tblParameters WHERE Code = 10081 AND ID = 'TOKEN'"))
                Assert.Equal(gHMRCAuthorisationAccessToken, NorteVo.TDES.DecryptString(stored.Substring(0, stored.IndexOf("::"))))
            Finally
                user.Dispose()
                Sql("DELETE FROM tblParameters WHERE Code = 10081 AND ID = 'TOKEN'")
                gHMRCAuthorisationAccessToken = Nothing : gHMRCAuthorisationRefreshToken = Nothing : gHMRC_VRN = Nothing : gHMRC_UserID = Nothing
                FinanceDb.Clean(branch)
            End Try
        End Sub

    End Class

End Namespace
