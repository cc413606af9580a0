''' <summary>
''' Plain record of one file tied to a job: ID, type, file name and full path.
''' </summary>
Public Class JobFiles
    Public ID As Integer
    Public FileType As String
    Public FileName As String
    Public FullFilePath As String
End Class
