Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO

''' <summary>Runs InsightBatchProcess.exe for branch 1 against the database stubs/start.sh loads, and reads or changes that database.</summary>
Friend Module BatchRun

    Friend ReadOnly Conn As String = If(Environment.GetEnvironmentVariable("INSIGHT_TEST_CONN"), "Server=127.0.0.1;Database=Insight;User ID=insight;Password=insight")
    ''' <summary>TDES of the test credentials insight/insight (README).</summary>
    Friend Const Credential As String = "3j6mewEdpFp6aOFLw19O9g=="
    Friend ReadOnly MailFolder As String = If(Environment.GetEnvironmentVariable("WEBSTUB_MAIL_DIR"), "/tmp/webstub-mail")

    ''' <summary>Returns the batch's console output.</summary>
    Friend Function Run(Optional pPassword As String = Credential) As String
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InsightBatchProcess.exe")
        Dim args = String.Join(" ", "127.0.0.1", New SqlConnectionStringBuilder(Conn).InitialCatalog, Credential, pPassword, "1")
        Dim info = If(Type.GetType("Mono.Runtime") IsNot Nothing, New ProcessStartInfo("mono", """" & exe & """ " & args), New ProcessStartInfo(exe, args))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Private ReadOnly Rnd As New Random()

    ''' <summary>A fresh test key: pPrefix and pDigits random digits.</summary>
    Friend Function Key(pPrefix As String, Optional pDigits As Integer = 7) As String
        SyncLock Rnd
            Return pPrefix & Rnd.Next(CInt(10 ^ (pDigits - 1)), CInt(10 ^ pDigits)).ToString
        End SyncLock
    End Function

    ''' <summary>Runs SQL text with @p0, @p1... and returns the first column of the first row.</summary>
    Friend Function Sql(pText As String, ParamArray pValues() As Object) As Object
        Using c As New SqlConnection(Conn), cmd As New SqlCommand(pText, c)
            For i = 0 To pValues.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(pValues(i), DBNull.Value))
            Next
            c.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

End Module
