''' <summary>
''' Plain record of one payment, holding amounts both in the payment's own currency and in a base
''' currency; no field is derived from another here.
''' </summary>
Public Class JobPayment

    Public ID As Integer
    Public PaymentDate As Date
    Public PaymentMethod As Char
    Public PaymentRef As String
    Public PaymentStatus As Char
    Public ISOCurrencyCode As String
    Public ValueNet As Decimal
    Public ValueVAT As Decimal
    Public ValueGross As Decimal
    Public BaseISOCurrencyCode As String
    Public BaseValueNet As Decimal
    Public BaseValueVAT As Decimal
    Public BaseValueGross As Decimal
    Public BankedDate As Date
    Public BankAccountID As Integer
End Class
