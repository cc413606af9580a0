''' <summary>
''' Holds one audit entry: the table and source row changed, its net, VAT and gross amounts before
''' and after, comments, the user and the time.
''' </summary>
Public Class Audit
    Public Property ID As Integer
    Public Property TableName As String
    Public Property SourceID As Integer
    Public Property OldValueNET As Decimal
    Public Property OldValueVAT As Decimal
    Public Property OldValueGross As Decimal
    Public Property NewValueNET As Decimal
    Public Property NewValueVAT As Decimal
    Public Property NewValueGross As Decimal
    Public Property Comments As String
    Public Property UserID As String
    Public Property Timestamp As Date
End Class
