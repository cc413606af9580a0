Imports System.Net

Namespace Finance

    ''' <summary>I10: HMRC MTD through CommonFormsubs against the web stand-in: obligations, submit, view, liabilities, payments, refreshed and stored tokens.</summary>
    <Collection("Batch")>
    Public Class MtdTests

        Friend Const Url As String = "http://127.0.0.1:8089/"
        Friend Const Redirect As String = "http://localhost/hmrc-callback"

        ''' <summary>Signs in at oauth/authorize as a browser would and trades the code through oAuthAPI.GetToken.</summary>
        Friend Shared Function UserToken(pClientId As String, pSecret As String) As SOLMELIN.oAuth.tokenResponse
            Dim request = CType(WebRequest.Create(Url & "oauth/authorize?response_type=code&client_id=" & pClientId & "&scope=read:vat+write:vat&redirect_uri=" & Uri.EscapeDataString(Redirect)), HttpWebRequest)
            request.AllowAutoRedirect = False
            Dim location As String
            Using response = request.GetResponse()
                location = response.Headers("Location")
            End Using
            Return New SOLMELIN.oAuth.oAuthAPI().GetToken(location.Substring(location.IndexOf("code=") + 5), Url, pClientId, pSecret, Redirect)
        End Function

        Friend Shared Sub Post(pPath As String, pJson As String)
            Using client As New WebClient()
                client.Headers(HttpRequestHeader.ContentType) = "application/json"
                client.UploadString(Url & pPath, pJson)
            End Using
        End Sub

        <Fact>
        Public Sub I10_Mtd_SubmitsTheGeneratedReturnAndRefreshesAnExpiredToken()
            Dim branch = FinanceDb.Connect()
            Dim client = "fin-" & branch
            Dim token = UserToken(client, "secret")
            gParameters = CommonFormsubs.LoadParameters() : gTestSystem = False : gAppName = "Insight" : gAppVersionMajor = "1" : gAppVersionMinor = "0.0.0" : gSerialNumber = "INS-0001" : gDeviceUserGUID = Guid.NewGuid().ToString()
            gmtdBASE_URL = Url : gmtdCLIENT_ID = client : gmtdCLIENT_SECRET = "secret" : gmtdCALLBACK_URL = Redirect
            gHMRC_VRN = "9" & branch.ToString("D8") : gHMRC_UserID = "user" : gHMRC_Password = "pwd"
            gHMRCAuthorisationAccessToken = token.access_token : gHMRCAuthorisationRefreshToken = token.refresh_token
            Try
                Dim open = CommonFormsubs.GetObligations(New Date(2018, 4, 1), New Date(2018, 12, 31), "O", 1024, 768, 800, 600)
                Dim first = open.obligations(0)
                Assert.Equal("18A2", first.periodKey)
                FinanceDb.NewIncome(branch, "Sales", New Date(2018, 5, 1), 500D, False)
                Dim id = CommonFormsubs.GenerateVATReturn("SYSTEM", branch, "Test", first.startDate, first.endDate, "Standard")
                CommonFormsubs.UpdateVATReturnHMRCObligation("SYSTEM", id, first)
                Dim request As New SOLMELIN.HMRC.VAT.returnsRequest With {.periodKey = first.periodKey, .vatDueSales = 100, .totalVatDue = 100, .netVatDue = 100, .totalValueSalesExVAT = 500, .finalised = True}
                Dim receipt = CommonFormsubs.SubmitVATReturn(id, first.startDate, first.endDate, request, 1024, 768, 800, 600)
                CommonFormsubs.UpdateVATReturnHMRCSubmission("SYSTEM", id, receipt)
                Assert.Equal(receipt.ReceiptID, Sql("SELECT ReceiptID FROM tblVATReturn WHERE ID = @p0 AND PeriodKey = '18A2' AND OnlineStatus = 'F' AND DueDate = '2018-08-06'", id))
                Assert.Equal(100.0, CommonFormsubs.ViewVATReturn("18A2", 1024, 768, 800, 600).vatDueSales)
                Assert.Equal(100.0, Assert.Single(CommonFormsubs.GetLiabilities(New Date(2018, 4, 1), New Date(2018, 6, 30), 1024, 768, 800, 600).liabilities).outstandingAmount)
                Post("_admin/vat/" & gHMRC_VRN & "/payments", "{""amount"": 100, ""received"": ""2018-08-01""}")
                Assert.Equal(100.0, Assert.Single(CommonFormsubs.GetPayments(New Date(2018, 7, 1), New Date(2018, 8, 31), 1024, 768, 800, 600).payments).amount)

                Post("_admin/oauth/expire?access_token=" & gHMRCAuthorisationAccessToken, "")
                Dim stillOpen = CommonFormsubs.GetObligations(New Date(2018, 4, 1), New Date(2018, 12, 31), "O", 1024, 768, 800, 600)
                Assert.Equal({"18A3", "18A4"}, stillOpen.obligations.Select(Function(o) o.periodKey))
                Assert.NotEqual(token.access_token, gHMRCAuthorisationAccessToken)
                Dim stored = CStr(Sql("SELECT TextValue FROM tblParameters WHERE Code = 10081 AND ID = 'TOKEN'"))
                Dim parts = stored.Split({"::"}, StringSplitOptions.None)
                Assert.Equal({gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken}, parts.Select(Function(p) NorteVo.TDES.DecryptString(p)))
            Finally
                Sql("DELETE FROM tblParameters WHERE Code = 10081 AND ID = 'TOKEN'")
                gHMRCAuthorisationAccessToken = Nothing : gHMRCAuthorisationRefreshToken = Nothing : gHMRC_VRN = Nothing : gHMRC_UserID = Nothing
                FinanceDb.Clean(branch)
            End Try
        End Sub

    End Class

End Namespace
