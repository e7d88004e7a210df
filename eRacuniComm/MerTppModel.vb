' Requests and replies of the e-plati payments API that MerTppApi sends and reads. The member
' names are the JSON names. A payment carries the fields of the EPlatiPayments table, a
' transaction those of the EPlatiTransactions table.

''' <summary>Credentials and company of every request; getConsents sends only these.</summary>
Public Class MerTppBaseRequest
    ''' <summary>
    ''' Every request class derives from this one, so these five values go into the body of every
    ''' call.
    ''' </summary>
    Public Property username As String
    Public Property password As String
    Public Property companyId As String
    Public Property companyBu As String
    Public Property softwareId As String
End Class

''' <summary>The payment service user's fields, which every request but getConsents sends.</summary>
Public Class MerTppPsuRequest
    Inherits MerTppBaseRequest
    ''' <summary>
    ''' Each identifier is paired with a type field, for the user and for the corporate user alike.
    ''' </summary>
    Public Property psuId As String
    Public Property psuIdType As String
    Public Property psuCorporateId As String
    Public Property psuCorporateIdType As String
End Class

Public Class MerTppPaymentRequest
    Inherits MerTppPsuRequest
    ''' <summary>
    ''' A list, so one request can submit several payment orders at once.
    ''' </summary>
    Public Property payments As List(Of Payment)
End Class

Public Class MerTppGetPaymentsRequest
    Inherits MerTppPsuRequest
    ''' <summary>
    ''' Date is not nullable, so a range bound left unset holds Date.MinValue rather than being
    ''' empty.
    ''' </summary>
    Public Property merDateFrom As Date
    Public Property merDateTo As Date
End Class

''' <summary>Asks for one payment by the service's id or by the ERP's own id.</summary>
Public Class MerTppGetPaymentStatusRequest
    Inherits MerTppPsuRequest
    Public Property merPaymentId As String
    Public Property merERPPaymentId As String
End Class

Public Class MerTppGetAccountsRequest
    Inherits MerTppPsuRequest
    ''' <summary>
    ''' An unset consentStatus is 0; the same field recurs on the bank statement and transaction
    ''' requests and on Consent.
    ''' </summary>
    Public Property consentStatus As Integer
End Class

Public Class MerTppGetBankStatementsRequest
    Inherits MerTppPsuRequest
    Public Property consentStatus As Integer
    Public Property merDateFrom As Date
    Public Property merDateTo As Date
End Class

Public Class MerTppGetTransactionsRequest
    Inherits MerTppPsuRequest
    Public Property bookingStatus As String
    Public Property merDateFrom As Date
    Public Property merDateTo As Date
    Public Property consentStatus As Integer
    ''' <summary>
    ''' Each transactions request covers one account, whereas the consent URL request below takes a
    ''' list.
    ''' </summary>
    Public Property ownerAccount As OwnerAccount
End Class

Public Class MerTppGetConsentUrlRequest
    Inherits MerTppPsuRequest
    Public Property debtorAccount As List(Of OwnerAccount)
End Class

Public Class OwnerAccount
    Public Property iban As String
End Class

''' <summary>One payment order: from the debtor's account to the creditor's.</summary>
Public Class Payment
    ''' <summary>
    ''' This is the caller's own id, which PaymentStatus and MerTppGetPaymentStatusResponse carry
    ''' back, so a reply can be matched to the order that was sent.
    ''' </summary>
    Public Property merERPPaymentId As String
    Public Property endToEndIdentification As String
    Public Property DEBTCurrency As String
    Public Property DEBTAccount As String
    Public Property CREDCurrency As String
    Public Property CREDAccount As String
    Public Property CREDName As String
    ''' <summary>
    ''' The amount has its own currency alongside the debtor's and creditor's account currencies.
    ''' </summary>
    Public Property paymentAmount As Decimal
    Public Property paymentCurrency As String
End Class

''' <summary>A payment as the service keeps it: its id, status and the time of the last change.</summary>
Public Class PaymentStatus
    Inherits Payment
    ''' <summary>
    ''' Because PaymentStatus inherits Payment, every reply that holds one repeats the full order
    ''' alongside the service's id and status.
    ''' </summary>
    Public Property merPaymentId As String
    Public Property transactionStatus As String
    Public Property merChangeTime As Date
    Public Property scaRedirect As String
End Class

