' Simple data holders for portal file transfers: PortalFTPArgs carries the action, identifiers,
' paths and file names, and PortalFileInfo records one listed entry's FluentFTP object type and
' names.
Imports FluentFTP
Public Class PortalFTPArgs

    Public PortalAction As String
    Public PortalType As String
    Public OrgID As String
    Public UserID As String
    Public FileLabel As String
    Public LocalFileName As String
    Public LocalBaseFolder As String
    Public PortalEntitySubFolder As String

    Public PortalFileName As String
    Public NewPortalFileName As String
    Public PortalFileList As List(Of PortalFileInfo)

End Class

Public Class PortalFileInfo
    Public Type As FtpObjectType
    Public FullName As String
    Public Name As String
End Class
