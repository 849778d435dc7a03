Imports Microsoft.VisualBasic

#Region "Request"
Public Class Request
    Public Property DepYear() As String
    Public Property Initials() As String
    Public Property Reference() As String
    Public Property Description() As String
    Public Property Amount() As Double
End Class
#End Region

#Region "Response"
Public Class Response
    Public Property Success() As Boolean = False
    Public Property ErrorCode() As String
    Public Property ErrorDesc() As String
End Class
#End Region

#Region "ARPayment"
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
    Public Property OrderList() As String
End Class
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
