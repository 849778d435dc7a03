Imports Microsoft.VisualBasic

#Region "Request"
''' <summary>
''' Unlike every other request class in this file, it carries no Username or Password, so it holds
''' no credentials of its own.
''' </summary>
Public Class Request
    Public Property DepYear() As String
    Public Property Initials() As String
    Public Property Reference() As String
    Public Property Description() As String
    ''' <summary>
    ''' Amount is a Double, so an unset value reads as 0 rather than as missing, while most other
    ''' money fields in this file are Strings and stay Nothing when unset.
    ''' </summary>
    Public Property Amount() As Double
End Class
#End Region

#Region "Response"
''' <summary>
''' Shared result shape. AccessResponse, UpdateCountResponse, VendorResponse and CustomerResponse
''' inherit it and add nothing, so those four differ only by type name.
''' </summary>
Public Class Response
    ''' <summary>
    ''' The explicit False matches the Boolean default, so a new response reads as unsuccessful
    ''' until something sets Success to True.
    ''' </summary>
    Public Property Success() As Boolean = False
    ''' <summary>
    ''' ErrorCode and ErrorDesc start as Nothing, not as empty strings, so a caller that tests them
    ''' for emptiness must also handle Nothing.
    ''' </summary>
    Public Property ErrorCode() As String
    Public Property ErrorDesc() As String
End Class
#End Region

#Region "Access"
''' <summary>
''' Holds one Username/Password pair. Every request class below repeats the same two properties
''' rather than nesting this type, so the credentials sit on each individual request.
''' </summary>
Public Class AccessRequest
    Public Property Username() As String
    Public Property Password() As String
End Class
Public Class AccessResponse
    Inherits Response
End Class
#End Region

#Region "Item"
Public Class ItemRequest
    Public Property Username() As String
    Public Property Password() As String
    Public Property ItemNumber() As String
    Public Property CustomerNumber() As String
