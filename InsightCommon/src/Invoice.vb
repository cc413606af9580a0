''' <summary>
''' Carries one invoice's data as plain auto-properties with no logic of its own, covering header
''' identifiers and references, the job sections it bills, money totals and VAT rate, the billed
''' organisation's contact and address, and payment, audit, currency, owner, purchase-order,
''' property and staff details; nothing here derives SubTotal, VATTotal or GrossTotal from
''' InvoiceJobSections or checks that they agree, and because InvoiceJobSections is never
''' initialised it stays Nothing until a caller assigns a list, while unset value-type fields
''' default to zero, Date.MinValue, False or Chr(0).
''' </summary>
Public Class Invoice

    Public Property BranchID As Integer
    Public Property Number As Integer
    Public Property [Date] As Date
    Public Property OurRef As String
    Public Property YourRef As String

    Public Property InvoiceJobSections As List(Of InvoiceJobSection)

    Public Property SubTotal As Decimal
    Public Property VATTotal As Decimal
    Public Property VATRate As Decimal
    Public Property GrossTotal As Decimal

    Public Property UnitBilling As Char
    Public Property TypeOfJob As Char
    Public Property JobID As String
    Public Property JobDesc As String

    Public Property OrgID As String
    Public Property Title As String
    Public Property Forename As String
    Public Property Surname As String
    Public Property Dept As String
    Public Property EmailAddress As String
    Public Property OrgName As String
    Public Property OrgAddr1 As String
    Public Property OrgAddr2 As String
    Public Property OrgAddr3 As String
    Public Property OrgAddr4 As String
    Public Property OrgAddr5 As String
    Public Property OrgAddrPostCode As String
    Public Property NonVat As Boolean
    Public Property ECSupply As Boolean
    Public Property SaleType As String
    Public Property AdjustmentType As Char
    Public Property Department As String
    Public Property PaymentMethod As Char

    Public Property AuditEntrySourceId As Integer
    Public Property ParentID As Integer
    Public Property PaymentRef As String
    Public Property TypeOfEntry As String
    Public Property PaymentDate As Date
    Public Property Flag As Char

    Public Property ISOCountryCode As String
    Public Property ISOCurrencyCode As String

    Public Property OwnerTitle As String
    Public Property OwnerForename As String
    Public Property OwnerSurname As String

    Public Property PaymentTerms As Integer

    Public Property PurchaseOrderSectionIDX As Integer
    Public Property PurchaseOrderInvoiceLineIDX As Integer
    Public Property RecordSource As String
    Public Property PropertyID As Integer
    Public Property ParentPropertyID As Integer

    Public Property PersonID As String
    Public Property InvoiceFileName As String

    Public Property Ref1 As String
    Public Property Ref2 As String

    Public Property StaffID As String
    Public Property StaffName As String
    Public Property BankAccountID As Integer

End Class
