Imports Newtonsoft.Json.Linq
Imports Xunit

' GetShippingOrderList through DPAPIService against the ERP stand-in.
Public Class ShippingOrderListTests
    Implements IClassFixture(Of ErpFixture)

    ''' <summary>
    ''' Each test gets a new service, but the ERP data is shared across tests, so statuses moved by
    ''' one test stay moved for the others.
    ''' </summary>
    Private ReadOnly Service As New DPAPIService

    Public Sub New(ByVal Fixture As ErpFixture)
    End Sub

    ''' <summary>
    ''' Wraps GetShippingOrderList with admin credentials so each test only supplies the two
    ''' statuses.
    ''' </summary>
    Private Function List(ByVal CurrentStatus As String, ByVal NewStatus As String) As GetOrderListResponse
        Return Service.GetShippingOrderList(New GetOrderListRequest With {.Username = "admin", .Password = "secret", .CurrentStatus = CurrentStatus, .NewStatus = NewStatus})
    End Function

    <Fact>
    Public Sub ListsOrdersToShipAndMovesThem()
        Dim Listed As GetOrderListResponse = List("ready", "PICKING")
        Assert.True(Listed.Success)
        Dim Orders As JArray = JArray.Parse(Listed.OrderList)
        ' Only orders in the current status are listed; 7004, held in HOLD, is not included.
        Assert.Equal({"7001", "7002", "7005"}, Orders.Select(Function(o) o("OrderNumber").ToString()))
        Dim Field As Func(Of Integer, String, String) = Function(o, f) Orders(o)(f).ToString()
        ' "Same" and empty ship-to addresses take the customer's; phone and contact always come from the customer.
        Assert.Equal({"100 Main St", "Suite 5", "Springfield", "IL", "62701", "USA", "217-555-0100", "Ann Lee", "10.5"},
                     {"Address1", "Address2", "City", "State", "ZipCode", "Country", "Phone", "AttentionTo", "Weight"}.Select(Function(f) Field(0, f)))
        Assert.Equal({"9 Elm St", "Beverly Hills", "90210", "213-555-0199", "Bob Baker", "3"},
                     {"Address1", "City", "ZipCode", "Phone", "AttentionTo", "Weight"}.Select(Function(f) Field(1, f)))
        ' An order with no weight reports "0" rather than an empty string.
        Assert.Equal({"2 Oak Ave", "Los Angeles", "0"}, {"Address1", "City", "Weight"}.Select(Function(f) Field(2, f)))
        ' Listing also moves each listed order to the new status.
        Assert.Equal({"0", "PICKING"}, ErpFixture.Erp("getrec~filetype=so01,key=7001,fields=(status)"))
        ' A second listing finds nothing because the first call already moved every matching
        ' order, and an empty result is "[]", not an error.
        Assert.Equal("[]", List("READY", "PICKING").OrderList)
    End Sub

    <Fact>
    Public Sub NeedsBothStatuses()
        Assert.Equal("2", List("", "PICKING").ErrorCode)
        Assert.Equal("2", List("HOLD", "").ErrorCode)
        ' When a status is missing, the request fails with code 2 and no order is changed: 7004 is
        ' still HOLD.
        Assert.Equal({"0", "HOLD"}, ErpFixture.Erp("getrec~filetype=so01,key=7004,fields=(status)"))
    End Sub

End Class
