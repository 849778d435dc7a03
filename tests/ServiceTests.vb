Imports Newtonsoft.Json.Linq
Imports Xunit

' The jobs that read and update records, through DPAPIService against the ERP stand-in.
Public Class ServiceTests
    Implements IClassFixture(Of ErpFixture)

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so every test gets its own DPAPIService,
    ''' while the one ErpFixture and the ERP data it serves are shared by all tests in the class;
    ''' records changed by one test (H300, V100, 1002) stay changed for the others.
    ''' </summary>
    Private ReadOnly Service As New DPAPIService

    ''' <summary>
    ''' The fixture is taken only so xUnit creates it before any test runs; the tests reach the ERP
    ''' through the shared ErpFixture.Erp instead of this parameter.
    ''' </summary>
    Public Sub New(ByVal Fixture As ErpFixture)
    End Sub

    <Fact>
    Public Sub CountAccessChecksLoginAndRight()
        Assert.True(Service.CountAccess(New AccessRequest With {.Username = "admin", .Password = "secret"}).Success)
        Dim NoName As AccessResponse = Service.CountAccess(New AccessRequest With {.Username = "", .Password = "secret"})
        ' An empty username is rejected with code 1 before any password check, even though the
        ' password is valid.
        Assert.Equal({"1", "Login Not Specified"}, {NoName.ErrorCode, NoName.ErrorDesc})
        ' A known user with the wrong password gets code 3, distinct from the missing-login code
        ' 1.
        Assert.Equal("3", Service.CountAccess(New AccessRequest With {.Username = "admin", .Password = "wrong"}).ErrorCode)
        Assert.Equal("4", Service.CountAccess(New AccessRequest With {.Username = "clerk", .Password = "clerk1"}).ErrorCode)
        ' Code 4 here is not a login failure: DPSetUserIDLogsInWithTheSessionUser shows the ERP
        ' accepts sales with "top,secret", so 4 marks a user who logs in but is still refused.
        Assert.Equal("4", Service.CountAccess(New AccessRequest With {.Username = "sales", .Password = "top,secret"}).ErrorCode)
    End Sub

    <Fact>
    Public Sub GetItemByNumber()
        Dim Item As ItemResponse = Service.GetItem(New ItemRequest With {.Username = "admin", .Password = "secret", .ItemNumber = "W100"})
        Assert.True(Item.Success)
        ' With no customer number the customer price equals the retail price, and the unused third
        ' description comes back as an empty string rather than Nothing. The expected numbers fit
        ' available = on hand − reserved + on order (50 − 5 + 10 = 55).
        Assert.Equal({"Widget", "Blue", "", "EA", "50", "5", "10", "55", "48", "9.99", "9.99"},
                     {Item.ItemDescription, Item.ItemDescription2, Item.ItemDescription3, Item.UnitOfMeasure, Item.QuantityOnHand, Item.QuantityReserved,
                      Item.QuantityOnOrder, Item.QuantityAvailable, Item.CurrentCount, Item.RetailPrice, Item.CustomerPrice})
    End Sub

    <Fact>
    Public Sub GetItemByBarcodeWithCustomerPriceOrNotFound()
        ' The lookup key is a barcode, not an item number. The customer number includes
        ' punctuation and a space, yet a customer price different from retail (21 vs 24) comes
        ' back, so it still resolves to a customer.
        Dim ByBarcode As ItemResponse = Service.GetItem(New ItemRequest With {.Username = "admin", .Password = "secret", .ItemNumber = "098765432109", .CustomerNumber = "(100) 1"})
        Assert.Equal({"Gadget", "24", "21"}, {ByBarcode.ItemDescription, ByBarcode.RetailPrice, ByBarcode.CustomerPrice})
        ' The same item priced for customer 1001 gives 8.49 instead of the 9.99 retail price.
        Assert.Equal("8.49", Service.GetItem(New ItemRequest With {.Username = "admin", .Password = "secret", .ItemNumber = "W100", .CustomerNumber = "1001"}).CustomerPrice)
        ' An unknown item number or barcode yields code 5.
        Assert.Equal("5", Service.GetItem(New ItemRequest With {.Username = "admin", .Password = "secret", .ItemNumber = "NONE"}).ErrorCode)
    End Sub

    <Fact>
    Public Sub UpdateCountIsReadBackByGetItem()
        Assert.True(Service.UpdateCount(New UpdateCountRequest With {.Username = "admin", .Password = "secret", .ItemNumber = "H300", .NewCount = 7.5}).Success)
        ' A fractional count survives the round trip and is returned as the string "7.5".
        Assert.Equal("7.5", Service.GetItem(New ItemRequest With {.Username = "admin", .Password = "secret", .ItemNumber = "H300"}).CurrentCount)
        Assert.True(Service.UpdateCount(New UpdateCountRequest With {.Username = "admin", .Password = "secret", .ItemNumber = "055555555555", .NewCount = 6}).Success)
        ' The barcode update above changed H300's count from 7.5 to 6, which shows that
        ' 055555555555 resolves to H300. The leading "0" is the ERP call's result code, and
        ' updphyscnt is set to "Y" by the update.
        Assert.Equal({"0", "6", "Y"}, ErpFixture.Erp("getrec~filetype=im01,key=`H300`,fields=(count,updphyscnt)"))
        ' UpdateCount uses the same not-found code 5 as GetItem.
        Assert.Equal("5", Service.UpdateCount(New UpdateCountRequest With {.Username = "admin", .Password = "secret", .ItemNumber = "NONE", .NewCount = 1}).ErrorCode)
    End Sub

    <Fact>
    Public Sub UpdateVendorAddsOrUpdates()
        Dim Added As VendorResponse = Service.UpdateVendor(New VendorRequest With {.Username = "admin", .Password = "secret", .VendorNumber = "V200", .VendorName = "Tools, Ltd", .VendorCity = "Peoria"})
        Assert.Equal("Add Vendor Success", Added.ErrorDesc)
        ' A comma inside the name is stored intact, and an address that was not sent reads back
        ' empty.
        Assert.Equal({"0", "Tools, Ltd", "", "Peoria"}, ErpFixture.Erp("getrec~filetype=ap01,key=`V200`,fields=(name,vaddr1[1],vcity[1])"))
        ' V100 already exists, so the same call takes the update path and reports a different
        ' ErrorDesc.
        Dim Updated As VendorResponse = Service.UpdateVendor(New VendorRequest With {.Username = "admin", .Password = "secret", .VendorNumber = "V100", .VendorName = "Parts Two", .VendorAddress1 = "5 Road"})
        Assert.Equal("Update Vendor Success", Updated.ErrorDesc)
        Assert.Equal({"0", "Parts Two", "5 Road", ""}, ErpFixture.Erp("getrec~filetype=ap01,key=`V100`,fields=(name,vaddr1[1],vcity[1])"))
        ' An empty vendor number is rejected with code 2.
        Assert.Equal("2", Service.UpdateVendor(New VendorRequest With {.Username = "admin", .Password = "secret", .VendorNumber = ""}).ErrorCode)
        Assert.True(Service.UpdateVendor(New VendorRequest With {.Username = "admin", .Password = "secret", .VendorNumber = "V300", .VendorName = "Bob`s Tools", .VendorCity = "Peoria"}).Success)
        ' The ERP commands quote keys with backticks, and a backtick in the name is stored as an
        ' apostrophe.
        Assert.Equal({"0", "Bob's Tools", "Peoria"}, ErpFixture.Erp("getrec~filetype=ap01,key=`V300`,fields=(name,vcity[1])"))
    End Sub

    <Fact>
    Public Sub UpdateCustomerAddsOrChangesOnlyTheFieldsSent()
        ' The number is sent with a dash, and the read-back below shows it stored as digits only
        ' ("5550000").
        Assert.Equal("Add Customer Success", Service.UpdateCustomer(New CustomerRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "555-0000",
            .CustomerName = "Corner Shop", .CustomerCity = "Peoria", .EmailAddress = "corner@shop.example"}).ErrorDesc)
        ' The new customer is found by email alone, and a new account reads back a zero balance.
        Dim Added As GetCustomerResponse = Service.GetCustomer(New GetCustomerRequest With {.Username = "admin", .Password = "secret", .EmailAddress = "corner@shop.example"})
        Assert.Equal({"5550000", "Corner Shop", "Peoria", "0"}, {Added.CustomerNumber, Added.CustomerName, Added.BillCity, Added.BalanceDue})
        ' Address2 is sent as an explicit empty string and so is cleared. Address1 and state are
        ' not sent, so they keep their old values ("2 Oak Ave", "CA").
        Assert.Equal("Update Customer Success", Service.UpdateCustomer(New CustomerRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1002",
            .CustomerName = "Baker Two", .CustomerAddress2 = "", .CustomerCity = "San Diego"}).ErrorDesc)
        Dim Changed As GetCustomerResponse = Service.GetCustomer(New GetCustomerRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1002"})
        Assert.Equal({"Baker Two", "2 Oak Ave", "", "San Diego", "CA"}, {Changed.CustomerName, Changed.BillAddress1, Changed.BillAddress2, Changed.BillCity, Changed.BillState})
    End Sub

    <Fact>
    Public Sub GetCustomerAnswersBalanceAndUnpaidItems()
        Dim Customer As GetCustomerResponse = Service.GetCustomer(New GetCustomerRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1001"})
        Assert.True(Customer.Success)
        Assert.Equal({"Acme Hardware", "orders@acme.example", "JS", "Springfield", "140.5"}, {Customer.CustomerName, Customer.EmailAddress, Customer.Salesman, Customer.BillCity, Customer.BalanceDue})
        ' UnpaidItems is a JSON array carried as a string; each element has InvoiceNumber,
        ' InvoiceTypeDesc and InvoiceAmountDue.
        Dim Items As JArray = JArray.Parse(Customer.UnpaidItems)
        ' A credit memo appears alongside invoices, and its amount due is listed as a positive
        ' number.
        Assert.Equal({"5001 Inv 110", "5002 CM 30.5"}, Items.Select(Function(i) i("InvoiceNumber").ToString() & " " & i("InvoiceTypeDesc").ToString() & " " & i("InvoiceAmountDue").ToString()))
    End Sub

    <Fact>
    Public Sub GetCustomerFindsByEmailOrWebUser()
        Assert.Equal("1001", Service.GetCustomer(New GetCustomerRequest With {.Username = "admin", .Password = "secret", .EmailAddress = "orders@acme.example"}).CustomerNumber)
        ' The email here belongs to the web-user lookup and still resolves to customer 1002.
        Assert.Equal("1002", Service.GetCustomer(New GetCustomerRequest With {.Username = "admin", .Password = "secret", .EmailAddress = "buyer@web.example"}).CustomerNumber)
        Assert.Equal("2", Service.GetCustomer(New GetCustomerRequest With {.Username = "admin", .Password = "secret"}).ErrorCode)
        ' A request with neither number nor email, and an email that matches no one, both give
        ' code 2.
        Assert.Equal("2", Service.GetCustomer(New GetCustomerRequest With {.Username = "admin", .Password = "secret", .EmailAddress = "nobody@x.example"}).ErrorCode)
    End Sub

    <Fact>
    Public Sub CustomerLoginChecksTheCustomersPassword()
        Assert.Equal("1001", Service.CustomerLogin(New CustomerLoginRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1001", .CustomerPassword = "acme123"}).CustomerNumber)
        Assert.Equal("1002", Service.CustomerLogin(New CustomerLoginRequest With {.Username = "admin", .Password = "secret", .EmailAddress = "buyer@web.example", .CustomerPassword = "bake"}).CustomerNumber)
        ' The customer password is compared case-sensitively: "ACME123" fails where "acme123"
        ' succeeded.
        Dim Wrong As CustomerLoginResponse = Service.CustomerLogin(New CustomerLoginRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "1001", .CustomerPassword = "ACME123"})
        Assert.Equal({"3", "Invalid Customer Login"}, {Wrong.ErrorCode, Wrong.ErrorDesc})
        ' An unknown customer gives code 2 rather than 3, so the lookup fails before any password
        ' check.
        Dim Unknown As CustomerLoginResponse = Service.CustomerLogin(New CustomerLoginRequest With {.Username = "admin", .Password = "secret", .CustomerNumber = "999", .CustomerPassword = "x"})
        Assert.Equal({"2", "Customer Not Found"}, {Unknown.ErrorCode, Unknown.ErrorDesc})
    End Sub

    <Fact>
    Public Sub UpdateOrderShipmentsUpdatesTheOrder()
        ' The tracking-note flag is passed in lower case "y" and still produces the note checked
        ' below. All values in the shipment list, including amounts, are JSON strings.
        Dim Shipment As New OrderShipmentRequest With {.Username = "admin", .Password = "secret", .CarrierCode = "UPS", .AddTrackingDetailYN = "Y", .AddTrackingNoteYN = "y", .UpdateFreightChargeYN = "Y",
            .OrderShipmentList = "[{""OrderNumber"":""7001"",""TrackingNumber"":""1Z999"",""ShipMethod"":""Ground"",""FreightAmount"":""12.5"",""Weight"":""10.5"",""NumberPackages"":""2""}]"}
        Assert.True(Service.UpdateOrderShipments(Shipment).Success)
        ' Seven values come back for six requested fields because the first is the ERP result
        ' code. ldate is set to today's date.
        Assert.Equal({"0", DPLib.DPCurrentDate(), "2", "UPS", "1Z999", "Shipped FedEx", "12.5"}, ErpFixture.Erp("getrec~filetype=so01,key=7001,fields=(ldate,packages,scac,pronum,status,framt)"))
        ' The order's line records 3, 4 and 5 receive the ship-via, tracking and ship-date texts.
        Assert.Equal({"0", "Tracking #: 1Z999"}, ErpFixture.Erp("getrec~filetype=so02,key=(7001,4),fields=(desc)"))
        Assert.Equal({"0", "Shipped Via UPS Ground"}, ErpFixture.Erp("getrec~filetype=so02,key=(7001,3),fields=(desc)"))
        Assert.Equal({"0", "Shipped on " & DPLib.DPFormatDate(DPLib.DPCurrentDate())}, ErpFixture.Erp("getrec~filetype=so02,key=(7001,5),fields=(desc)"))
        ' The note attached to so01 order 7001 has its title plus tracking and weight lines in
        ' note slots 2 and 4.
        Assert.Equal({"0", "FedEx Shipment", "Tracking #: 1Z999", "Weight: 10.5 lbs"}, ErpFixture.Erp("getrec~filetype=note,key=(so01,7001),fields=(title,note[2],note[4])"))
        ' An empty shipment list gives code 2.
        Assert.Equal("2", Service.UpdateOrderShipments(New OrderShipmentRequest With {.Username = "admin", .Password = "secret", .OrderShipmentList = ""}).ErrorCode)
    End Sub

    <Fact>
    Public Sub DPCommConnectsInMessageModeTwoForANegativePort()
        Dim Comm As New DPComm
        ' The port is passed as a negative number, along with an empty host and credentials.
        Assert.Equal(0, Comm.DPConnect("", "-" & DPLib.DPVar("DPPortNumber"), "", ""))
        Assert.Equal(2, Comm.MessageMode)
        Assert.Equal(0, Comm.DPSendMessage("login~username=admin,password=secret"))
        ' keyno=5 searches im01 by its barcode key instead of the item number, and returns W100.
        Assert.Equal(0, Comm.DPSendMessage("getrec~filetype=im01,keyno=5,key=`012345678905`,fields=(num,desc)"))
        ' The parameter count is 2, matching the two requested fields, and result code 0 means the
        ' record was found.
        Assert.Equal({2, 0}, {Comm.DPGetParamCount(), Comm.DPGetResultCode()})
        ' Results are indexed from 1, and index 3 is past the count, so it returns an empty
        ' string.
        Assert.Equal({"W100", "Widget", ""}, {Comm.DPGetResult(1), Comm.DPGetResult(2), Comm.DPGetResult(3)})
        Comm.DPDisconnect()
    End Sub

    <Fact>
    Public Sub DPSetUserIDLogsInWithTheSessionUser()
        Dim Probe As AspNetProbe = AspNetProbe.Create()
        ' SetUserID returns an array whose first element is 0 on success and −1 for a bad
        ' password.
        Assert.Equal({0, 0}, Probe.SetUserID(DPLib.DPVar("DPPortNumber"), "admin", "secret"))
        Assert.Equal(-1, Probe.SetUserID(DPLib.DPVar("DPPortNumber"), "admin", "wrong")(0))
        ' A password containing a comma still logs in, even though the ERP command strings use
        ' commas between parameters.
        Assert.Equal(0, Probe.SetUserID(DPLib.DPVar("DPPortNumber"), "sales", "top,secret")(0))
    End Sub

End Class
