''' <summary>
''' Holds one invoice's values as public fields; the constructor sets only invoice number, page
''' count, page number and client type, leaving the other strings Nothing until assigned.
''' </summary>
Public Class InvoiceList
    Public InvoiceNumber As Integer
    Public ClientID As String
    Public JobID As String
    Public Total As String
    Public ClientType As String
    Public VAT As String
    Public SubTotal As String
    Public PageCount As Integer
    Public PageNumber As Integer

    Public Sub New(ByVal pInvoiceNumber As Integer, ByVal pPageCount As Integer, ByVal pPageNumber As Integer, pClientType As String)
        InvoiceNumber = pInvoiceNumber
        PageCount = pPageCount
        PageNumber = pPageNumber
        ClientType = pClientType
    End Sub
End Class
