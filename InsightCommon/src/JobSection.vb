''' <summary>
''' Plain record of one job section with free-text narrative, six numeric slots, and lists of job
''' lines and JobSectionSpecHeader items, both Nothing until assigned.
''' </summary>
Public Class JobSection
    Public ID As Integer
    Public ClientSectionID As Integer
    Public Narrative As String
    Public Notes As String
    Public Number1 As Decimal
    Public Number2 As Decimal
    Public Number3 As Decimal
    Public Number4 As Decimal
    Public Number5 As Decimal
    Public Number6 As Decimal
    Public RecDeleted As Boolean
    Public JobDetails As List(Of JobDetail)
    Public JobSectionSpeclist As List(Of JobSectionSpecHeader)
End Class
