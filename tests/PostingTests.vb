Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Xunit

' PostARInvoice, PostSalesOrder and PostARPayment through DPAPIService against the ERP stand-in.
Public Class PostingTests
    Implements IClassFixture(Of ErpFixture)

    Private ReadOnly Service As New DPAPIService
    ''' <summary>
    ''' The two lines total 43.98: 2 × 9.99 = 19.98 for W100, and 24 for the item given by the
    ''' number 098765432109, which the tests expect to reach the ERP as G200.
    ''' </summary>
    Private Const Lines As String = "[{""ItemNumber"":""W100"",""LineDescription"":""Widget (blue)"",""Quantity"":""2"",""UnitOfMeasure"":""EA"",""UnitPrice"":""9.99"",""SalesAmount"":""19.98""}," &
                                    "{""ItemNumber"":""098765432109"",""LineDescription"":""Gadget"",""Quantity"":""1"",""UnitOfMeasure"":""BX"",""UnitPrice"":""24"",""SalesAmount"":""24""}]"

    Public Sub New(ByVal Fixture As ErpFixture)
    End Sub

    Private Function Customer(ByVal Number As String) As GetCustomerResponse
        Return Service.GetCustomer(New GetCustomerRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = Number})
    End Function

    Private Function Balance(ByVal Number As String) As Double
        Return CDbl(Customer(Number).BalanceDue)
    End Function

    ' What the stand-in printed (one line a message) while Job ran.
    Private Shared Function MessagesDuring(ByVal Job As Action) As String
        Dim Printed As New StringWriter
        Dim Before As TextWriter = Console.Out
        Console.SetOut(Printed)
        Try
            Job()
        Finally
            Console.SetOut(Before)
        End Try
        Return Printed.ToString()
    End Function

    <Fact>
    Public Sub PostARInvoiceIsListedAsUnpaid()
        Dim Posted As ARInvoiceResponse = Nothing
        ' Balances are checked relative to Before because other tests in the class may already
        ' have posted to the same customer.
        Dim Before As Double = Balance("1001")
        Dim Messages As String = MessagesDuring(Sub() Posted = Service.PostARInvoice(New ARInvoiceRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1001",
            .Description = "Web invoice", .ShipZip = "62701", .FreightAmount = "5", .TaxAmount = "2.75", .InvoiceDetail = Lines}))
        Assert.True(Posted.Success)
        Dim After As GetCustomerResponse = Customer("1001")
        Dim Item As JToken = JArray.Parse(After.UnpaidItems).Single(Function(i) i("InvoiceNumber").ToString() = Posted.InvoiceNumber)
        Assert.Equal({"Web invoice", "121626", "51.73"}, {Item("InvoiceDescription").ToString(), Item("InvoiceDate").ToString(), Item("InvoiceAmountDue").ToString()})
        Assert.Equal(Before + 51.73, CDbl(After.BalanceDue), 2)
        ' The second line's detail message must carry code S2, item G200, the description, taxable
        ' flag Y and quantity 1, in that order.
        Assert.Contains("data=(`S2`,`G200`,`Gadget`,`Y`,`1`", Messages)
    End Sub

    <Fact>
    Public Sub PostARInvoiceFindsTheCustomerByEmailOrFails()
        Dim Before As Double = Balance("1002")
        ' With no freight or tax given, the balance is expected to grow by the line total only,
        ' 43.98.
        Dim ByEmail As ARInvoiceResponse = Service.PostARInvoice(New ARInvoiceRequest With {.Username = "admin", .Password = "secret", .EmailAddress = "baker@supply.example",
            .InvoiceDate = "120126", .InvoiceDetail = Lines})
        Assert.True(ByEmail.Success)
        Assert.Equal(Before + 43.98, Balance("1002"), 2)
        ' The test expects customer 555 to be unknown, giving error 2.
        Dim Unknown As ARInvoiceResponse = Service.PostARInvoice(New ARInvoiceRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "555", .InvoiceDetail = Lines})
        Assert.Equal({"2", "Customer Not Found"}, {Unknown.ErrorCode, Unknown.ErrorDesc})
        ' A freight-only invoice has no lines; a line that the ERP refuses fails the invoice, and nothing is posted.
        Assert.True(Service.PostARInvoice(New ARInvoiceRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1002", .FreightAmount = "7"}).Success)
        Dim Refused As ARInvoiceResponse = Service.PostARInvoice(New ARInvoiceRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1002", .InvoiceDetail = Lines.Replace("""2""", """two""")})
        Assert.Equal({"6", "Invoice Detail Failed"}, {Refused.ErrorCode, Refused.ErrorDesc})
        ' This is 43.98 from the e-mail invoice plus 7 from the freight-only one; the refused
        ' invoice adds nothing.
        Assert.Equal(Before + 50.98, Balance("1002"), 2)
    End Sub

    <Fact>
    Public Sub PostSalesOrderStoresTheOrderTrackingAndDeposit()
        Dim Posted As SalesOrderResponse = Service.PostSalesOrder(New SalesOrderRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1001",
            .ShipName = "Dock 4", .ShipAddr1 = "1 Pier Rd", .ShipCity = "Chicago", .ShipState = "IL", .ShipZip = "60601", .ShipVia = "UPS", .TrackingNumber = "1Z123",
            .DepositAmount = "20", .Salesman = "John Smith", .OrderDetail = Lines})
        Assert.True(Posted.Success)
        ' The test expects the salesman name John Smith stored as JS, the 20 deposit posted onto
        ' the order, and status NEW as the data file's status for new orders.
        Assert.Equal({"0", "1001", "Acme Hardware", "NEW", "Dock 4", "1 Pier Rd", "Chicago", "60601", "UPS", "JS", "20"},
                     ErpFixture.Erp("getrec~filetype=so01,key=" & Posted.SONumber & ",fields=(cnum,cname,status,sname,saddr1,scity,szip,scac,slm,deposit)"))
        Assert.Equal({"0", "W100", "2", "0", "1.5"}, ErpFixture.Erp("getrec~filetype=so02,key=(" & Posted.SONumber & ",1),fields=(item,qtyord,qtyshp,weight)"))
        Assert.Equal({"0", "G200", "3"}, ErpFixture.Erp("getrec~filetype=so02,key=(" & Posted.SONumber & ",2),fields=(item,weight)"))
        Assert.Equal({"0", "..", "UPS"}, ErpFixture.Erp("getrec~filetype=so02,key=(" & Posted.SONumber & ",3),fields=(sc,desc)"))
        Assert.Equal({"0", "..", "1Z123"}, ErpFixture.Erp("getrec~filetype=so02,key=(" & Posted.SONumber & ",4),fields=(sc,desc)"))
        Assert.True(Service.PostSalesOrder(New SalesOrderRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1002"}).Success)
        Assert.Equal("6", Service.PostSalesOrder(New SalesOrderRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1002", .OrderDetail = Lines.Replace("""2""", """two""")}).ErrorCode)
    End Sub

    <Fact>
    Public Sub PostSalesOrderFallsToTheWebCustomerWithABillingNote()
        ' Customer 4242 is expected to be unknown, so the order goes to the WEB customer. The
        ' shopper's e-mail stays on the order, and the ship-to details are kept in a note keyed by
        ' (so01, order number).
        Dim Posted As SalesOrderResponse = Service.PostSalesOrder(New SalesOrderRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "4242",
            .EmailAddress = "new@shopper.example", .ShipName = "Jane Doe", .ShipAddr1 = "3 Lake St", .ShipCity = "Austin", .OrderDetail = Lines})
        Assert.True(Posted.Success)
        Assert.Equal({"0", "WEB", "new@shopper.example"}, ErpFixture.Erp("getrec~filetype=so01,key=" & Posted.SONumber & ",fields=(cnum,email)"))
        Assert.Equal({"0", "Billing Information", "Jane Doe", "3 Lake St", "Austin", "new@shopper.example"},
                     ErpFixture.Erp("getrec~filetype=note,key=(so01," & Posted.SONumber & "),fields=(title,note[1],note[2],note[3],note[4])"))
    End Sub

    <Fact>
    Public Sub PostARPaymentPaysTheListedItems()
        ' 45 + 9.99, 5.22 tax (9.5 %) and 6 freight: a total of 66.21 that is not exact as a Double.
        Dim Before As Double = Balance("1002")
        Dim Invoice As ARInvoiceResponse = Service.PostARInvoice(New ARInvoiceRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1002", .InvoiceDate = "121526",
            .ShipZip = "90210", .TaxAmount = "5.22", .FreightAmount = "6", .InvoiceDetail = "[{""ItemNumber"":""H300"",""LineDescription"":""Hammer"",""Quantity"":""3"",""UnitOfMeasure"":""EA"",""UnitPrice"":""15"",""SalesAmount"":""45""}," &
            "{""ItemNumber"":""012345678905"",""LineDescription"":""Widget"",""Quantity"":""1"",""UnitOfMeasure"":""EA"",""UnitPrice"":""9.99"",""SalesAmount"":""9.99""}]"})
        ' 45 + 9.99 + 5.22 + 6 = 66.21 is added to the balance.
        Assert.Equal(Before + 66.21, Balance("1002"), 2)
        Dim Paid As ARPaymentResponse = Nothing
        Dim Messages As String = MessagesDuring(Sub() Paid = Service.PostARPayment(New ARPaymentRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1002", .TransactionDate = "121626",
            .PaymentAmount = "66.21", .PaymentTypeCCorACH = "CC", .CreditCardNumber = "4111111111111111", .CreditCardSecurityCode = "123", .CreditCardExpiration = "1228", .CreditCardHolderName = "Bob Baker",
            .OpenItemList = "[{""InvoiceNumber"":""" & Invoice.InvoiceNumber & """,""InvoiceType"":""1"",""InvoiceDate"":""121526"",""InvoiceAmount"":""66.21""}]"}))
        Assert.True(Paid.Success)
        ' The card number and security code are expected in the payment message as one backquoted
        ' value joined by |.
        Assert.Contains("`4111111111111111|123`", Messages)
        Assert.NotEmpty(Paid.AuthNumber)
        Dim After As GetCustomerResponse = Customer("1002")
        Assert.DoesNotContain(Invoice.InvoiceNumber, JArray.Parse(After.UnpaidItems).Select(Function(i) i("InvoiceNumber").ToString()))
        Assert.Equal(Before, CDbl(After.BalanceDue), 2)
        ' Amounts written with a thousands separator are paid whole.
        Dim Large As ARInvoiceResponse = Service.PostARInvoice(New ARInvoiceRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1002",
            .InvoiceDetail = "[{""ItemNumber"":""H300"",""Quantity"":""80"",""UnitPrice"":""15"",""SalesAmount"":""1200""}]"})
        ' 80 × 15 = 1200, so paying 1,200.00 should clear the item and bring the balance back to
        ' Before.
        Assert.True(Service.PostARPayment(New ARPaymentRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1002", .PaymentAmount = "1,200.00",
            .OpenItemList = "[{""InvoiceNumber"":""" & Large.InvoiceNumber & """,""InvoiceType"":""1"",""InvoiceDate"":""121626"",""InvoiceAmount"":""1,200.00""}]"}).Success)
        Assert.DoesNotContain(Large.InvoiceNumber, JArray.Parse(Customer("1002").UnpaidItems).Select(Function(i) i("InvoiceNumber").ToString()))
        Assert.Equal(Before, Balance("1002"), 2)
    End Sub

    <Fact>
    Public Sub PostARPaymentByACHOrForAnUnknownCustomer()
        ' Due reads the amount still owed on invoice 5002 of customer 1001, so it can be compared
        ' before and after the payment.
        Dim Due As Func(Of Double) = Function() CDbl(JArray.Parse(Customer("1001").UnpaidItems).Single(Function(i) i("InvoiceNumber").ToString() = "5002")("InvoiceAmountDue"))
        Dim Before As Double = Due()
        ' The payment type is given in lower case, and the test expects this payment of 10 to
        ' lower the amount due by exactly 10.
        Dim Ach As ARPaymentResponse = Service.PostARPayment(New ARPaymentRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1001", .PaymentAmount = "10",
            .PaymentTypeCCorACH = "ach", .ACHBankAccountNumber = "000123", .ACHBankRoutingNumber = "021000021",
            .OpenItemList = "[{""InvoiceNumber"":""5002"",""InvoiceType"":""2"",""InvoiceDate"":""111526"",""InvoiceAmount"":""10""}]"})
        Assert.True(Ach.Success)
        Assert.Equal(Before - 10, Due(), 2)
        ' A payment for the unknown customer 555 is expected to fail with error 2.
        Assert.Equal("2", Service.PostARPayment(New ARPaymentRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "555", .PaymentAmount = "10"}).ErrorCode)
    End Sub

End Class