End Class
''' <summary>
''' It repeats Success, ErrorCode and ErrorDesc instead of inheriting Response, so an ItemResponse
''' cannot be passed where a Response is expected. The same holds for every other response class
''' below that declares those three properties itself.
''' </summary>
Public Class ItemResponse
    Public Property Success() As Boolean = False
    Public Property ErrorCode() As String
    Public Property ErrorDesc() As String
    Public Property ItemDescription() As String
    Public Property ItemDescription2() As String
    Public Property ItemDescription3() As String
    Public Property ItemDescription4() As String
    Public Property UnitOfMeasure() As String
    ''' <summary>
    ''' Quantities and prices are Strings, so any arithmetic needs an explicit parse, and a
    ''' non-numeric value passes through these types unnoticed until that parse.
    ''' </summary>
    Public Property QuantityOnHand() As String
    Public Property QuantityReserved() As String
    Public Property QuantityOnOrder() As String
    Public Property QuantityAvailable() As String
    Public Property CurrentCount() As String
    Public Property RetailPrice() As String
    Public Property CustomerPrice() As String
End Class
#End Region

#Region "UpdateCount"
Public Class UpdateCountRequest
    Public Property Username() As String
    Public Property Password() As String
    Public Property ItemNumber() As String
    ''' <summary>
    ''' NewCount is a Double that defaults to 0, so an unset count cannot be told apart from a real
    ''' zero count.
    ''' </summary>
    Public Property NewCount() As Double
End Class
Public Class UpdateCountResponse
    Inherits Response
End Class
#End Region

#Region "Vendor"
Public Class VendorRequest
    Public Property Username() As String
    Public Property Password() As String
    Public Property VendorNumber() As String
    Public Property VendorName() As String
    Public Property VendorAddress1() As String
    Public Property VendorAddress2() As String
    Public Property VendorCity() As String
    Public Property VendorState() As String
    Public Property VendorZip() As String
End Class
Public Class VendorResponse
    Inherits Response
End Class
#End Region

#Region "Customer"
Public Class CustomerRequest
    Public Property Username() As String
    Public Property Password() As String
    Public Property CustomerNumber() As String
    Public Property CustomerName() As String
    Public Property CustomerAddress1() As String
    Public Property CustomerAddress2() As String
    Public Property CustomerCity() As String
    Public Property CustomerState() As String
    Public Property CustomerZip() As String
    Public Property CustomerCountry() As String
    Public Property Contact() As String
    Public Property PhoneNumber() As String
    Public Property EmailAddress() As String
End Class
Public Class CustomerResponse
    Inherits Response
End Class
#End Region

#Region "ARInvoice"
''' <summary>
''' Every field is a String, including the date, discount, freight and tax. InvoiceDetail holds all
''' line detail in one String whose layout these types do not define.
''' </summary>
Public Class ARInvoiceRequest
    Public Property Username() As String
    Public Property Password() As String
    Public Property CustomerNumber() As String
    Public Property EmailAddress() As String
    Public Property InvoiceType() As String
    Public Property InvoiceDate() As String
    Public Property Description() As String
    Public Property SONumber() As String
    Public Property CustomerPO() As String
    Public Property ShipName() As String
    Public Property ShipAddr1() As String
    Public Property ShipAddr2() As String
    Public Property ShipCity() As String
    Public Property ShipState() As String
    Public Property ShipZip() As String
    Public Property ShipCountry() As String
    Public Property DiscountPercent() As String
    Public Property Salesman() As String
    Public Property FreightAmount() As String
    Public Property TaxAmount() As String
    Public Property InvoiceDetail() As String
End Class
''' <summary>
''' Adds InvoiceNumber to the usual three result fields, and it stays Nothing until something sets
''' it.
''' </summary>
Public Class ARInvoiceResponse
    Public Property Success() As Boolean = False
    Public Property ErrorCode() As String
    Public Property ErrorDesc() As String
    Public Property InvoiceNumber() As String
End Class
#End Region

#Region "SalesOrder"
''' <summary>
''' Mirrors ARInvoiceRequest field for field, with OrderType, OrderDate and OrderDetail in place of
''' the invoice fields, plus DepositAmount, ShipVia and TrackingNumber.
''' </summary>
Public Class SalesOrderRequest
    Public Property Username() As String
    Public Property Password() As String
    Public Property CustomerNumber() As String
    Public Property EmailAddress() As String
    Public Property OrderType() As String
    Public Property OrderDate() As String
    Public Property Description() As String
    Public Property SONumber() As String
    Public Property CustomerPO() As String
    Public Property ShipName() As String
    Public Property ShipAddr1() As String
    Public Property ShipAddr2() As String
    Public Property ShipCity() As String
    Public Property ShipState() As String
    Public Property ShipZip() As String
    Public Property ShipCountry() As String
    Public Property DiscountPercent() As String
    Public Property Salesman() As String
    Public Property FreightAmount() As String
    Public Property DepositAmount() As String
    Public Property TaxAmount() As String
    Public Property ShipVia() As String
    Public Property TrackingNumber() As String
    Public Property OrderDetail() As String
End Class
Public Class SalesOrderResponse
    Public Property Success() As Boolean = False
    Public Property ErrorCode() As String
    Public Property ErrorDesc() As String
    Public Property SONumber() As String
End Class
#End Region

#Region "GetCustomer"
''' <summary>
''' Carries both CustomerNumber and EmailAddress, and the class sets no rule on which of them must
''' be filled.
''' </summary>
Public Class GetCustomerRequest
    Public Property Username() As String
    Public Property Password() As String
    Public Property CustomerNumber() As String
    Public Property EmailAddress() As String
End Class
Public Class GetCustomerResponse
    Public Property Success() As Boolean = False
    Public Property ErrorCode() As String
    Public Property ErrorDesc() As String
    Public Property CustomerNumber() As String
    Public Property CustomerName() As String
    Public Property EmailAddress() As String
    Public Property Salesman() As String
    Public Property BillAddress1() As String
    Public Property BillAddress2() As String
    Public Property BillCity() As String
    Public Property BillState() As String
    Public Property BillZip() As String
    Public Property BillCountry() As String
    Public Property BalanceDue() As String
    ''' <summary>
    ''' Nothing in this class refers to AROpenItems, so UnpaidItems, a String, is the only place
    ''' here for the unpaid items, and BalanceDue is likewise text.
    ''' </summary>
    Public Property UnpaidItems() As String
End Class
''' <summary>
''' Holds one open item's fields, all Strings, including the due date and amount. No property in
''' this file has this type.
''' </summary>
Public Class AROpenItems
    Public Property InvoiceNumber() As String
    Public Property InvoiceDate() As String
    Public Property InvoiceType() As String
    Public Property InvoiceTypeDesc() As String
    Public Property InvoiceDescription() As String
    Public Property InvoiceDueDate() As String
    Public Property InvoiceAmountDue() As String
End Class
#End Region

#Region "CustomerLogin"
Public Class CustomerLoginRequest
    Public Property Username() As String
    Public Property Password() As String
    Public Property CustomerNumber() As String
    Public Property EmailAddress() As String
    ''' <summary>
    ''' CustomerPassword is kept apart from Password, which follows the same Username/Password
    ''' pattern as the other requests.
    ''' </summary>
    Public Property CustomerPassword() As String
End Class
Public Class CustomerLoginResponse
    Public Property Success() As Boolean = False
    Public Property ErrorCode() As String
    Public Property ErrorDesc() As String
    Public Property CustomerNumber() As String
End Class
#End Region

#Region "ARPayment"
''' <summary>
''' Card and bank account fields sit side by side in one class. PaymentTypeCCorACH is a plain
''' String, and nothing in the type keeps the card fields and the bank fields exclusive of each
''' other.
''' </summary>
Public Class ARPaymentRequest
    Public Property Username() As String
    Public Property Password() As String
    Public Property CustomerNumber() As String
    Public Property EmailAddress() As String
    Public Property TransactionType() As String
    Public Property TransactionDate() As String
    Public Property Description() As String
    Public Property PaymentAmount() As String
    Public Property PaymentTypeCCorACH() As String
    Public Property CreditCardNumber() As String
    Public Property CreditCardExpiration() As String
    Public Property CreditCardSecurityCode() As String
    Public Property CreditCardHolderName() As String
    Public Property ACHBankAccountNumber() As String
    Public Property ACHBankRoutingNumber() As String
    ''' <summary>
    ''' OpenItemList is one String, not a collection, so any list of items has to be packed into
    ''' text.
    ''' </summary>
    Public Property OpenItemList() As String
