' The parts of a UBL 2.1 Invoice that ERacuni.DeserializeEURacun reads, one class per element.
' Amounts and quantities are invariant decimals; dates and times keep the document's text.

Public Class EURacun
    Public Property ID As String
    ''' <summary>
    ''' Nullable, so an unset indicator can be told apart from an explicit False; code that needs a
    ''' plain Boolean reads CopyIndicatorValue instead.
    ''' </summary>
    Public Property CopyIndicator As Boolean?
    ''' <summary>CopyIndicator, with a missing value read as False.</summary>
    Public ReadOnly Property CopyIndicatorValue As Boolean
        Get
            ' GetValueOrDefault gives the Boolean default, so Nothing and False both yield False
            ' and only True yields True.
            Return CopyIndicator.GetValueOrDefault()
        End Get
    End Property
    ''' <summary>
    ''' These four stay as text and are not parsed here, so any conversion to Date, and any check of
    ''' the format, falls to the code that reads them.
    ''' </summary>
    Public Property IssueDateString As String
    Public Property IssueTimeString As String
    Public Property DueDateString As String
    Public Property TaxPointDateString As String
    Public Property InvoiceTypeCode As String
    Public Property DocumentCurrencyCode As String
    Public Property TaxCurrencyCode As String
    Public Property BuyerReference As String
    ''' <summary>
    ''' Each reference class below holds only an ID, so a reader goes through two levels, such as
    ''' OrderReference.ID, and the outer object stays Nothing until it is set.
    ''' </summary>
    Public Property ProjectReference As ProjectReference
    Public Property OrderReference As OrderReference
    Public Property DespatchDocumentReference As DespatchDocumentReference
    Public Property ReceiptDocumentReference As ReceiptDocumentReference
    Public Property OriginatorDocumentReference As OriginatorDocumentReference
    Public Property ContractDocumentReference As ContractDocumentReference
    ''' <summary>
    ''' This is the only document reference kept as a list, so one invoice can carry several
    ''' attachments, each with its own description and embedded file.
    ''' </summary>
    Public Property AdditionalDocumentReference As List(Of AdditionalDocumentReference)
    ''' <summary>
    ''' Supplier and customer share the Party class; only the supplier side adds a SellerContact.
    ''' </summary>
    Public Property AccountingSupplierParty As AccountingSupplierParty
    Public Property AccountingCustomerParty As AccountingCustomerParty
    Public Property Delivery As Delivery
    Public Property PaymentMeans As PaymentMeans
    Public Property LegalMonetaryTotal As LegalMonetaryTotal
    ''' <summary>
    ''' A single document-level total; the breakdown per tax category is the TaxSubtotal list inside
    ''' it.
    ''' </summary>
    Public Property TaxTotal As TaxTotal
    Public Property InvoiceLine As List(Of InvoiceLine)
End Class

Public Class ProjectReference
    Public Property ID As String
End Class

Public Class OrderReference
    Public Property ID As String
End Class

Public Class DespatchDocumentReference
    Public Property ID As String
End Class

Public Class ReceiptDocumentReference
    Public Property ID As String
End Class

Public Class OriginatorDocumentReference
    Public Property ID As String
End Class

Public Class ContractDocumentReference
    Public Property ID As String
End Class

Public Class AdditionalDocumentReference
    Public Property ID As String
    Public Property DocumentDescription As String
    Public Property Attachment As Attachment
End Class

Public Class Attachment
    Public Property EmbeddedDocumentBinaryObject As EmbeddedDocumentBinaryObject
End Class

Public Class EmbeddedDocumentBinaryObject
    ''' <summary>The Base64 content.</summary>
    Public Property Value As String
    ''' <summary>
    ''' MimeCode and Filename describe the content of Value, which must be Base64-decoded to get the
    ''' file's bytes.
    ''' </summary>
    Public Property MimeCode As String
    Public Property Filename As String
End Class

Public Class AccountingSupplierParty
    Public Property Party As Party
    Public Property SellerContact As SellerContact
End Class

Public Class AccountingCustomerParty
    Public Property Party As Party
End Class

Public Class Party
    Public Property EndpointID As EndpointID
    Public Property PartyName As PartyName
    Public Property PartyLegalEntity As PartyLegalEntity
    Public Property PartyTaxScheme As PartyTaxScheme
    Public Property PostalAddress As PostalAddress
    Public Property Contact As Contact
End Class

Public Class EndpointID
    Public Property SchemeID As String
    ''' <summary>
    ''' SchemeID says which identifier scheme Value belongs to, so the two are read together.
    ''' </summary>
    Public Property Value As String
End Class

Public Class PartyName
    Public Property Name As String
End Class

Public Class PartyLegalEntity
    Public Property RegistrationName As String
    ''' <summary>
    ''' PartyTaxScheme has a second CompanyID; the two are separate fields and may hold different
    ''' identifiers.
    ''' </summary>
    Public Property CompanyID As String
End Class

Public Class PartyTaxScheme
    Public Property CompanyID As String
    Public Property TaxScheme As TaxScheme
