''' <summary>
''' Plain data holder for one job line, made of public fields with no logic, covering the selling
''' side, the cost side, payment, invoicing, stock and printing flags. Nothing here computes one
''' amount from another, so values such as ValueVAT and ValueGross hold whatever the caller stores.
''' </summary>
Public Class JobDetail
    Public ID As Integer
    Public Status As String
    Public Instructions As String
    Public SourceLanguage As String
    Public TargetLanguage As String
    Public TranslatorID As String
    Public DateToTranslator As Date
    Public DateFromTranslator As Date
    Public InvoiceRef As String
    ''' <summary>
    ''' Nothing until a caller assigns a list; unset Date fields hold Date.MinValue and unset Char
    ''' fields hold Chr(0).
    ''' </summary>
    Public FilesOut As List(Of JobFiles)
    Public ValueNet As Decimal
    Public VATRate As Decimal
    Public ValueVAT As Decimal
    Public ValueGross As Decimal
    Public CostNet As Decimal
    Public CostVATRate As Decimal
    Public CostVAT As Decimal
    Public CostGross As Decimal
    Public CostPaymentMethod As Char
    Public CostPaymentRef As String
    Public CostPaymentDate As Date
    Public CostPaymentStatus As Char
    Public RecDeleted As Boolean
    Public CostInvoiceDate As Date
    Public CostInvoiceRef As String
    Public InvoiceRef2 As String
    Public Quantity As Decimal
    Public UnitPrice As Decimal
    Public InvoiceDate As Date
    Public PrintLine As Boolean
    Public PrintMonthName As Boolean
    Public ProductCode As String
    Public StaffID As String
    Public StockItem As Boolean
    Public MinimumCharge As Decimal
    Public MinimumCost As Decimal
    Public CostUnitPrice As Decimal
    Public CostISOCurrencyCode As String
    Public CategoryID As String
    Public StockBranchID As Integer
    Public CostBankedDate As Date
    Public TaxIncludedInSellingPrice As Boolean
End Class
