Imports System.Net

Namespace StockArea

    ''' <summary>Points InsightCommon at the test database; the web stand-in's admin calls.</summary>
    Friend Module StockDb

        Friend ReadOnly WebUrl As String = If(Environment.GetEnvironmentVariable("WEBSTUB_URL"), "http://127.0.0.1:8089").TrimEnd("/"c) & "/"

        Friend Sub Connect()
            gConn = BatchRun.Conn
            gUser.ID = "SYSTEM"
        End Sub

        Friend Function Post(pPath As String, pJson As String) As String
            Using client As New WebClient()
                client.Headers(HttpRequestHeader.ContentType) = "application/json"
                Return client.UploadString(WebUrl & pPath, pJson)
            End Using
        End Function

        Friend Function [Get](pPath As String) As String
            Using client As New WebClient()
                Return client.DownloadString(WebUrl & pPath)
            End Using
        End Function

    End Module

End Namespace
