' Holds the settings of one letter template, keyed by Code, and reads or writes them through
' stored procedures on a connection built from gConn. Read fills the fields from
' uspRetrieveLetter. The private Add and Update send the code, name, file name, recipient and day
' settings to uspInsertLetter or uspUpdateLetter. Every method closes its connection in Finally
' and, on error, passes the exception to ErrorHandler.UnhandledExceptionHandler and returns -1.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports NorteVo

Public Structure Letter
    Public Code As String
    Public Name As String
    Public Filename As String
    Public Recipient As String
    Public ActionDays As Integer
    Public RemindDays As Integer
    Public LinkedDate As String
    Public StatusPred As String
    Public StatusSucc As String
    Public AutoPrint As Boolean
    Public NoOfCopies As Integer
    Public NoOfUnits As Integer
    Public ShowPrintDialog As Boolean
    ''' <summary>
    ''' Code must be set before calling, as it is the only parameter. Returns the number of rows
    ''' found, 0 if none, or -1 on error. With several rows the last row's values win, and NULL
    ''' columns keep the field's earlier value.
    ''' </summary>
    Public Function Read() As Integer

        Dim Conn As New SqlConnection(gConn)
        Dim l_cmd As SqlCommand = Conn.CreateCommand
        l_cmd.CommandText = "uspRetrieveLetter"
        l_cmd.CommandType = CommandType.StoredProcedure
        l_cmd.Parameters.Add("@Code", SqlDbType.NVarChar, 10).Value = Code
        ' Read holds the running row count and is the value returned.
        Read = 0
        Try
            Conn.Open()
            Dim myReader As SqlDataReader = l_cmd.ExecuteReader

            While myReader.Read
                Read = Read + 1
                ' Column 0 is skipped, so Code keeps the value the caller supplied; columns 1 to
                ' 12 map to the fields in declaration order.
                If Not myReader.IsDBNull(1) Then
                    Name = myReader.GetString(1)
                End If
                If Not myReader.IsDBNull(2) Then
                    Filename = myReader.GetString(2)
                End If
                If Not myReader.IsDBNull(3) Then
                    Recipient = myReader.GetString(3)
                End If
                If Not myReader.IsDBNull(4) Then
                    ActionDays = myReader.GetInt32(4)
                End If
                If Not myReader.IsDBNull(5) Then
                    RemindDays = myReader.GetInt32(5)
                End If
                If Not myReader.IsDBNull(6) Then
                    LinkedDate = myReader.GetString(6)
                End If
                If Not myReader.IsDBNull(7) Then
                    StatusPred = myReader.GetString(7)
                End If
                If Not myReader.IsDBNull(8) Then
                    StatusSucc = myReader.GetString(8)
                End If
                ' AutoPrint is reset to False on each row and set only when the column's first
                ' character equals Y, since CChar keeps just the first character: "Yes" turns it
                ' on and "N" leaves it off.
                AutoPrint = False
                If Not myReader.IsDBNull(9) Then
                    If CChar(myReader.GetString(9)) = "Y" Then AutoPrint = True
                End If
                If Not myReader.IsDBNull(10) Then
                    NoOfCopies = myReader.GetInt32(10)
                End If
                If Not myReader.IsDBNull(11) Then
                    NoOfUnits = myReader.GetInt32(11)
                End If
                ' ShowPrintDialog follows the same first-character Y rule as AutoPrint.
                ShowPrintDialog = False
                If Not myReader.IsDBNull(12) Then
                    If CChar(myReader.GetString(12)) = "Y" Then ShowPrintDialog = True
                End If
            End While

            myReader.Close()

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return -1
        Finally
            ' Finally runs even after the Return -1 in Catch, so the connection is closed on every
            ' path.
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
            l_cmd.Dispose()
            l_cmd = Nothing
        End Try

        Return Read
    End Function
    ''' <summary>
    ''' Inserts a new letter row and returns 1 on success or -1 on error; being Private, it can be
    ''' reached only from within this structure.
    ''' </summary>
    Private Function Add() As Integer

        Dim Conn As New SqlConnection(gConn)
        Dim l_cmd As SqlCommand = Conn.CreateCommand
        l_cmd.CommandText = "uspInsertLetter"
        l_cmd.CommandType = CommandType.StoredProcedure

        l_cmd.Parameters.Add("@Code", SqlDbType.NVarChar, 10).Value = Code
        l_cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 50).Value = Name
        l_cmd.Parameters.Add("@FileName", SqlDbType.NVarChar, 50).Value = Filename
        l_cmd.Parameters.Add("@Recipient", SqlDbType.NVarChar, 30).Value = Recipient
        l_cmd.Parameters.Add("@ActionDays", SqlDbType.Int).Value = ActionDays
        l_cmd.Parameters.Add("@RemindDays", SqlDbType.Int).Value = RemindDays
        l_cmd.Parameters.Add("@LinkedDate", SqlDbType.NVarChar, 20).Value = LinkedDate

        Try
            Conn.Open()
            l_cmd.ExecuteNonQuery()
        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return -1
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
            l_cmd.Dispose()
            l_cmd = Nothing
        End Try

        Return 1
    End Function
    ''' <summary>
    ''' Sends the same seven values as Add to uspUpdateLetter, with Code as the key, and returns 1
    ''' on success or -1 on error.
    ''' </summary>
    Private Function Update() As Integer

        Dim Conn As New SqlConnection(gConn)
        Dim l_cmd As SqlCommand = Conn.CreateCommand
        l_cmd.CommandText = "uspUpdateLetter"
        l_cmd.CommandType = CommandType.StoredProcedure

        l_cmd.Parameters.Add("@Code", SqlDbType.NVarChar, 10).Value = Code
        l_cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 50).Value = Name
        l_cmd.Parameters.Add("@FileName", SqlDbType.NVarChar, 50).Value = Filename
        l_cmd.Parameters.Add("@Recipient", SqlDbType.NVarChar, 30).Value = Recipient
        l_cmd.Parameters.Add("@ActionDays", SqlDbType.Int).Value = ActionDays
        l_cmd.Parameters.Add("@RemindDays", SqlDbType.Int).Value = RemindDays
        l_cmd.Parameters.Add("@LinkedDate", SqlDbType.NVarChar, 20).Value = LinkedDate

        Try
            Conn.Open()
            l_cmd.ExecuteNonQuery()
        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return -1
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
            l_cmd.Dispose()
            l_cmd = Nothing
        End Try

        Return 1
    End Function

End Structure
