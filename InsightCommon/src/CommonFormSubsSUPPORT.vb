' Wraps the HMRC VAT API calls for viewing a return, listing liabilities and listing payments,
' together with the interactive authorisation and token storage they depend on. It also holds two
' stored-procedure helpers, one for e-mail lookup and one for quotation expiry. The three VAT
' functions share one pattern: load settings if the user ID or VRN is empty, get an access token
' through HMRCAuthorise when none is held, call the API, and on an UnauthorisedException refresh
' the token, save it with UpdateHMRCAuthorisationsinDB and retry once. Token state lives in the
' globals gHMRCAuthorisationAccessToken and gHMRCAuthorisationRefreshToken. The refresh,
' reauthorise and failure paths rewrite those globals and save them to the database, so later
' calls and sessions see the same pair. Most failures are reported through ErrorHandler and reach
' callers as Nothing or False rather than as exceptions; ExpireQuotations is the exception and
' lets SQL errors through.
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Math
Imports NorteVo
Imports FluentFTP
Imports System.Net.Mail
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports InsightCommon.CommonScheduler
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Columns
Imports MimeKit
Imports SOLMELIN.HMRC.VAT
Imports SOLMELIN.HMRC

Partial Public Module CommonFormsubs

    ''' <summary>
    ''' Returns the VAT return for pPeriodKey, or Nothing when authorisation is declined or any call
    ''' fails. The screen and form sizes are passed straight through to each API request. Unlike
    ''' GetLiabilities and GetPayments, it does not stop with a message when the user ID or VRN is
    ''' still empty after loading settings.
    ''' </summary>
    Public Function ViewVATReturn(pPeriodKey As String, pScreenWidth As Integer, pScreenHeight As Integer, pFormWidth As Integer, pFormHeight As Integer) As returnsRequest
        Dim VATAPIobj As New VATAPI
        Dim VatRetReq As New returnsRequest
        Dim blnAuthorised As Boolean
        ' VB string comparison treats Nothing and "" as equal, so settings are reloaded when
        ' either value is unset or blank.
        If gHMRC_UserID = vbNullString OrElse gHMRC_VRN = vbNullString Then
            LoadHMRCmtdSettings()
        End If

        ' With no token held, the user must authorise interactively first. A declined or failed
        ' authorisation ends the call with Nothing before any API request is made.
        If gHMRCAuthorisationAccessToken = vbNullString Then
            blnAuthorised = HMRCAuthorise()
            If blnAuthorised = False Then
                Return Nothing
            End If
        End If

        Try
            ' On the test system the caller's period key is replaced by a fixed one, because the
            ' test service accepts only that key.
            If gTestSystem Then pPeriodKey = "18A2"      ' Test system only accepts these period keys
            ' The tokens are read from the globals at call time, so the retry below picks up
            ' whatever the refresh or reauthorisation put there.
            VatRetReq = VATAPIobj.viewVATReturn(gTestSystem, vbNullString, gmtdBASE_URL, gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken, gHMRC_VRN, pPeriodKey, vbNullString, gDeviceUserGUID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gSerialNumber, pScreenWidth, pScreenHeight, pFormWidth, pFormHeight)
        Catch ex As UnauthorisedException
            Try
                ' This is the first recovery step: exchange the refresh token for a new pair,
                ' replace both globals and save them, so later calls and later sessions use the
                ' new tokens.
                Dim tokenResp As SOLMELIN.oAuth.tokenResponse = New SOLMELIN.oAuth.oAuthAPI().RefreshToken(gHMRCAuthorisationRefreshToken, gmtdBASE_URL, gmtdCLIENT_ID, gmtdCLIENT_SECRET, gmtdCALLBACK_URL)
                gHMRCAuthorisationAccessToken = tokenResp.access_token
                gHMRCAuthorisationRefreshToken = tokenResp.refresh_token

                'save AccessToken and RefreshToken to Database
                UpdateHMRCAuthorisationsinDB(gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken)

            Catch exex As Exception
                ' If the refresh itself throws, fall back to the interactive dialog. HMRCAuthorise
                ' saves its own result, and a refusal returns Nothing without retrying.
                blnAuthorised = HMRCAuthorise()
                If blnAuthorised = False Then
                    Return Nothing
                End If

            End Try
            ' There is exactly one retry with the new token and no further loop, so a second
            ' rejection ends the attempt.
            Try
                VatRetReq = VATAPIobj.viewVATReturn(gTestSystem, vbNullString, gmtdBASE_URL, gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken, gHMRC_VRN, pPeriodKey, vbNullString, gDeviceUserGUID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gSerialNumber, pScreenWidth, pScreenHeight, pFormWidth, pFormHeight)

            Catch uaex As UnauthorisedException
                ' A token that is rejected even after refresh or reauthorisation is discarded.
                ' Clearing both globals and the stored value sends the next VAT call straight into
                ' HMRCAuthorise.
                gHMRCAuthorisationAccessToken = vbNullString
                gHMRCAuthorisationRefreshToken = vbNullString

                'save AccessToken and RefreshToken to Database
                UpdateHMRCAuthorisationsinDB(gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken)
                VatRetReq = Nothing
            Catch iex1 As Exception
                ' Errors on the retry that are not authorisation errors are reported by
                ' ErrorHandler, and the caller receives Nothing.
                ErrorHandler.UnhandledExceptionHandler(iex1, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, vbNullString, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
                VatRetReq = Nothing
            End Try
        Catch iex As Exception
            ' Catches any failure from the first call other than UnauthorisedException. Such a
            ' failure gets no retry.
            ErrorHandler.UnhandledExceptionHandler(iex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, vbNullString, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            VatRetReq = Nothing
        End Try

        Return VatRetReq

    End Function

    ''' <summary>
    ''' Fetches VAT liabilities for the VRN between pStartDate and pEndDate using the
    ''' MULTIPLE_LIABILITIES request type. It follows the same authorise, call, refresh and
    ''' retry-once flow as ViewVATReturn and returns Nothing on any failure.
    ''' </summary>
    Public Function GetLiabilities(pStartDate As Date, pEndDate As Date, pScreenWidth As Integer, pScreenHeight As Integer, pFormWidth As Integer, pFormHeight As Integer) As liabilitiesResponse
        Dim VATAPIobj As New VATAPI
        Dim VatLiabResp As New liabilitiesResponse
        Dim blnAuthorised As Boolean
        If gHMRC_UserID = vbNullString OrElse gHMRC_VRN = vbNullString Then
            LoadHMRCmtdSettings()
        End If

        ' The settings are checked again after loading because they may still be missing. In that
        ' case the user is told to complete the VAT settings, and no authorisation dialog is
        ' shown.
        If gHMRC_VRN = vbNullString Or gHMRC_UserID = vbNullString Then
            XtraMessageBox.Show("VAT User ID and VRN not setup in VAT Settigns pages. Please setup before continuing", "VAT Settings not setup", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return Nothing
        End If

        If gHMRCAuthorisationAccessToken = vbNullString Then
            blnAuthorised = HMRCAuthorise()
            If blnAuthorised = False Then
                Return Nothing
            End If
        End If

        Try
            If gTestSystem Then
                ' The test service accepts only a fixed date range, so the caller's dates are
                ' overwritten on the test system. Both the first call and the retry then use the
                ' overwritten dates.
                pStartDate = New DateTime(2017, 4, 5)             ' Test system only accepting these values
                pEndDate = New DateTime(2017, 12, 31)             ' Test system only accepting these values
            End If
            VatLiabResp = VATAPIobj.retrieveVATliabilities(gTestSystem, "MULTIPLE_LIABILITIES", gmtdBASE_URL, gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken, gHMRC_VRN, pStartDate, pEndDate, vbNullString, gDeviceUserGUID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gSerialNumber, pScreenWidth, pScreenHeight, pFormWidth, pFormHeight)
        Catch ex As UnauthorisedException
            ' Same refresh-then-reauthorise recovery as in ViewVATReturn. The refreshed pair
            ' replaces the globals and is saved before the retry.
            Try
                Dim tokenResp As SOLMELIN.oAuth.tokenResponse = New SOLMELIN.oAuth.oAuthAPI().RefreshToken(gHMRCAuthorisationRefreshToken, gmtdBASE_URL, gmtdCLIENT_ID, gmtdCLIENT_SECRET, gmtdCALLBACK_URL)
                gHMRCAuthorisationAccessToken = tokenResp.access_token
                gHMRCAuthorisationRefreshToken = tokenResp.refresh_token

                'save AccessToken and RefreshToken to Database
                UpdateHMRCAuthorisationsinDB(gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken)

            Catch exex As Exception
                blnAuthorised = HMRCAuthorise()
                If blnAuthorised = False Then
                    Return Nothing
                End If

            End Try
            Try
                VatLiabResp = VATAPIobj.retrieveVATliabilities(gTestSystem, "MULTIPLE_LIABILITIES", gmtdBASE_URL, gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken, gHMRC_VRN, pStartDate, pEndDate, vbNullString, gDeviceUserGUID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gSerialNumber, pScreenWidth, pScreenHeight, pFormWidth, pFormHeight)

            Catch uaex As UnauthorisedException
                ' Tokens rejected after recovery are cleared in memory and in the database, so the
                ' next request starts with interactive authorisation.
                gHMRCAuthorisationAccessToken = vbNullString
                gHMRCAuthorisationRefreshToken = vbNullString

                'save AccessToken and RefreshToken to Database
                UpdateHMRCAuthorisationsinDB(gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken)
                VatLiabResp = Nothing
            Catch iex1 As Exception
                ErrorHandler.UnhandledExceptionHandler(iex1, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, vbNullString, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
                VatLiabResp = Nothing
            End Try
        Catch iex As Exception
            ErrorHandler.UnhandledExceptionHandler(iex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, vbNullString, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            VatLiabResp = Nothing
        End Try

        Return VatLiabResp

    End Function

    ''' <summary>
    ''' Fetches VAT payments between the dates with the MULTIPLE_PAYMENTS request type. It uses the
    ''' same settings check, authorisation and single-retry flow as GetLiabilities, and returns
    ''' Nothing on failure.
    ''' </summary>
    Public Function GetPayments(pStartDate As Date, pEndDate As Date, pScreenWidth As Integer, pScreenHeight As Integer, pFormWidth As Integer, pFormHeight As Integer) As paymentResponse
        Dim VATAPIobj As New VATAPI
        Dim VatPayResp As New paymentResponse
        Dim blnAuthorised As Boolean

        If gHMRC_UserID = vbNullString OrElse gHMRC_VRN = vbNullString Then
            LoadHMRCmtdSettings()
        End If

        If gHMRC_VRN = vbNullString Or gHMRC_UserID = vbNullString Then
            XtraMessageBox.Show("VAT User ID and VRN not setup in VAT Settigns pages. Please setup before continuing", "VAT Settings not setup", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return Nothing
        End If

        If gHMRCAuthorisationAccessToken = vbNullString Then
            blnAuthorised = HMRCAuthorise()
            If blnAuthorised = False Then
                Return Nothing
            End If
        End If

        ' The caller's dates are replaced by the fixed test range before both the first call and
        ' any retry.
        If gTestSystem Then
            pStartDate = New DateTime(2017, 4, 5)             ' Test system only accepting these values
            pEndDate = New DateTime(2017, 12, 31)             ' Test system only accepting these values
        End If
        Try
            VatPayResp = VATAPIobj.retrieveVATPayments(gTestSystem, "MULTIPLE_PAYMENTS", gmtdBASE_URL, gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken, gHMRC_VRN, pStartDate, pEndDate, vbNullString, gDeviceUserGUID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gSerialNumber, pScreenWidth, pScreenHeight, pFormWidth, pFormHeight)
        Catch ex As UnauthorisedException
            Try
                ' Same recovery as the other VAT calls: refresh and save the pair, or reauthorise
                ' interactively if the refresh throws.
                Dim tokenResp As SOLMELIN.oAuth.tokenResponse = New SOLMELIN.oAuth.oAuthAPI().RefreshToken(gHMRCAuthorisationRefreshToken, gmtdBASE_URL, gmtdCLIENT_ID, gmtdCLIENT_SECRET, gmtdCALLBACK_URL)
                gHMRCAuthorisationAccessToken = tokenResp.access_token
                gHMRCAuthorisationRefreshToken = tokenResp.refresh_token

                'save AccessToken and RefreshToken to Database
                UpdateHMRCAuthorisationsinDB(gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken)

            Catch exex As Exception
                blnAuthorised = HMRCAuthorise()
                If blnAuthorised = False Then
                    Return Nothing
                End If

            End Try
            Try
                VatPayResp = VATAPIobj.retrieveVATPayments(gTestSystem, "MULTIPLE_PAYMENTS", gmtdBASE_URL, gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken, gHMRC_VRN, pStartDate, pEndDate, vbNullString, gDeviceUserGUID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gSerialNumber, pScreenWidth, pScreenHeight, pFormWidth, pFormHeight)

            Catch uaex As UnauthorisedException
                ' Tokens still rejected after recovery are wiped here and in the stored record.
                gHMRCAuthorisationAccessToken = vbNullString
                gHMRCAuthorisationRefreshToken = vbNullString

                'save AccessToken and RefreshToken to Database
                UpdateHMRCAuthorisationsinDB(gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken)
                VatPayResp = Nothing
            Catch iex1 As Exception
                ErrorHandler.UnhandledExceptionHandler(iex1, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, vbNullString, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
                VatPayResp = Nothing
            End Try
        Catch iex As Exception
            ErrorHandler.UnhandledExceptionHandler(iex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, vbNullString, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            VatPayResp = Nothing
        End Try

        Return VatPayResp

    End Function

    ''' <summary>
    ''' Runs the interactive authorisation-code dialog and stores the resulting tokens in the
    ''' globals. It returns True only when a non-empty access token was obtained. The existing
    ''' tokens are cleared first, so a cancelled or failed dialog leaves both globals empty. The
    ''' Finally block then writes that state, empty or new, to the database on every exit, including
    ''' the Catch that returns False.
    ''' </summary>
    Public Function HMRCAuthorise() As Boolean
        Try
            gHMRCAuthorisationAccessToken = vbNullString
            gHMRCAuthorisationRefreshToken = vbNullString

            Using hmrcAuthoriseForm = New SOLMELIN.frmHMRCAuthorise
                hmrcAuthoriseForm.isTest = gTestSystem
                hmrcAuthoriseForm.base_URL = gmtdBASE_URL
                hmrcAuthoriseForm.redirect_uri = gmtdCALLBACK_URL
                hmrcAuthoriseForm.client_id = gmtdCLIENT_ID
                hmrcAuthoriseForm.client_secret = gmtdCLIENT_SECRET
                hmrcAuthoriseForm.grant_type = "authorization_code"
                hmrcAuthoriseForm.scope = "read:vat write:vat"
                hmrcAuthoriseForm.userId = gHMRC_UserID
                ' An empty or missing password is passed as vbNullString; otherwise the configured
                ' password is handed to the dialog.
                If String.IsNullOrEmpty(gHMRC_Password) = True Then
                    hmrcAuthoriseForm.password = vbNullString
                Else
                    hmrcAuthoriseForm.password = gHMRC_Password
                End If

                ' ShowDialog blocks until the form closes. Only then are its accesstoken,
                ' refreshtoken and errorcode properties read.
                hmrcAuthoriseForm.ShowDialog()
                If hmrcAuthoriseForm.accesstoken IsNot Nothing Then
                    gHMRCAuthorisationAccessToken = hmrcAuthoriseForm.accesstoken
                    gHMRCAuthorisationRefreshToken = hmrcAuthoriseForm.refreshtoken

                Else
                    ' On failure the form's errorcode is shown to the user, and the globals stay
                    ' empty from the reset above.
                    MessageBox.Show("You have not granted Insight access to your VAT Records and Insight is unable to connect with the HMRC Services" & Environment.NewLine & Environment.NewLine & "Error Code: " & hmrcAuthoriseForm.errorcode & Environment.NewLine & Environment.NewLine & "Please try again and login and grant Insight access ", "Authorisation Failed", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                End If

            End Using

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, vbNullString, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return False
        Finally
            ' save to Database
            UpdateHMRCAuthorisationsinDB(gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken)

        End Try

        ' Because Nothing and "" compare equal here, a dialog that returned an empty-string token
        ' also yields False.
        If gHMRCAuthorisationAccessToken = vbNullString Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Saves the token pair as the TOKEN entry of the HMRC MTD parameter record. Each token is
    ''' encrypted separately with TDES.EncryptString and the two are joined with "::"; for tokens A
    ''' and R the stored text is EncryptString(A) &amp; "::" &amp; EncryptString(R). An empty or
    ''' missing access token stores an empty string, which is how the reset paths clear the stored
    ''' tokens. Returns False after reporting any error.
    ''' </summary>
    Public Function UpdateHMRCAuthorisationsinDB(pHMRCAuthorisationAccessToken As String, pHMRCAuthorisationRefreshToken As String) As Boolean
        Try
            Dim parm As Parms = New Parms
            parm.Initialise()
            parm.Code = SOLMELIN.MyEnums.Parm_HMRCMTD
            parm.ID = "TOKEN"

            ' Only the access token decides the branch; the refresh token is encrypted whenever an
            ' access token is present.
            If String.IsNullOrEmpty(pHMRCAuthorisationAccessToken) Then
                parm.TextValue = ""
            Else
                parm.TextValue = TDES.EncryptString(pHMRCAuthorisationAccessToken) & "::" & TDES.EncryptString(pHMRCAuthorisationRefreshToken)
            End If

            parm.UpdateParmRecord(gUser.ID, True)
            parm = Nothing
        Catch iex As Exception
            ErrorHandler.UnhandledExceptionHandler(iex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, vbNullString, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns True when uspCheckEmailExists reports one or more matching records for the e-mail
    ''' address and person type, excluding pExcludeThirdPartyID. The count comes back as the
    ''' procedure's return value, not as a result set.
    ''' </summary>
    Public Function CheckEmailExists(pTypefPerson As String, pEmailAddress As String, pExcludeThirdPartyID As String) As Boolean
        Dim intRecs As Integer = 0
        Dim cn As New System.Data.SqlClient.SqlConnection(gConn)
        Dim cm As SqlCommand = cn.CreateCommand

        cm.Parameters.Add("@EmailAddress", SqlDbType.NVarChar, 250).Value = pEmailAddress
        cm.Parameters.Add("@TypeOfPerson", SqlDbType.NVarChar, 10).Value = pTypefPerson
        cm.Parameters.Add("@ExcludeThirdPartyID", SqlDbType.NVarChar, 10).Value = pExcludeThirdPartyID
        ' The ReturnValue direction captures the procedure's RETURN value, which is read after
        ' ExecuteNonQuery.
        cm.Parameters.Add("@TotalRecs", SqlDbType.Int).Direction = ParameterDirection.ReturnValue

        cm.CommandText = "uspCheckEmailExists"
        cm.CommandType = CommandType.StoredProcedure

        Try
            cn.Open()

            cm.ExecuteNonQuery()

            intRecs = CInt(cm.Parameters("@TotalRecs").Value)

        Catch iex As Exception
            ' On any error intRecs stays 0, so after reporting, the function answers False, the
            ' same answer as when no match is found.
            ErrorHandler.UnhandledExceptionHandler(iex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, vbNullString, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            ' The connection and command are released in Finally, so they are disposed whether or
            ' not the call succeeded.
            cn.Close()
            cn.Dispose()
            cn = Nothing
            cm.Dispose()
            cm = Nothing
        End Try

        ' Any positive count, for example 2 duplicates, gives True; 0 gives False.
        If intRecs > 0 Then
            CheckEmailExists = True
        Else
            CheckEmailExists = False
        End If

    End Function

    ''' <summary>
    ''' Runs uspExpireQuotations and returns whatever rows it selects in a new DataTable. An empty
    ''' table is returned when the procedure selects nothing.
    ''' </summary>
    Public Function ExpireQuotations() As DataTable
        Dim dt As New DataTable
        Dim cn As New System.Data.SqlClient.SqlConnection(gConn)
        Dim cm As SqlCommand = cn.CreateCommand

        cm.CommandText = "uspExpireQuotations"
        cm.CommandType = CommandType.StoredProcedure
        Dim da As New SqlDataAdapter(cm)

        Try
            cn.Open()

            ' Fill leaves an already opened connection open, so the Finally below is what closes
            ' it.
            da.Fill(dt)

        Catch sqlex As SqlException
            ' SqlException is rethrown with Throw, keeping the original stack trace. Unlike the
            ' other functions here, errors reach the caller instead of ErrorHandler, and the
            ' Finally still disposes the connection, adapter and command.
            Throw
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            da.Dispose()
            da = Nothing
            cm.Dispose()
            cm = Nothing

        End Try
        Return dt
    End Function

End Module