Public Class MerTppErrorResponse
    ''' <summary>
    ''' Every response class holds one of these in ErrorResponse next to its data, so each reply
    ''' type has one place for a code and message.
    ''' </summary>
    Public Property code As String
    Public Property message As String
End Class

''' <summary>
''' Same shape as MerTppGetPaymentsResponse: an error plus a list of payments with their status.
''' </summary>
Public Class MerTppGetBasketPaymentsResponse
    Public Property ErrorResponse As MerTppErrorResponse
    Public Property payments As List(Of PaymentStatus)
End Class

Public Class MerTppGetPaymentResponse
    Public Property ErrorResponse As MerTppErrorResponse
    Public Property payment As PaymentStatus
End Class

Public Class MerTppGetPaymentsResponse
    Public Property ErrorResponse As MerTppErrorResponse
    Public Property payments As List(Of PaymentStatus)
End Class

Public Class MerTppGetPaymentStatusResponse
    ''' <summary>
    ''' Flat, unlike MerTppGetPaymentResponse, which nests a whole PaymentStatus under payment.
    ''' </summary>
    Public Property ErrorResponse As MerTppErrorResponse
    Public Property merPaymentId As String
    Public Property merERPPaymentId As String
    Public Property transactionStatus As String
    Public Property merChangeTime As Date
End Class

Public Class MerTppGetPaymentDetailsResponse
    Inherits PaymentStatus
    ''' <summary>
    ''' Inherits PaymentStatus, so the payment's fields sit at the top level of this reply rather
    ''' than under a nested member.
    ''' </summary>
    Public Property ErrorResponse As MerTppErrorResponse
End Class

Public Class BankAccount
    Public Property iban As String
    Public Property currency As String
End Class

Public Class MerTppGetAccountsResponse
    Public Property ErrorResponse As MerTppErrorResponse
    Public Property accounts As List(Of BankAccount)
End Class

''' <summary>An account's statement for one day: the balance before and after it.</summary>
Public Class BankStatement
    Public Property iban As String
    Public Property currency As String
    Public Property statementDate As Date
    ''' <summary>
    ''' closingBalance minus openingBalance is the day's net movement; for example, 100 and 80 give
    ''' minus 20.
    ''' </summary>
    Public Property openingBalance As Decimal
    Public Property closingBalance As Decimal
End Class

Public Class MerTppGetBankStatmentsResponse
    Public Property ErrorResponse As MerTppErrorResponse
    Public Property items As List(Of BankStatement)
End Class

Public Class AccountTransactionReport
    Public Property transactionId As String
    Public Property entryReference As String
    Public Property endToEndId As String
    ''' <summary>
    ''' The nullable members can be Nothing for a transaction, while transactionAmount and
    ''' merChangeTime are plain values that read 0 and Date.MinValue when unset.
    ''' </summary>
    Public Property batchIndicator As Integer?
    Public Property batchNumberOfTransactions As Integer?
    Public Property mandateId As String
    Public Property checkId As String
    Public Property creditorId As String
    Public Property bookingDate As Date?
    Public Property valueDate As Date?
    Public Property transactionAmount As Decimal
    Public Property transactionAmountCurrency As String
    Public Property creditorName As String
    Public Property creditorIBAN As String
    Public Property ultimateCreditor As String
    Public Property debtorName As String
    Public Property debtorIBAN As String
    Public Property ultimateDebtor As String
    Public Property remittanceInformationUnstructured As String
    Public Property remittanceInformationStructured As String
    Public Property balanceAfterTransaction As Decimal?
    Public Property merChangeTime As Date
End Class

Public Class MerTppGetTransactionsResponse
    Public Property ErrorResponse As MerTppErrorResponse
    Public Property Items As List(Of AccountTransactionReport)
End Class

Public Class MerTppGetConsentUrlResponse
    Public Property ErrorResponse As MerTppErrorResponse
    Public Property consentUrl As String
End Class

Public Class Consent
    Public Property consentId As String
    Public Property iban As String
    Public Property consentStatus As Integer
    ''' <summary>
    ''' Nullable, so it can hold Nothing where the Date fields elsewhere in these replies would hold
    ''' Date.MinValue.
    ''' </summary>
    Public Property validTo As Date?
End Class

Public Class MerTppGetConsentsResponse
    Public Property ErrorResponse As MerTppErrorResponse
    Public Property Items As List(Of Consent)
End Class