End Class
Public Class ARPaymentResponse
    Public Property Success() As Boolean = False
    Public Property ErrorCode() As String
    Public Property ErrorDesc() As String
    Public Property AuthNumber() As String
End Class
#End Region

#Region "OrderShipment"
''' <summary>
''' The three YN properties are Strings, not Booleans, so the class accepts any text there.
''' OrderShipmentList carries every shipment in a single String.
''' </summary>
Public Class OrderShipmentRequest
    Public Property Username() As String
    Public Property Password() As String
    Public Property CarrierCode() As String
    Public Property AddTrackingDetailYN() As String
    Public Property AddTrackingNoteYN() As String
    Public Property UpdateFreightChargeYN() As String
    Public Property OrderShipmentList() As String
End Class
Public Class OrderShipmentResponse
    Public Property Success() As Boolean = False
    Public Property ErrorCode() As String
    Public Property ErrorDesc() As String
End Class
#End Region

#Region "GetOrderList"
''' <summary>
''' CurrentStatus and NewStatus are both free Strings with no constraint at the type level.
''' </summary>
Public Class GetOrderListRequest
    Public Property Username() As String
    Public Property Password() As String
    Public Property CurrentStatus() As String
    Public Property NewStatus() As String
End Class
Public Class GetOrderListResponse
    Public Property Success() As Boolean = False
    Public Property ErrorCode() As String
    Public Property ErrorDesc() As String
    ''' <summary>
    ''' This OrderList is a String, while a class named OrderList is declared just below, and the
    ''' property does not use that class.
    ''' </summary>
    Public Property OrderList() As String
End Class
''' <summary>
''' Holds one order's address, contact and weight, every one a String, so Weight is text as well.
''' </summary>
Public Class OrderList
    Public Property CustomerNumber() As String
    Public Property CustomerName() As String
    Public Property Address1() As String
    Public Property Address2() As String
    Public Property City() As String
    Public Property State() As String
    Public Property ZipCode() As String
    Public Property Country() As String
    Public Property Phone() As String
    Public Property Weight() As String
    Public Property OrderNumber() As String
    Public Property AttentionTo() As String
    Public Property EmailAddress() As String
End Class
#End Region
