''' <summary>
''' Holds one client's unpaid-invoice totals as public fields; the constructor sets only client ID,
''' page count, page number and client type, leaving the totals Nothing.
''' </summary>
Public Class UnpaidInvoicesList
    Public ClientID As String
    Public NetTotal As String
    Public VATTotal As String
    Public OSAmount As String
    Public ClientType As String
    Public GrossTotal As String
    Public PageCount As Integer
    Public PageNumber As Integer

    Public Sub New(ByVal pClientID As String, ByVal pPageCount As Integer, ByVal pPageNumber As Integer, pClientType As String)
        ClientID = pClientID
        PageCount = pPageCount
        PageNumber = pPageNumber
        ClientType = pClientType
    End Sub
End Class
