''' <summary>
''' Plain data structures that carry invoice lines, credit notes, report filters, dashboard counts
''' and cash summary figures between other parts of the program; apart from one comparer they hold
''' no logic. Every Dim field inside a Structure is Public, and unset fields take their type
''' defaults: Nothing for strings and lists, zero for numbers, ChrW(0) for Char and
''' DateTime.MinValue for dates. Because these are value types, assigning one to another variable
''' copies its fields, but List fields are references, so both copies then point at the same list.
''' The nested sortbyInvoiceDate comparer orders InvoiceLine values newest first.
''' </summary>
Public Structure InvoiceLine

    ''' <summary>
    ''' The only field sortbyInvoiceDate compares; no other field affects ordering.
    ''' </summary>
    Dim InvoiceDate As DateTime
    Dim Desc As String
    Dim Desc2 As String
    Dim UnitPrice As Decimal
    Dim Quantity As Decimal
    Dim Rate As Single
    Dim VATRate As Decimal
    Dim NetAmount As Decimal
    Dim VATAmount As Decimal
    Dim GrossAmount As Decimal
    Dim PrintMonthName As Boolean
    Dim MinimumCharge As Decimal
    Dim CostNetAmount As Decimal
    Dim CostVATAmount As Decimal
    Dim CostGrossAmount As Decimal
    Dim CostVATRate As Decimal
    Dim CostRef As String
    ''' <summary>
    ''' Date is the Visual Basic alias of DateTime, so CostDate and InvoiceDate share a type and
    ''' compare directly.
    ''' </summary>
    Dim CostDate As Date
    Dim CostMinimumCost As Decimal
    Dim CostUnitPrice As Decimal
    Dim PONumber As String
    Dim CostDesc As String
    Dim CostDesc2 As String
    Dim CostSpecialInstructions As String
    ''' <summary>
    ''' Pass an instance to List(Of InvoiceLine).Sort, as in lines.Sort(New
    ''' InvoiceLine.sortbyInvoiceDate()); because it is nested, it is named through the structure.
    ''' </summary>
    Public Class sortbyInvoiceDate : Implements IComparer(Of InvoiceLine)
        Public Function Compare(ByVal x As InvoiceLine, ByVal y As InvoiceLine) As Integer Implements IComparer(Of InvoiceLine).Compare
            'Descending Order
            If x.InvoiceDate < y.InvoiceDate Then Return 1
            ' Signs are reversed from a normal ascending comparison: when x is later than y this
            ' returns -1, so x sorts ahead of y and the newest line comes first.
            If x.InvoiceDate > y.InvoiceDate Then Return -1
            ' Lines with the same InvoiceDate, time included, compare as equal; List.Sort is not
            ' stable, so their relative order after sorting need not match the input.
            Return 0
        End Function
    End Class

End Structure

''' <summary>
''' Holds an address as five free-text lines and a separate postcode; unset lines stay Nothing
''' rather than empty strings.
''' </summary>
Public Structure AddressLines
    Dim AddressLine1 As String
    Dim AddressLine2 As String
    Dim AddressLine3 As String
    Dim AddressLine4 As String
    Dim AddressLine5 As String
    Dim Postcode As String
End Structure
Public Structure ChildExpense
    Dim ID As Integer
    Dim PurchaseType As String
    Dim Department As String
    Dim ValueNet As Decimal
    Dim ValueVAT As Decimal
    Dim ValueGross As Decimal
    Dim Ref As String
End Structure

Public Structure CreditNote
    Dim ID As Integer
    Dim BranchID As Integer
    Dim OrgID As String
    ''' <summary>
    ''' A single-character status; when never assigned it holds ChrW(0), not a space.
    ''' </summary>
    Dim Status As Char
    Dim CreditNoteDetailID As Integer
    Dim TranDate As DateTime
    Dim TransAmount As Decimal
    Dim TransReason As String
    ''' <summary>
    ''' RedeemInvoiceNumber, RedeemDate and RedeemAmount read zero, DateTime.MinValue and zero until
    ''' filled, so the structure alone cannot tell an unset redemption from one holding those
    ''' values.
    ''' </summary>
    Dim RedeemInvoiceNumber As Integer
    Dim RedeemDate As Date
    Dim RedeemAmount As Decimal
    Dim ISOCurrencyCode As String
End Structure

''' <summary>
''' Holds one MemoEntry per figure for a single branch and day, whereas the weekly structures below
''' hold lists of entries between a start and end date.
''' </summary>
Public Structure DailySalesSummaryData
    Dim BranchID As Integer
    ''' <summary>
    ''' Brackets escape the Date keyword so it can be used as a field name; it is read as data.Date.
    ''' </summary>
    Dim [Date] As Date
    Dim StartFloat As MemoEntry
    Dim CashPayouts As MemoEntry
    Dim CashSale As MemoEntry
    Dim CouponSale As MemoEntry
    Dim CardSale As MemoEntry
    Dim CashInHand As MemoEntry
    Dim EndFloat As MemoEntry

End Structure

''' <summary>
''' Figures come in User and Total pairs, counts as Integer and money values as Decimal.
''' </summary>
Public Structure DashboardStats
    Dim TasksOverDueUser As Integer
    Dim TasksOverDueTotal As Integer
    Dim TasksWeekUser As Integer
    Dim TasksWeekTotal As Integer
    Dim TasksSoonUser As Integer
    Dim TasksSoonTotal As Integer
    Dim TasksLaterUser As Integer
    Dim TasksLaterTotal As Integer
    Dim CountInProgressTotal As Integer
    Dim CountInProgressUser As Integer
    Dim ValueInProgressTotal As Decimal
    Dim ValueInProgressUser As Decimal
    Dim CountAwaitingInvoiceTotal As Integer
    Dim CountAwaitingInvoiceUser As Integer
    Dim ValueAwaitingInvoiceTotal As Decimal
    Dim ValueAwaitingInvoiceUser As Decimal
    Dim CountAwaitingPaymentTotal As Integer
    Dim CountAwaitingPaymentUser As Integer
    Dim ValueAwaitingPaymentTotal As Decimal
    Dim ValueAwaitingPaymentUser As Decimal
    Dim CountOverdueTotal As Integer
    Dim CountOverdueUser As Integer
    Dim ValueOverdueTotal As Decimal
    Dim ValueOverdueUser As Decimal
    Dim CountContractsTotal As Integer
    Dim CountContractsUser As Integer
    Dim CountQuotationsTotal As Integer
    Dim CountQuotationsUser As Integer
    Dim ValueQuotationsTotal As Decimal
    Dim ValueQuotationsUser As Decimal
    Dim OpenCustomerServiceCallsTotal As Integer
    Dim OpenCustomerServiceCallsUser As Integer
    Dim CountPurchaseOrdersTotal As Integer
    Dim CountPurchaseOrdersUser As Integer
    Dim ValuePurchaseOrdersTotal As Decimal
    Dim ValuePurchaseOrdersUser As Decimal
    ''' <summary>
    ''' LowStocks is the one figure with no User or Total counterpart.
    ''' </summary>
    Dim LowStocks As Integer
End Structure
Public Structure DiscountRate
    Dim DiscountGroup As String
    Dim Category As String
    Dim DiscountPercentage As Decimal
    Dim Description As String
End Structure

Public Structure DynamicField
    Dim ID As Integer
    Dim FieldType As String
    Dim FieldName As String
    Dim FieldLabel As String
    Dim FieldMinValue As String
    Dim FieldMaxvalue As String
    Dim FieldDisplayWidth As Integer
    Dim FieldDisplayHeight As Integer
    Dim FieldParmCodeListID As Integer
    Dim FieldDisplayControlType As String
    Dim FieldEditMask As String
    Dim FieldMaskType As String
    Dim FieldValue As String
    ''' <summary>
    ''' FieldValue holds the value as text whatever FieldType says, alongside a separate integer
    ''' FieldValueID; FieldMinValue and FieldMaxvalue are strings too, so a numeric range check has
    ''' to convert them first.
    ''' </summary>
    Dim FieldValueID As Integer
    Dim FieldMaxLength As Integer
    Dim FieldUpdated As Boolean
    Dim FieldMandatory As Boolean
    Dim FieldMandatoryMessage As String
    Dim FieldKeyField As Boolean
End Structure
Public Structure ExchangeRate
    Dim ID As Integer
    Dim BaseISOCurrencyCode As String
    Dim ISOCurrencyCode As String
    Dim EffectiveDate As Date
    Dim Rate As Decimal
End Structure

Public Structure InvoiceJobSection
    Dim Desc As String
    ''' <summary>
    ''' Both lists are Nothing in a new InvoiceJobSection until a List is assigned, and copying the
    ''' structure copies only the references, so adding to one copy's list changes the other's.
    ''' </summary>
    Dim InvoiceLines As List(Of InvoiceLine)
    Dim InvoiceJobSectionSpecList As List(Of JobSectionSpecHeader)

End Structure
Public Structure InvoiceSummary
    Dim SaleType As String
    Dim ValueNet As Decimal
    Dim ValueVAT As Decimal
    Dim ValueGross As Decimal
End Structure


Public Structure JobInfoLine
    Dim ID As Integer
    Dim Name As String
End Structure

Public Structure JobStatus
    ''' <summary>
    ''' Brackets escape the Type keyword for use as a field name.
    ''' </summary>
    Dim [Type] As String
    Dim Code As String
    Dim Description As String
    Dim Stage As String
    Dim Sequence As String
    Dim JobType As String
End Structure

Public Structure JobSummaryInfo
    Dim ID As Integer
    Dim InvoiceNumber As Integer
    Dim ClientName As String
    Dim JobRef As String
    Dim NetValue As Decimal
    Dim VATValue As Decimal
    Dim GrossValue As Decimal
    Dim JobDate As Date
    Dim InvoiceDate As Date
    Dim JobStatus As String
    Dim JobType As String
    Dim JobOwner As String
    Dim ISOCurrencyCode As String
    Dim TemplateType As String
    ''' <summary>
    ''' AdjustmentType and Flag are single characters that read ChrW(0) until set.
    ''' </summary>
    Dim AdjustmentType As Char
    Dim Flag As Char
    Dim Deleted As Boolean
    Dim PaymentValue As Decimal
    Dim OSAmount As Decimal
    Dim Status As String
    Dim QuotationValidDays As Integer
    ''' <summary>
    ''' QuotationValidUntil is stored beside QuotationValidDays; nothing here keeps the two
    ''' consistent.
    ''' </summary>
    Dim QuotationValidUntil As Date
End Structure

Public Structure MailingRecipient
    Dim Ref As String
    Dim Title As String
    Dim Forename As String
    Dim MiddleName As String
    Dim Surname As String
    Dim Suffix As String
    Dim Dept As String
    Dim Company As String
    Dim AddressLine1 As String
    Dim AddressLine2 As String
    Dim AddressLine3 As String
    Dim AddressLine4 As String
    Dim AddressLine5 As String
    Dim Postcode As String
End Structure


Public Structure ProductInfoFromGridView
    Dim ProductCode As String
    Dim ShortDescription As String
    Dim LongDescription As String
    Dim Size As String
    Dim SellingPrice As Decimal
    Dim ClientPrice As Decimal
    Dim MinimumCharge As Decimal
    Dim VATRate As Decimal
    Dim StockItem As Boolean
    Dim Chargeable As Boolean
    Dim ISOCurrencyCode As String
    Dim DefaultQuantity As Decimal
    Dim StockLevel As Decimal
    Dim ProductCategoryID As String
    Dim ProductSubCategoryID As String
    Dim StockBranchID As Integer
    Dim TaxIncludedInSellingPrice As Boolean
    Dim AlternativeID As String
    Dim Manufacturer As String
End Structure

Public Structure ProfitAndLossCostCentreInfo
    Dim Code As String
    Dim CostCentre As String
    Dim Net As Decimal
    Dim VAT As Decimal
    Dim Gross As Decimal
End Structure

Public Structure PurchaseOrderDetail
    Dim ID As Integer
    Dim HeaderID As Integer
    Dim OurProductCode As String
    Dim SupplierProductCode As String
    Dim Description As String
    Dim Quantity As Decimal
    Dim UnitPrice As Decimal
    Dim VATRate As Decimal
    Dim ValueNet As Decimal
    Dim ValueVAT As Decimal
    Dim ValueGross As Decimal
    Dim Status As String
    Dim StockItem As Boolean
End Structure

Public Structure PurchaseOrderSummary
    Dim ID As Integer
    Dim SupplierName As String
    Dim OurRef As String
    Dim YourRef As String
    Dim NetValue As Decimal
    Dim VATValue As Decimal
    Dim GrossValue As Decimal
    Dim DateAddedd As Date
    Dim TransactionDate As Date
    ''' <summary>
    ''' Status and Type are single Char codes, ChrW(0) when unset.
    ''' </summary>
    Dim Status As Char
    Dim Type As Char
    Dim RequestedBy As String
    Dim AuthoirsedBy As String
    Dim ISOCurrencyCode As String
End Structure

Public Structure ReportParameters     'StartDate2 EndDate2 added to help tie in with Vendor Bills in Purchase Reports.!!!

    Dim ID As Integer
    Dim BranchID As Integer
    Dim BranchName As String
    Dim ClientID As String
    Dim ClientName As String
    Dim JobSource As String
    ''' <summary>
    ''' A single As clause applies to every name in the list, so all four are DateTime.
    ''' </summary>
    Dim StartDate1, EndDate1, StartDate2, EndDate2 As DateTime
    Dim StartPaymentStatus As String
    Dim EndPaymentStatus As String
    Dim PaymentStatus As String
    Dim PaymentStatusText As String
    Dim TranslatorID As String
    Dim TranslatorName As String
    Dim Department As String
    Dim ViewAdjustments As Boolean
    Dim UsePaymentDate As Boolean
    Dim PurchaseType As String
    Dim SupplierID As String
    Dim SupplierName As String
    Dim VATReturnID As Integer
    Dim thisOrg As Org
    Dim GenericFlag1 As Boolean
    Dim PropertyID As Integer
    Dim PropertyName As String
    Dim CategoryID As String
    Dim CategoryDescription As String
    Dim ProductCode As String
    Dim ProductDescription As String
    Dim StaffID As String
    Dim StaffName As String
    Dim BankAccountID As Integer
    Dim BankAccountName As String


End Structure

Public Structure TaskShortInfo
    Dim ID As Integer
    Dim Type As Char
End Structure

Public Structure TenancyInfo
    Dim ID As Integer
    Dim Status As String
    Dim TenancyType As String
    Dim TenantNames As String
    Dim StartDate As Date
    Dim EndDate As Date
End Structure

Public Structure ThirdPartyInfo
    Dim ID As String
    Dim Status As String
    Dim Name As String
End Structure

Public Structure VATRate
    Dim Rate As Decimal
    Dim Description As String
    Dim Type As String
    ''' <summary>
    ''' All five flags share the trailing As Boolean and start False, so a new VATRate has none of
    ''' them set.
    ''' </summary>
    Dim StandardRate, ReducedRate, ZeroRate, ExemptRate, ECRate As Boolean
End Structure

Public Structure WeeklyDispensingSummaryData
    Dim BranchID As Integer
    Dim StartDate As Date
    Dim EndDate As Date
    ''' <summary>
    ''' Each list is Nothing until created; it must be initialised before Add is called, or a
    ''' NullReferenceException follows.
    ''' </summary>
    Dim ExemptPaperEntries As List(Of MemoEntry)
    Dim ExemptEPS2Entries As List(Of MemoEntry)
    Dim PaidPaperEntries As List(Of MemoEntry)
    Dim PaidEPS2Entries As List(Of MemoEntry)
    Dim NoChargeEntries As List(Of MemoEntry)

End Structure

Public Structure WeeklySalesSummary2Data
    Dim BranchID As Integer
    Dim StartDate As Date
    Dim EndDate As Date
    Dim StartFloatEntries As List(Of MemoEntry)
    Dim PayoutEntries As List(Of MemoEntry)
    Dim CashSaleEntries As List(Of MemoEntry)
    Dim CouponEntries As List(Of MemoEntry)
    Dim CardSaleEntries As List(Of MemoEntry)
    Dim CashInHandEntries As List(Of MemoEntry)
    Dim EndFloatEntries As List(Of MemoEntry)
    Dim CollectedEntries As List(Of MemoEntry)
    Dim PaidPrescriptions As List(Of MemoEntry)
    ''' <summary>
    ''' CashInvoices and CashPAYE are single Decimal totals rather than entry lists.
    ''' </summary>
    Dim CashInvoices As Decimal
    Dim CashPAYE As Decimal
    Dim DeptSaleEntries As List(Of DeptSale)

End Structure

Public Structure WeeklySalesSummaryData
    Dim BranchID As Integer
    Dim StartDate As Date
    Dim EndDate As Date
    Dim PayoutEntries As List(Of MemoEntry)
    Dim CashInvoiceEntries As List(Of MemoEntry)
    Dim ChequeEntries As List(Of MemoEntry)
    Dim AccountEntries As List(Of MemoEntry)
    Dim AccountPaymentEntries As List(Of MemoEntry)
    Dim CouponEntries As List(Of MemoEntry)
    Dim CashInHandEntries As List(Of MemoEntry)
    Dim CashSaleEntries As List(Of MemoEntry)
    Dim CardSaleEntries As List(Of MemoEntry)
    Dim ZReadEntries As List(Of MemoEntry)
    Dim NetSalesEntries As List(Of MemoEntry)
    ''' <summary>
    ''' From here the figures are single MemoEntry values and Decimal totals rather than lists of
    ''' entries.
    ''' </summary>
    Dim TotalSale As MemoEntry
    Dim CustomerAcc As MemoEntry
    Dim Banked As MemoEntry
    Dim ActCheques As MemoEntry
    Dim ActAccount As MemoEntry
    Dim ActCoupon As MemoEntry
    Dim WEPayouts As MemoEntry
    Dim TotalSalesIncomeNET As Decimal
    Dim TotalSalesIncomeVAT As Decimal
    Dim TotalSalesIncomeGross As Decimal
    Dim CashInvoices As Decimal
    Dim CashPAYE As Decimal
    Dim DeptSaleEntries As List(Of DeptSale)
    ''' <summary>
    ''' WeekNotes is Nothing and WeekLocked False in a new instance.
    ''' </summary>
    Dim WeekNotes As String
    Dim WeekLocked As Boolean
End Structure