End Class

Public Class TaxScheme
    ''' <summary>
    ''' Both PartyTaxScheme and TaxCategory use this class, so it serves the party's tax
    ''' registration as well as each tax category.
    ''' </summary>
    Public Property ID As String
End Class

Public Class PostalAddress
    Public Property StreetName As String
    Public Property BuildingNumber As String
    Public Property CityName As String
    Public Property PostalZone As String
    Public Property AddressLine As AddressLine
    Public Property Country As Country
End Class

Public Class AddressLine
    Public Property Line As String
End Class

Public Class Country
    Public Property IdentificationCode As String
End Class

Public Class Contact
    Public Property Name As String
    Public Property ElectronicMail As String
End Class

Public Class SellerContact
    Public Property ID As String
    Public Property Name As String
End Class

Public Class Delivery
    Public Property ActualDeliveryDate As String
    Public Property ActualDeliveryTime As String
    Public Property DeliveryParty As DeliveryParty
    Public Property DeliveryLocation As DeliveryLocation
End Class

Public Class DeliveryParty
    Public Property PartyName As PartyName
End Class

Public Class DeliveryLocation
    Public Property ID As String
End Class

Public Class PaymentMeans
    Public Property PaymentMeansCode As String
    Public Property PaymentDueDate As String
    Public Property InstructionID As String
    Public Property PaymentID As String
    Public Property InstructionNote As String
    Public Property PayeeFinancialAccount As PayeeFinancialAccount
End Class

Public Class PayeeFinancialAccount
    Public Property ID As String
    Public Property CurrencyCode As String
End Class

Public Class LegalMonetaryTotal
    Public Property LineExtensionAmount As Amount
    Public Property TaxExclusiveAmount As Amount
    Public Property TaxInclusiveAmount As Amount
    Public Property PayableAmount As Amount
End Class

Public Class Amount
    ''' <summary>
    ''' Amount is reused for every total, tax amount and line amount, and each instance carries its
    ''' own currencyID rather than taking the document's currency.
    ''' </summary>
    Public Property currencyID As String
    ''' <summary>
    ''' Not nullable, so an Amount whose Value was never set reads 0 and can't be told apart from an
    ''' explicit zero.
    ''' </summary>
    Public Property Value As Decimal
End Class

Public Class TaxTotal
    Public Property TaxAmount As Amount
    Public Property TaxSubtotal As List(Of TaxSubtotal)
End Class

Public Class TaxSubtotal
    Public Property TaxableAmount As Amount
    Public Property TaxAmount As Amount
    Public Property TaxCategory As TaxCategory
End Class

Public Class TaxCategory
    Public Property ID As String
    Public Property Name As String
    ''' <summary>
    ''' As with Amount.Value, an unset Percent reads 0.
    ''' </summary>
    Public Property Percent As Decimal
    Public Property TaxExemptionReason As String
    Public Property TaxScheme As TaxScheme
End Class

Public Class InvoiceLine
    Public Property ID As String
    Public Property InvoicedQuantity As InvoicedQuantity
    Public Property LineExtensionAmount As Amount
    Public Property Item As Item
    Public Property Price As Price
    ''' <summary>
    ''' Reuses the document-level TaxTotal class, so a line can carry its own tax amount and
    ''' subtotals.
    ''' </summary>
    Public Property TaxTotal As TaxTotal
    ''' <summary>
    ''' Each line has a single allowance or charge, not a list.
    ''' </summary>
    Public Property AllowanceCharge As AllowanceCharge
End Class

Public Class InvoicedQuantity
    Public Property UnitCode As String
    ''' <summary>
    ''' Price.BaseQuantity also uses this class, so a unit code and a decimal count travel together
    ''' in both places.
    ''' </summary>
    Public Property Value As Decimal
End Class

Public Class Item
    Public Property Name As String
    Public Property CommodityClassification As CommodityClassification
    ''' <summary>
    ''' Reuses TaxCategory, so the item's category has the same ID, Percent and TaxScheme members as
    ''' a tax subtotal's.
    ''' </summary>
    Public Property ClassifiedTaxCategory As TaxCategory
End Class

Public Class CommodityClassification
    Public Property ItemClassificationCode As ItemClassificationCode
End Class

Public Class ItemClassificationCode
    Public Property ListID As String
    Public Property Value As String
End Class

Public Class Price
    Public Property PriceAmount As PriceAmount
    ''' <summary>
    ''' PriceAmount applies to BaseQuantity units: a PriceAmount of 10 with a BaseQuantity of 2
    ''' means 5 per unit.
    ''' </summary>
    Public Property BaseQuantity As InvoicedQuantity
End Class

Public Class PriceAmount
    Inherits Amount
End Class

Public Class AllowanceCharge
    ''' <summary>
    ''' Kept as text, unlike CopyIndicator, so callers compare the literal value, such as true or
    ''' false, themselves.
    ''' </summary>
    Public Property ChargeIndicator As String
    Public Property Amount As Amount
    Public Property BaseAmount As Amount
End Class
