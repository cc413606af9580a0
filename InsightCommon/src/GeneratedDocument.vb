''' <summary>
''' Holds one produced document's job, invoice, client, email, money totals and file names as plain
''' properties with no behaviour.
''' </summary>
Public Class GeneratedDocument
    Public Property JobIDString As String
    Public Property InvoiceNumber As Integer
    Public Property ClientID As String
    Public Property ClientName As String
    Public Property EmailAddress As String
    Public Property SubTotal As Decimal
    Public Property VAT As Decimal
    Public Property Total As Decimal
    Public Property FullFileName As String
    Public Property FileName As String

End Class
