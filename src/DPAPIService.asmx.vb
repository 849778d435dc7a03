Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports Newtonsoft.Json

''' <summary>
''' Every web method below follows one shape. It sets Success to True, checks the required request
''' fields, creates its own local DPComm and connects. It then sends a login command built from the
''' caller's Username and Password, usually a checkrights command, then the work commands, and
''' finally calls DPDisconnect. Each send returns an integer where 0 means success. Any other value
''' becomes a numbered ErrorCode with a short ErrorDesc and clears Success. The nested Else branches
''' make each later step depend on the earlier ones succeeding, and no connection outlives a call.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://www.erpservices.example/DPAPIServices")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class DPAPIService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Reports only whether the given credentials can log in and pass the checkrights test; it
    ''' reads no data. A True Success with no ErrorCode set means both commands returned 0. Failures
    ''' are coded 1 for missing credentials, 2 when DPConnect fails, 3 when the login command is
    ''' refused and 4 when the rights check is refused.
    ''' </summary>
    <WebMethod()>
    Public Function CountAccess(aRequest As AccessRequest) As AccessResponse

        Dim aRV As New AccessResponse
        Dim AlnoVioCmd As String
        Dim DPComm As New DPComm

        aRV.Success = True

        ' IsNullOrEmpty treats Nothing and an empty string alike, so either credential missing in
        ' either form yields code 1. The non-short-circuit Or evaluates both sides, which has no
        ' effect here because neither side has side effects. No connection is opened on this path.
        If String.IsNullOrEmpty(aRequest.Username) = True Or String.IsNullOrEmpty(aRequest.Password) = True Then
            aRV.ErrorCode = "1"
            aRV.ErrorDesc = "Login Not Specified"
            aRV.Success = False
        End If

        If aRV.Success = True Then

            ' All four DPConnect arguments are empty strings here, as in every other method, and a
            ' return of 0 is the only value treated as a connected session.
            Dim rc As Integer = DPComm.DPConnect("", "", "", "")

            If rc = 0 Then
                ' Commands are plain text of the form verb~name=value,name=value, with string
                ' values wrapped in backticks. Each request value goes through DPLib.DPCommandText
                ' before it is placed between the backticks, so for a username of jdoe the text
                ' starts login~username=`jdoe`,password=`. The same login text is rebuilt in each
                ' method.
                AlnoVioCmd = "login~username=`" & DPLib.DPCommandText(aRequest.Username) & "`,password=`" & DPLib.DPCommandText(aRequest.Password) & "`"
                rc = DPComm.DPSendMessage(AlnoVioCmd)
                If rc <> 0 Then
                    aRV.ErrorCode = "3"
                    aRV.ErrorDesc = "Invalid Login"
                    aRV.Success = False
                Else
                    ' Sent only after the login returned 0 and on the same DPComm, so the rights
                    ' check runs within that logged-in session. The system and option pair is a
                    ' fixed literal chosen per web method.
                    AlnoVioCmd = "checkrights~system=im,option=im0406"
                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                    If rc <> 0 Then
                        aRV.ErrorCode = "4"
                        aRV.ErrorDesc = "Permission Denied"
                        aRV.Success = False
                    End If
                End If
                ' Reached whether the login or rights step failed or passed, so the connection
                ' opened above is closed on every path that got past DPConnect without an
                ' exception.
                DPComm.DPDisconnect()
            Else
                aRV.ErrorCode = "2"
                aRV.ErrorDesc = "Cannot Connect"
                aRV.Success = False
            End If

        End If

        Return aRV

    End Function

    ''' <summary>
    ''' Looks up one inventory record and returns its descriptions, unit, quantities, current count
    ''' and prices, plus an optional customer-specific price. The item number is tried first as the
    ''' primary key and then through the alternate key named in the barcode comment below. Only if
    ''' both reads fail does the call report code 5. Unlike most other methods, it sends no
    ''' checkrights command after logging in.
    ''' </summary>
    <WebMethod()>
    Public Function GetItem(aRequest As ItemRequest) As ItemResponse

        Dim aRV As New ItemResponse
        Dim DPComm As New DPComm

        Dim iDesc As String = ""
        Dim iDesc2 As String = ""
        Dim iDesc3 As String = ""
        Dim iDesc4 As String = ""
        Dim iUM As String
        Dim iOnHand As String
        Dim iOnOrder As String
        Dim iReserved As String
        Dim iAvailable As String
        Dim iCountQty As String
        Dim iRetailPrice As String
        Dim iCustPrice As String = ""
        Dim iCustNumber As String
        Dim CustomerYN As String

        ' CustomerYN decides later whether a getprice command is sent; it stays N unless a
        ' non-empty customer number is supplied.
        CustomerYN = "N"

        aRV.Success = True

        ' Only the item number is required up front; empty credentials are not rejected here and
        ' go on to the login command, whose return code decides.
        If String.IsNullOrEmpty(aRequest.ItemNumber) = True Then
            aRV.ErrorCode = "1"
            aRV.ErrorDesc = "Item Number Not Specified"
            aRV.Success = False
        End If

        If aRV.Success = True Then

            Dim rc As Integer = DPComm.DPConnect("", "", "", "")

            If rc = 0 Then
                Dim AlnoVioCmd As String = "login~username=`" & DPLib.DPCommandText(aRequest.Username) & "`,password=`" & DPLib.DPCommandText(aRequest.Password) & "`"
                rc = DPComm.DPSendMessage(AlnoVioCmd)
                If rc <> 0 Then
                    aRV.ErrorCode = "3"
                    aRV.ErrorDesc = "Invalid Login"
                    aRV.Success = False
                Else

                    ' A non-empty customer number is passed through DPCommandText and then
                    ' stripped of parentheses, hyphens and spaces. A phone-style entry such as
                    ' (555) 123-4567 therefore becomes 5551234567 before it is used as the custno
                    ' value. An empty or missing number leaves iCustNumber empty, and no customer
                    ' price is fetched.
                    If String.IsNullOrEmpty(aRequest.CustomerNumber) = True Then
                        iCustNumber = ""
                        If aRequest.CustomerNumber Is Nothing Then
                            CustomerYN = "N"
                        End If
                    Else
                        iCustNumber = DPLib.DPCommandText(aRequest.CustomerNumber)
                        CustomerYN = "Y"
                        iCustNumber = iCustNumber.Replace("(", "")
                        iCustNumber = iCustNumber.Replace(")", "")
                        iCustNumber = iCustNumber.Replace("-", "")
                        iCustNumber = iCustNumber.Replace(" ", "")
                    End If

                    ' The fields list fixes the result positions read below: desc through desc4
                    ' are results 1 to 4, um is 5, qty 6, reserve 7, order 8, count 9 and price[1]
                    ' 10. Adding or reordering a field here means renumbering every DPGetResult
                    ' call that follows.
                    AlnoVioCmd = "getrec~filetype=im01,key=`" & DPLib.DPCommandText(aRequest.ItemNumber) & "`,fields=(desc,desc2,desc3,desc4,um,qty,reserve,order,count,price[1])"
                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                    If rc = 0 Then
                        iDesc = DPComm.DPGetResult(1)
                        iDesc2 = DPComm.DPGetResult(2)
                        iDesc3 = DPComm.DPGetResult(3)
                        iDesc4 = DPComm.DPGetResult(4)
                        iUM = DPComm.DPGetResult(5)
                        iOnHand = DPComm.DPGetResult(6)
                        iReserved = DPComm.DPGetResult(7)
                        iOnOrder = DPComm.DPGetResult(8)
                        iCountQty = DPComm.DPGetResult(9)
                        iRetailPrice = DPComm.DPGetResult(10)
                        ' Available is on hand minus reserved plus on order, so 10, 3 and 5 give
                        ' 12. The Double is stored into a String variable by implicit conversion,
                        ' so the response carries text such as 12. CDbl throws
                        ' InvalidCastException if a returned quantity is not numeric text. Nothing
                        ' here catches it, so the call ends in a fault rather than an error code.
                        iAvailable = (CDbl(iOnHand) - CDbl(iReserved) + CDbl(iOnOrder))
                        aRV.ErrorCode = "0"
                        aRV.ItemDescription = iDesc
                        ' A second, third or fourth description line that begins with an asterisk
                        ' is returned as an empty string. Any other value, including an empty one
                        ' (Mid of an empty string yields an empty string), passes through
                        ' unchanged.
                        If Mid(iDesc2, 1, 1) <> "*" Then
                            aRV.ItemDescription2 = iDesc2
                        Else
                            aRV.ItemDescription2 = ""
                        End If
                        If Mid(iDesc3, 1, 1) <> "*" Then
                            aRV.ItemDescription3 = iDesc3
                        Else
                            aRV.ItemDescription3 = ""
                        End If
                        If Mid(iDesc4, 1, 1) <> "*" Then
                            aRV.ItemDescription4 = iDesc4
                        Else
                            aRV.ItemDescription4 = ""
                        End If
                        aRV.UnitOfMeasure = iUM
                        aRV.QuantityOnHand = iOnHand
                        aRV.QuantityReserved = iReserved
                        aRV.QuantityOnOrder = iOnOrder
                        aRV.QuantityAvailable = iAvailable
                        aRV.CurrentCount = iCountQty
                        aRV.RetailPrice = iRetailPrice
                        ' CustomerPrice starts equal to the retail price, so it still holds a
                        ' value when no customer number was given or the getprice command below
                        ' fails.
                        aRV.CustomerPrice = iRetailPrice

                        ' The key text sent in the first getrec is reused as the itemno for
                        ' getprice, because on this branch the lookup key is the item number
                        ' itself.
                        Dim iItemNumber As String = DPLib.DPCommandText(aRequest.ItemNumber)
                        If CustomerYN = "Y" Then
                            'Get the customer price
                            AlnoVioCmd = "getprice~itemno=`" & iItemNumber & "`,custno=`" & iCustNumber & "`"
                            ' Only a return of 0 replaces CustomerPrice; a failed price lookup is
                            ' silent, and the response keeps the retail price with Success still
                            ' True.
                            rc = DPComm.DPSendMessage(AlnoVioCmd)
                            If rc = 0 Then
                                iCustPrice = DPComm.DPGetResult(1)
                                aRV.CustomerPrice = iCustPrice
                            End If

                        End If

                    Else
                        'If getrec by item number fails, get the item with barcode number (keyno=5)

                        AlnoVioCmd = "getrec~filetype=im01,keyno=5,key=`" & DPLib.DPCommandText(aRequest.ItemNumber) & "`,fields=(desc,desc2,desc3,desc4,um,qty,reserve,order,count,price[1],num)"
                        ' Same field list as the first read plus num as result 11, which supplies
                        ' the item's own number when the request held some other key.
                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                        If rc = 0 Then
                            iDesc = DPComm.DPGetResult(1)
                            iDesc2 = DPComm.DPGetResult(2)
                            iDesc3 = DPComm.DPGetResult(3)
                            iDesc4 = DPComm.DPGetResult(4)
                            iUM = DPComm.DPGetResult(5)
                            iOnHand = DPComm.DPGetResult(6)
                            iReserved = DPComm.DPGetResult(7)
                            iOnOrder = DPComm.DPGetResult(8)
                            iCountQty = DPComm.DPGetResult(9)
                            iRetailPrice = DPComm.DPGetResult(10)

                            ' The item number read back from the record, not the key the caller
                            ' sent, goes into the getprice command below, so pricing is requested
                            ' for the item's own number.
                            Dim iItemNumber As String = DPComm.DPGetResult(11)

                            iAvailable = (CDbl(iOnHand) - CDbl(iReserved) + CDbl(iOnOrder))
                            aRV.ErrorCode = "0"
                            aRV.ItemDescription = iDesc
                            ' The If operator form applies the same asterisk rule as the
                            ' primary-key branch above.
                            aRV.ItemDescription2 = If(Mid(iDesc2, 1, 1) <> "*", iDesc2, "")
                            aRV.ItemDescription3 = If(Mid(iDesc3, 1, 1) <> "*", iDesc3, "")
                            aRV.ItemDescription4 = If(Mid(iDesc4, 1, 1) <> "*", iDesc4, "")
                            aRV.UnitOfMeasure = iUM
                            aRV.QuantityOnHand = iOnHand
                            aRV.QuantityReserved = iReserved
                            aRV.QuantityOnOrder = iOnOrder
                            aRV.QuantityAvailable = iAvailable
                            aRV.CurrentCount = iCountQty
                            aRV.RetailPrice = iRetailPrice
                            aRV.CustomerPrice = iRetailPrice
                            If CustomerYN = "Y" Then
                                'Get the customer price

                                AlnoVioCmd = "getprice~itemno=`" & iItemNumber & "`,custno=`" & iCustNumber & "`"
                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                If rc = 0 Then
                                    iCustPrice = DPComm.DPGetResult(1)
                                    aRV.CustomerPrice = iCustPrice
                                End If
                            End If

                        Else
                            'Item Number not found and barcode number failed also
                            aRV.ErrorCode = "5"
                            ' Code 5 is only reached after both the primary-key read and the
                            ' alternate-key read returned nonzero.
                            aRV.ErrorDesc = "Item Number Not Found"
                            aRV.Success = False

                        End If

                    End If

                End If
                ' Closes the connection after a login failure, a successful read or the not-found
                ' case alike.
                DPComm.DPDisconnect()
            Else
                aRV.ErrorCode = "2"
                aRV.ErrorDesc = "Cannot Connect"
                aRV.Success = False
            End If

        End If

        Return aRV

    End Function

    ''' <summary>
    ''' Writes a new physical count to one inventory record. It requires only the item number up
    ''' front, logs in, checks rights, then sends an updrec that is committed in the same command.
    ''' If the update keyed on the item number fails, the same update is retried through keyno=5,
    ''' and code 5 is returned only when both fail.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateCount(aRequest As UpdateCountRequest) As UpdateCountResponse

        Dim aRV As New UpdateCountResponse
        Dim DPComm As New DPComm

        aRV.Success = True

        ' Only the item number is checked before connecting; empty credentials are left for the
        ' login command to refuse.
        If String.IsNullOrEmpty(aRequest.ItemNumber) = True Then
            aRV.ErrorCode = "1"
            aRV.ErrorDesc = "Item Number Not Specified"
            aRV.Success = False
        End If

        If aRV.Success = True Then

            Dim rc As Integer = DPComm.DPConnect("", "", "", "")

            If rc = 0 Then
                Dim AlnoVioCmd As String = "login~username=`" & DPLib.DPCommandText(aRequest.Username) & "`,password=`" & DPLib.DPCommandText(aRequest.Password) & "`"
                rc = DPComm.DPSendMessage(AlnoVioCmd)
                If rc <> 0 Then
                    aRV.ErrorCode = "3"
                    aRV.ErrorDesc = "Invalid Login"
                    aRV.Success = False
                Else
                    ' The system and option values match those CountAccess sends, apart from the
                    ' capital O in Option.
                    AlnoVioCmd = "checkrights~system=im,Option=im0406"
                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                    If rc <> 0 Then
                        aRV.ErrorCode = "4"
                        aRV.ErrorDesc = "Permission Denied"
                        aRV.Success = False
                    Else
                        ' The fields and data lists pair up by position, so updphyscnt receives
                        ' the literal Y and count receives NewCount. For item ABC and NewCount 12
                        ' the full text is
                        ' updrec~filetype=im01,key=`ABC`,fields=(updphyscnt,count),data=(Y,12),op=commit.
                        ' NewCount is converted with Convert.ToString and is not wrapped in
                        ' backticks.
                        AlnoVioCmd = "updrec~filetype=im01,key=`" & DPLib.DPCommandText(aRequest.ItemNumber) & "`,fields=(updphyscnt,count),"
                        AlnoVioCmd = AlnoVioCmd & "data=(Y," & Convert.ToString(aRequest.NewCount) & "),op=commit"
                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                        If rc <> 0 Then
                            ' Any nonzero return from the first update, not only a missing record,
                            ' triggers this retry with the same data through the alternate key.
                            AlnoVioCmd = "updrec~filetype=im01,keyno=5,key=`" & DPLib.DPCommandText(aRequest.ItemNumber) & "`,fields=(updphyscnt,count),"
                            AlnoVioCmd = AlnoVioCmd & "data=(Y," & Convert.ToString(aRequest.NewCount) & "),op=commit"
                            rc = DPComm.DPSendMessage(AlnoVioCmd)
                            If rc <> 0 Then
                                ' The first update's failure code is discarded; only the retry's
                                ' result decides whether code 5 is reported.
                                aRV.ErrorCode = "5"
                                aRV.ErrorDesc = "Count Update Failed"
                                aRV.Success = False
                            End If
                        End If
                    End If
                End If
                DPComm.DPDisconnect()
            Else
                aRV.ErrorCode = "2"
                aRV.ErrorDesc = "Cannot Connect"
                aRV.Success = False
            End If

        End If

        Return aRV

    End Function

    ''' <summary>
    ''' Creates or updates a vendor record. After the credential and vendor-number checks, login and
    ''' rights, it reads the vendor's name field only to learn whether the record exists. A failed
    ''' read leads to addrec with just the non-empty fields; a successful one leads to updrec, which
    ''' always writes the name and all five address fields. Codes 5 and 6 separate a failed add from
    ''' a failed update, and a successful write sets ErrorCode 0 with a success text.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateVendor(aRequest As VendorRequest) As VendorResponse

        Dim aRV As New VendorResponse
        Dim DPComm As New DPComm

        aRV.Success = True

        'Check Login
        If String.IsNullOrEmpty(aRequest.Username) = True Or String.IsNullOrEmpty(aRequest.Password) = True Then
            aRV.ErrorCode = "1"
            aRV.ErrorDesc = "Login Not Specified"
            aRV.Success = False
        End If

        ' The vendor number is checked only after the credentials pass, so a request missing both
        ' reports code 1, not 2.
        If aRV.Success = True Then

            'Check Vendor Number
            If String.IsNullOrEmpty(aRequest.VendorNumber) = True Then
                aRV.ErrorCode = "2"
                aRV.ErrorDesc = "Vendor Number Not Specified"
                aRV.Success = False
            End If
            If aRV.Success = True Then

                Dim rc As Integer = DPComm.DPConnect("", "", "", "")

                If rc = 0 Then
                    Dim AlnoVioCmd As String = "login~username=`" & DPLib.DPCommandText(aRequest.Username) & "`,password=`" & DPLib.DPCommandText(aRequest.Password) & "`"
                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                    If rc <> 0 Then
                        aRV.ErrorCode = "3"
                        aRV.ErrorDesc = "Invalid Login"
                        aRV.Success = False
                    Else
                        ' Uses a rights option of its own, distinct from the inventory and
                        ' receivables options sent by the other methods.
                        AlnoVioCmd = "checkrights~system=ap,Option=ap0401"
                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                        If rc <> 0 Then
                            aRV.ErrorCode = "4"
                            aRV.ErrorDesc = "Permission Denied"
                            aRV.Success = False
                        Else

                            'Process update vendor.  First, validate the name, addresses, etc.

                            Dim VendorAddress1 As String
                            ' Each optional address value becomes an empty string when missing or
                            ' empty, otherwise its DPCommandText form. That empty string is what
                            ' the add branch tests and the update branch sends below.
                            If String.IsNullOrEmpty(aRequest.VendorAddress1) = True Then
                                VendorAddress1 = ""
                            Else
                                VendorAddress1 = DPLib.DPCommandText(aRequest.VendorAddress1)
                            End If
                            Dim VendorAddress2 As String
                            If String.IsNullOrEmpty(aRequest.VendorAddress2) = True Then
                                VendorAddress2 = ""
                            Else
                                VendorAddress2 = DPLib.DPCommandText(aRequest.VendorAddress2)
                            End If
                            Dim VendorCity As String
                            If String.IsNullOrEmpty(aRequest.VendorCity) = True Then
                                VendorCity = ""
                            Else
                                VendorCity = DPLib.DPCommandText(aRequest.VendorCity)
                            End If
                            Dim VendorState As String
                            If String.IsNullOrEmpty(aRequest.VendorState) = True Then
                                VendorState = ""
                            Else
                                VendorState = DPLib.DPCommandText(aRequest.VendorState)
                            End If
                            Dim VendorZip As String
                            If String.IsNullOrEmpty(aRequest.VendorZip) = True Then
                                VendorZip = ""
                            Else
                                VendorZip = DPLib.DPCommandText(aRequest.VendorZip)
                            End If

                            ' Any nonzero return here is taken to mean the vendor does not exist,
                            ' so a read that fails for another reason also leads to an add
                            ' attempt.
                            AlnoVioCmd = "getrec~filetype=ap01,key=`" & DPLib.DPCommandText(aRequest.VendorNumber) & "`,fields=(name)"
                            rc = DPComm.DPSendMessage(AlnoVioCmd)

                            If rc <> 0 Then

                                'Vendor Doesn't Exist.  Create It.

                                AlnoVioCmd = "addrec~filetype=ap01,fields=(num,name"
                                ' Field names and data values are appended under identical Len
                                ' tests in the same order, which keeps each value aligned with its
                                ' field. With only city and zip supplied, the text is
                                ' fields=(num,name,vcity[1],vzip[1]),data=(`V100`,`Name`,`City`,`Zip`).
                                ' Changing one list without the other shifts every later value
                                ' into the wrong field.
                                If Len(VendorAddress1) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",vaddr1[1]"
                                End If
                                If Len(VendorAddress2) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",vaddr2[1]"
                                End If
                                If Len(VendorCity) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",vcity[1]"
                                End If
                                If Len(VendorState) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",vstate[1]"
                                End If
                                If Len(VendorZip) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",vzip[1]"
                                End If
                                ' Vendor number and name are always the first two data values,
                                ' matching num and name at the head of the fields list.
                                AlnoVioCmd = AlnoVioCmd & "),data=(`" & DPLib.DPCommandText(aRequest.VendorNumber) & "`,`" & DPLib.DPCommandText(aRequest.VendorName) & "`"
                                If Len(VendorAddress1) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & VendorAddress1 & "`"
                                End If
                                If Len(VendorAddress2) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & VendorAddress2 & "`"
                                End If
                                If Len(VendorCity) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & VendorCity & "`"
                                End If
                                If Len(VendorState) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & VendorState & "`"
                                End If
                                If Len(VendorZip) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & VendorZip & "`"
                                End If
                                AlnoVioCmd = AlnoVioCmd & "),op=commit"
                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                If rc <> 0 Then
                                    aRV.ErrorCode = "5"
                                    aRV.ErrorDesc = "Add Vendor Failed"
                                    aRV.Success = False
                                Else
                                    aRV.ErrorCode = "0"
                                    aRV.ErrorDesc = "Add Vendor Success"
                                End If

                            Else

                                'Vendor Exists.  Change It
                                AlnoVioCmd = "updrec~filetype=ap01,key=`" & DPLib.DPCommandText(aRequest.VendorNumber) & "`,fields=(name"
                                ' The update branch does not test for empty values. All five
                                ' address fields are always written, so an address the request
                                ' leaves out is sent as an empty string and replaces what the
                                ' record held. Only the add branch skips empty values.
                                AlnoVioCmd = AlnoVioCmd & ",vaddr1[1],vaddr2[1],vcity[1],vstate[1],vzip[1]),data=(`"
                                AlnoVioCmd = AlnoVioCmd & DPLib.DPCommandText(aRequest.VendorName) & "`,`" & VendorAddress1
                                AlnoVioCmd = AlnoVioCmd & "`,`" & VendorAddress2 & "`,`" & VendorCity & "`,`" & VendorState
                                AlnoVioCmd = AlnoVioCmd & "`,`" & VendorZip & "`),op=commit"
                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                If rc <> 0 Then
                                    aRV.ErrorCode = "6"
                                    aRV.ErrorDesc = "Update Vendor Failed"
                                    aRV.Success = False
                                Else
                                    ' Both success outcomes set ErrorCode 0, and ErrorDesc tells
                                    ' whether the record was added or changed.
                                    aRV.ErrorCode = "0"
                                    aRV.ErrorDesc = "Update Vendor Success"
                                End If

                            End If

                        End If

                    End If
                    DPComm.DPDisconnect()
                Else
                    ' In this method a failed DPConnect reports code 3 with the text Cannot
                    ' Connect, the same code as Invalid Login, so ErrorDesc is what separates the
                    ' two.
                    aRV.ErrorCode = "3"
                    aRV.ErrorDesc = "Cannot Connect"
                    aRV.Success = False
                End If

            End If

        End If

        Return aRV

    End Function

    ''' <summary>
    ''' Creates or updates a customer record keyed by a cleaned customer number. The record is read
    ''' first to test whether it exists: a failed read leads to addrec, a successful one to updrec.
    ''' The two branches treat optional fields differently. The add includes a field only when its
    ''' value is non-empty, while the update includes it whenever the request property was present
    ''' at all, even as an empty string.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateCustomer(aRequest As CustomerRequest) As CustomerResponse

        Dim aRV As New CustomerResponse
        Dim DPComm As New DPComm

        aRV.Success = True

        'Check Login
        If String.IsNullOrEmpty(aRequest.Username) = True Or String.IsNullOrEmpty(aRequest.Password) = True Then
            aRV.ErrorCode = "1"
            aRV.ErrorDesc = "Login Not Specified"
            aRV.Success = False
        End If

        If aRV.Success = True Then

            'Check Customer Number
            If String.IsNullOrEmpty(aRequest.CustomerNumber) = True Then
                aRV.ErrorCode = "2"
                aRV.ErrorDesc = "Customer Number Not Specified"
                aRV.Success = False
            End If
            If aRV.Success = True Then

                Dim rc As Integer = DPComm.DPConnect("", "", "", "")

                If rc = 0 Then
                    Dim AlnoVioCmd As String = "login~username=`" & DPLib.DPCommandText(aRequest.Username) & "`,password=`" & DPLib.DPCommandText(aRequest.Password) & "`"
                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                    If rc <> 0 Then
                        aRV.ErrorCode = "3"
                        aRV.ErrorDesc = "Invalid Login"
                        aRV.Success = False
                    Else
                        AlnoVioCmd = "checkrights~system=ar,Option=ar0401"
                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                        If rc <> 0 Then
                            aRV.ErrorCode = "4"
                            aRV.ErrorDesc = "Permission Denied"
                            aRV.Success = False
                        Else

                            'Process update customer

                            Dim AddrFld1 As String = "Y"
                            Dim AddrFld2 As String = "Y"
                            Dim CityFld As String = "Y"
                            Dim StateFld As String = "Y"
                            Dim ZipFld As String = "Y"
                            Dim CountryFld As String = "Y"
                            Dim ContactFld As String = "Y"
                            Dim PhoneFld As String = "Y"
                            Dim EmailFld As String = "Y"

                            Dim iCustAddr1 As String
                            Dim iCustAddr2 As String
                            Dim iCustCity As String
                            Dim iCustState As String
                            Dim iCustZip As String
                            Dim iCustCountry As String
                            Dim iCustContact As String
                            Dim iCustPhone As String
                            Dim iCustEmail As String
                            Dim iCustNumber As String
                            Dim iCustName As String

                            If String.IsNullOrEmpty(aRequest.CustomerNumber) = True Then
                                iCustNumber = ""
                            Else
                                iCustNumber = DPLib.DPCommandText(aRequest.CustomerNumber)
                            End If
                            If String.IsNullOrEmpty(aRequest.CustomerName) = True Then
                                iCustName = ""
                            Else
                                iCustName = DPLib.DPCommandText(aRequest.CustomerName)
                            End If
                            ' The two empty cases differ here. An empty string keeps the flag Y,
                            ' so an update writes an empty value and clears the field; Nothing
                            ' sets the flag N, and the field is left out of the update. For
                            ' example, CustomerCity = "" clears city[1], whereas an omitted
                            ' CustomerCity leaves it unchanged. Both cases leave the value empty
                            ' for the add branch, which then skips it.
                            If String.IsNullOrEmpty(aRequest.CustomerAddress1) = True Then
                                iCustAddr1 = ""
                                If aRequest.CustomerAddress1 Is Nothing Then
                                    AddrFld1 = "N"
                                End If
                            Else
                                iCustAddr1 = DPLib.DPCommandText(aRequest.CustomerAddress1)
                            End If
                            If String.IsNullOrEmpty(aRequest.CustomerAddress2) = True Then
                                iCustAddr2 = ""
                                If aRequest.CustomerAddress2 Is Nothing Then
                                    AddrFld2 = "N"
                                End If
                            Else
                                iCustAddr2 = DPLib.DPCommandText(aRequest.CustomerAddress2)
                            End If
                            If String.IsNullOrEmpty(aRequest.CustomerCity) = True Then
                                iCustCity = ""
                                If aRequest.CustomerCity Is Nothing Then
                                    CityFld = "N"
                                End If
                            Else
                                iCustCity = DPLib.DPCommandText(aRequest.CustomerCity)
                            End If
                            If String.IsNullOrEmpty(aRequest.CustomerState) = True Then
                                iCustState = ""
                                If aRequest.CustomerState Is Nothing Then
                                    StateFld = "N"
                                End If
                            Else
                                iCustState = DPLib.DPCommandText(aRequest.CustomerState)
                            End If
                            If String.IsNullOrEmpty(aRequest.CustomerZip) = True Then
                                iCustZip = ""
                                If aRequest.CustomerZip Is Nothing Then
                                    ZipFld = "N"
                                End If
                            Else
                                iCustZip = DPLib.DPCommandText(aRequest.CustomerZip)
                            End If
                            If String.IsNullOrEmpty(aRequest.CustomerCountry) = True Then
                                iCustCountry = ""
                                If aRequest.CustomerCountry Is Nothing Then
                                    CountryFld = "N"
                                End If
                            Else
                                iCustCountry = DPLib.DPCommandText(aRequest.CustomerCountry)
                            End If
                            If String.IsNullOrEmpty(aRequest.Contact) = True Then
                                iCustContact = ""
                                If aRequest.Contact Is Nothing Then
                                    ContactFld = "N"
                                End If
                            Else
                                iCustContact = DPLib.DPCommandText(aRequest.Contact)
                            End If
                            If String.IsNullOrEmpty(aRequest.PhoneNumber) = True Then
                                iCustPhone = ""
                                If aRequest.PhoneNumber Is Nothing Then
                                    PhoneFld = "N"
                                End If
                            Else
                                iCustPhone = DPLib.DPCommandText(aRequest.PhoneNumber)
                            End If
                            If String.IsNullOrEmpty(aRequest.EmailAddress) = True Then
                                iCustEmail = ""
                                If aRequest.EmailAddress Is Nothing Then
                                    EmailFld = "N"
                                End If
                            Else
                                iCustEmail = DPLib.DPCommandText(aRequest.EmailAddress)
                            End If

                            ' The cleaned number is used both to test for the record and as the
                            ' num of a new record, so (555) 123-4567 is stored and searched as
                            ' 5551234567.
                            iCustNumber = iCustNumber.Replace("(", "")
                            iCustNumber = iCustNumber.Replace(")", "")
                            iCustNumber = iCustNumber.Replace("-", "")
                            iCustNumber = iCustNumber.Replace(" ", "")

                            ' A nonzero return is read as the customer not existing, which sends
                            ' the request down the add branch.
                            AlnoVioCmd = "getrec~filetype=ar01,key=`" & iCustNumber & "`,fields=(name)"
                            rc = DPComm.DPSendMessage(AlnoVioCmd)

                            If rc <> 0 Then

                                'Customer Doesn't Exist.  Create It.

                                AlnoVioCmd = "addrec~filetype=ar01,fields=(num,name,slm,tax,price"
                                If Len(iCustAddr1) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",addr1[1]"
                                End If
                                If Len(iCustAddr2) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",addr2[1]"
                                End If
                                If Len(iCustCity) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",city[1]"
                                End If
                                If Len(iCustState) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",state[1]"
                                End If
                                If Len(iCustZip) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",zip[1]"
                                End If
                                If Len(iCustCountry) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",cntry[1]"
                                End If
                                If Len(iCustContact) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",contact"
                                End If
                                If Len(iCustPhone) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",phone"
                                End If
                                If Len(iCustEmail) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",email"
                                End If
                                ' These five leading values line up with num, name, slm, tax and
                                ' price in the fields list. The optional values appended next must
                                ' follow the same order as their field names above.
                                AlnoVioCmd = AlnoVioCmd & "),data=(`" & iCustNumber & "`,`" & iCustName & "`,`HOUSE`,`99`,`1`"
                                If Len(iCustAddr1) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustAddr1 & "`"
                                End If
                                If Len(iCustAddr2) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustAddr2 & "`"
                                End If
                                If Len(iCustCity) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustCity & "`"
                                End If
                                If Len(iCustState) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustState & "`"
                                End If
                                If Len(iCustZip) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustZip & "`"
                                End If
                                If Len(iCustCountry) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustCountry & "`"
                                End If
                                If Len(iCustContact) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustContact & "`"
                                End If
                                If Len(iCustPhone) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustPhone & "`"
                                End If
                                If Len(iCustEmail) > 0 Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustEmail & "`"
                                End If
                                AlnoVioCmd = AlnoVioCmd & "),op=commit"
                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                If rc <> 0 Then
                                    aRV.ErrorCode = "5"
                                    aRV.ErrorDesc = "Add Customer Failed"
                                    aRV.Success = False
                                Else
                                    aRV.ErrorCode = "0"
                                    aRV.ErrorDesc = "Add Customer Success"
                                End If

                            Else

                                'Customer Exists.  Change It
                                AlnoVioCmd = "updrec~filetype=ar01,key=`" & iCustNumber & "`,fields=(name"

                                ' Unlike the add branch, these tests use the presence flags rather
                                ' than the length, so a field sent as an empty string is still
                                ' written. The name is always written first, whether or not
                                ' CustomerName was supplied.
                                If AddrFld1 = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",addr1[1]"
                                End If
                                If AddrFld2 = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",addr2[1]"
                                End If
                                If CityFld = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",city[1]"
                                End If
                                If StateFld = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",state[1]"
                                End If
                                If ZipFld = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",zip[1]"
                                End If
                                If CountryFld = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",cntry[1]"
                                End If
                                If ContactFld = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",contact"
                                End If
                                If PhoneFld = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",phone"
                                End If
                                If EmailFld = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",email"
                                End If

                                ' The data list opens with the name value to match the leading
                                ' name field, then appends values under the same flag tests in the
                                ' same order as the field names.
                                AlnoVioCmd = AlnoVioCmd & "),data=(`" & iCustName & "`"

                                If AddrFld1 = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustAddr1 & "`"
                                End If
                                If AddrFld2 = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustAddr2 & "`"
                                End If
                                If CityFld = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustCity & "`"
                                End If
                                If StateFld = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustState & "`"
                                End If
                                If ZipFld = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustZip & "`"
                                End If
                                If CountryFld = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustCountry & "`"
                                End If
                                If ContactFld = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustContact & "`"
                                End If
                                If PhoneFld = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustPhone & "`"
                                End If
                                If EmailFld = "Y" Then
                                    AlnoVioCmd = AlnoVioCmd & ",`" & iCustEmail & "`"
                                End If

                                AlnoVioCmd = AlnoVioCmd & "),op=commit"
                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                If rc <> 0 Then
                                    aRV.ErrorCode = "6"
                                    aRV.ErrorDesc = "Update Customer Failed"
                                    aRV.Success = False
                                Else
                                    aRV.ErrorCode = "0"
                                    aRV.ErrorDesc = "Update Customer Success"
                                End If

                            End If

                        End If

                    End If
                    DPComm.DPDisconnect()
                Else
                    ' As in UpdateVendor, a connect failure here reports code 3 with the text
                    ' Cannot Connect.
                    aRV.ErrorCode = "3"
                    aRV.ErrorDesc = "Cannot Connect"
                    aRV.Success = False
                End If

            End If

        End If

        Return aRV

    End Function

    ''' <summary>
    ''' Posts a receivables invoice as a header command, then one detail command per JSON line item,
    ''' then a commit whose reply gives the invoice number. The customer is resolved by number, then
    ''' by email in the customer file, then by email in the user file. If TaxAmount is non-zero, a
    ''' tax code is looked up by ship zip and every line is flagged taxable. Nothing is committed
    ''' when a detail line fails.
    ''' </summary>
    <WebMethod()>
    Public Function PostARInvoice(aRequest As ARInvoiceRequest) As ARInvoiceResponse

        Dim aRV As New ARInvoiceResponse
        Dim DPComm As New DPComm

        ' Defaults used when the request leaves a field out. Many of these locals are never
        ' assigned from the request and are sent with their initial values in the positional
        ' header.
        Dim iARType As String = "1"
        Dim iCustNumber As String = ""
        Dim iInvDate As String = ""
        Dim iInvNo As String = ""
        Dim iCustPO As String = ""
        Dim iDesc As String = ""
        Dim iSONumber As String = ""

        Dim iShipName As String = ""
        Dim iShipAddr1 As String = ""
        Dim iShipAddr2 As String = ""
        Dim iShipAddr3 As String = ""
        Dim iShipAddr4 As String = ""
        Dim iShipCity As String = ""
        Dim iShipState As String = ""
        Dim iShipZip As String = ""
        Dim iShipCountry As String = ""
        Dim iTaxCode As String = ""

        Dim iSalesman As String = ""

        Dim iShipVia As String = ""
        Dim iTerms As String = ""
        Dim iFreight As String = ""
        Dim iNotes As String = ""
        Dim iPOPrinted As String = "N"
        Dim iBillingType As String = ""
        Dim iRefNumber As String = ""
        Dim iCustEmail As String = ""

        Dim iDisc As String = ""
        Dim xTaxAmt As String = "0.00"
        Dim xTaxCode As String = ""
        Dim MiscTax As String = ""
        Dim xItemBuf As String

        Dim MiscCode, MiscDesc, MiscQty, MiscUnitPrice, MiscAmt, MiscBreak As String
        Dim MiscItemNumber, MiscUM, MiscCatchall As String
        MiscCode = ""
        MiscItemNumber = ""
        MiscDesc = ""
        MiscUM = ""
        MiscQty = ""
        MiscUnitPrice = ""
        MiscAmt = ""
        MiscCatchall = ""
        MiscBreak = ""

        aRV.Success = True

        If String.IsNullOrEmpty(aRequest.Username) = True Or String.IsNullOrEmpty(aRequest.Password) = True Then
            aRV.ErrorCode = "1"
            aRV.ErrorDesc = "Login Not Specified"
            aRV.Success = False
        End If

        ' Either a customer number or an email address is enough, and code 2 is returned only when
        ' both are missing. Email alone works because the lookup chain below can resolve it to a
        ' customer number.
        If aRV.Success = True Then

            'Check CustomerNumber
            If String.IsNullOrEmpty(aRequest.CustomerNumber) = True AndAlso String.IsNullOrEmpty(aRequest.EmailAddress) Then
                aRV.ErrorCode = "2"
                aRV.ErrorDesc = "Customer Number Or Email Not Specified"
                aRV.Success = False
            End If
            If aRV.Success = True Then

                Dim rc As Integer = DPComm.DPConnect("", "", "", "")

                If rc = 0 Then

                    Dim AlnoVioCmd As String = "login~username=`" & DPLib.DPCommandText(aRequest.Username) & "`,password=`" & DPLib.DPCommandText(aRequest.Password) & "`"
                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                    If rc <> 0 Then
                        aRV.ErrorCode = "3"
                        aRV.ErrorDesc = "Invalid Login"
                        aRV.Success = False
                    Else

                        AlnoVioCmd = "checkrights~system=ar,Option=ar0401"
                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                        If rc <> 0 Then
                            aRV.ErrorCode = "4"
                            aRV.ErrorDesc = "Permission Denied"
                            aRV.Success = False
                        Else

                            If String.IsNullOrEmpty(aRequest.CustomerNumber) = True Then
                                iCustNumber = ""
                            Else
                                iCustNumber = DPLib.DPCommandText(aRequest.CustomerNumber)
                            End If
                            ' A missing invoice type defaults to 1, the same value the local
                            ' starts with.
                            If String.IsNullOrEmpty(aRequest.InvoiceType) = True Then
                                iARType = "1"
                            Else
                                iARType = DPLib.DPCommandText(aRequest.InvoiceType)
                            End If
                            If String.IsNullOrEmpty(aRequest.InvoiceDate) = True Then
                                iInvDate = ""
                            Else
                                iInvDate = DPLib.DPCommandText(aRequest.InvoiceDate)
                            End If
                            If String.IsNullOrEmpty(aRequest.Description) = True Then
                                iDesc = ""
                            Else
                                iDesc = DPLib.DPCommandText(aRequest.Description)
                            End If
                            If String.IsNullOrEmpty(aRequest.SONumber) = True Then
                                iSONumber = ""
                            Else
                                iSONumber = DPLib.DPCommandText(aRequest.SONumber)
                            End If
                            If String.IsNullOrEmpty(aRequest.CustomerPO) = True Then
                                iCustPO = ""
                            Else
                                iCustPO = DPLib.DPCommandText(aRequest.CustomerPO)
                            End If
                            If String.IsNullOrEmpty(aRequest.ShipName) = True Then
                                iShipName = ""
                            Else
                                iShipName = DPLib.DPCommandText(aRequest.ShipName)
                            End If
                            If String.IsNullOrEmpty(aRequest.ShipAddr1) = True Then
                                iShipAddr1 = ""
                            Else
                                iShipAddr1 = DPLib.DPCommandText(aRequest.ShipAddr1)
                            End If
                            If String.IsNullOrEmpty(aRequest.ShipAddr2) = True Then
                                iShipAddr2 = ""
                            Else
                                iShipAddr2 = DPLib.DPCommandText(aRequest.ShipAddr2)
                            End If
                            If String.IsNullOrEmpty(aRequest.ShipCity) = True Then
                                iShipCity = ""
                            Else
                                iShipCity = DPLib.DPCommandText(aRequest.ShipCity)
                            End If
                            If String.IsNullOrEmpty(aRequest.ShipState) = True Then
                                iShipState = ""
                            Else
                                iShipState = DPLib.DPCommandText(aRequest.ShipState)
                            End If
                            If String.IsNullOrEmpty(aRequest.ShipZip) = True Then
                                iShipZip = ""
                            Else
                                iShipZip = DPLib.DPCommandText(aRequest.ShipZip)
                            End If
                            If String.IsNullOrEmpty(aRequest.ShipCountry) = True Then
                                iShipCountry = ""
                            Else
                                iShipCountry = DPLib.DPCommandText(aRequest.ShipCountry)
                            End If
                            If String.IsNullOrEmpty(aRequest.DiscountPercent) = True Then
                                iDisc = ""
                            Else
                                iDisc = DPLib.DPCommandText(aRequest.DiscountPercent)
                            End If
                            If String.IsNullOrEmpty(aRequest.Salesman) = True Then
                                iSalesman = ""
                            Else
                                iSalesman = DPLib.DPCommandText(aRequest.Salesman)
                            End If
                            If String.IsNullOrEmpty(aRequest.FreightAmount) = True Then
                                iFreight = ""
                            Else
                                iFreight = DPLib.DPCommandText(aRequest.FreightAmount)
                            End If
                            If String.IsNullOrEmpty(aRequest.EmailAddress) = True Then
                                iCustEmail = ""
                            Else
                                iCustEmail = DPLib.DPCommandText(aRequest.EmailAddress)
                            End If
                            ' TaxAmount is kept as sent, without DPCommandText, because it is only
                            ' converted with CDbl below and never placed in a command. A missing
                            ' value becomes 0.00, which counts as no tax. A non-numeric value
                            ' makes CDbl throw.
                            If String.IsNullOrEmpty(aRequest.TaxAmount) = True Then
                                xTaxAmt = "0.00"
                            Else
                                xTaxAmt = aRequest.TaxAmount
                            End If
                            ' The detail text is kept raw because it is JSON to be parsed below;
                            ' each field taken from it passes through DPCommandText inside
                            ' GetJSONResult.
                            If String.IsNullOrEmpty(aRequest.InvoiceDetail) = True Then
                                xItemBuf = ""
                            Else
                                xItemBuf = aRequest.InvoiceDetail
                            End If

                            'Must change phone number to customer number.  Customers call in 
                            'with phone numbers, not customer numbers.

                            iCustNumber = iCustNumber.Replace("(", "")
                            iCustNumber = iCustNumber.Replace(")", "")
                            iCustNumber = iCustNumber.Replace("-", "")
                            iCustNumber = iCustNumber.Replace(" ", "")

                            ' CustomerYN stays Y while any of the three lookups succeeds. A match
                            ' on the customer number keeps the cleaned number; a match by email
                            ' replaces it with the num or cnum field returned. With an empty
                            ' number and a known email, the first read fails and the second
                            ' supplies the number.
                            Dim CustomerYN As String
                            CustomerYN = "Y"

                            AlnoVioCmd = "getrec~filetype=ar01,keyno=1,key=`" & iCustNumber & "`,fields=(num)"
                            rc = DPComm.DPSendMessage(AlnoVioCmd)
                            If rc <> 0 Then
                                AlnoVioCmd = "getrec~filetype=ar01,keyno=4,key=`" & iCustEmail & "`,fields=(num)"
                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                If rc = 0 Then
                                    iCustNumber = DPComm.DPGetResult(1)
                                Else
                                    'Check the user file
                                    AlnoVioCmd = "getrec~filetype=ar08,keyno=2,key=`" & iCustEmail & "`,fields=(cnum)"
                                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                                    If rc = 0 Then
                                        iCustNumber = DPComm.DPGetResult(1)
                                    Else
                                        CustomerYN = "N"
                                    End If
                                End If
                            End If

                            ' Code 2 is reused for a customer that cannot be resolved, so callers
                            ' see the same code for a missing identifier and an unknown one and
                            ' must read ErrorDesc to tell them apart.
                            If CustomerYN = "N" Then
                                'Customer Not Found
                                aRV.ErrorCode = "2"
                                aRV.ErrorDesc = "Customer Not Found"
                                aRV.Success = False
                            Else

                                'Look up the tax code by ship zip

                                If CDbl(xTaxAmt) <> 0 Then
                                    ' The tax code comes from the first ar06 record whose key
                                    ' falls between the ship zip and the zip followed by ZZZZZ;
                                    ' for zip 12345 the range is 12345 to 12345ZZZZZ. With an
                                    ' empty zip, the range runs from the lowest key up to ZZZZZ. A
                                    ' failed read leaves xTaxCode empty, and the header is still
                                    ' posted.
                                    AlnoVioCmd = "getrec~filetype=ar06,begkey=`" & iShipZip & "`,endkey=`" & iShipZip & "ZZZZZ`,fields=(num,prate)"
                                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                                    If rc = 0 Then
                                        xTaxCode = DPComm.DPGetResult(1)
                                        ' The stop command is sent only after a successful ranged
                                        ' read, and before any other command goes out on this
                                        ' connection.
                                        AlnoVioCmd = "getrec~Stop"
                                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                                    End If
                                End If

                                ' The invoice date is sent as a session setting just before the
                                ' header. Its return code is ignored, so a refused date does not
                                ' stop the posting.
                                DPComm.DPSendMessage("Set~Date=`" & iInvDate & "`")

                                'Customer Found
                                AlnoVioCmd = "postar~op=add,rectype=header,data=(`" & iARType & "`,`" & iCustNumber & "`,`" & iInvDate & "`,`" & iInvNo & "`,`"
                                ' The header data list is purely positional: each backtick value
                                ' fills a slot by order, so adding, removing or reordering a value
                                ' shifts every later slot. Values the request cannot supply are
                                ' sent as the empty or default locals declared at the top, and the
                                ' list ends with one extra empty slot.
                                AlnoVioCmd = AlnoVioCmd & iCustPO & "`,`" & iDesc & "`,`" & iShipName & "`,`" & iShipAddr1 & "`,`" & iShipAddr2 & "`,`"
                                AlnoVioCmd = AlnoVioCmd & iShipAddr3 & "`,`" & iShipAddr4 & "`,`" & iShipCity & "`,`" & iShipState & "`,`" & iShipZip & "`,`"
                                AlnoVioCmd = AlnoVioCmd & iShipCountry & "`,`" & xTaxCode & "`,`" & iDisc & "`,`" & iSalesman & "`,`" & iTaxCode & "`,`"
                                AlnoVioCmd = AlnoVioCmd & iShipVia & "`,`" & iTerms & "`,`" & iFreight & "`,`" & iNotes & "`,`" & iPOPrinted & "`,`"
                                AlnoVioCmd = AlnoVioCmd & iSONumber & "`,`" & iBillingType & "`,`" & iRefNumber & "`,``)"
                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                If rc = 0 Then

                                    'Header Added
                                    Dim oArray As ArrayList = If(JsonConvert.DeserializeObject(Of ArrayList)(xItemBuf), New ArrayList)
                                    ' When the detail text is empty, DeserializeObject yields
                                    ' Nothing and the If operator substitutes an empty list, so a
                                    ' header with no lines goes straight to the commit. Each
                                    ' element parsed from an array of JSON objects is a JSON
                                    ' object whose ToString gives JSON text again, which
                                    ' GetJSONResult parses per field. Malformed JSON throws here
                                    ' and is not caught.
                                    For Each xItemData As Object In oArray

                                        ' Missing JSON properties come back from GetJSONResult as
                                        ' empty strings, so every value below is a string and may
                                        ' be empty.
                                        MiscCode = GetJSONResult(xItemData.ToString, "SalesCode")
                                        MiscItemNumber = GetJSONResult(xItemData.ToString, "ItemNumber")
                                        MiscDesc = GetJSONResult(xItemData.ToString, "LineDescription")
                                        MiscQty = GetJSONResult(xItemData.ToString, "Quantity")
                                        MiscUM = GetJSONResult(xItemData.ToString, "UnitOfMeasure")
                                        MiscUnitPrice = GetJSONResult(xItemData.ToString, "UnitPrice")
                                        MiscAmt = GetJSONResult(xItemData.ToString, "SalesAmount")

                                        ' Parentheses delimit the fields and data lists in these
                                        ' commands, and each one in the description becomes a
                                        ' square bracket. Encoded ampersands are removed, and both
                                        ' &quot; and a bare quot; become an apostrophe. &quot;
                                        ' must be replaced first, or its quot; part would turn it
                                        ' into &'. Example: Bolt (3/8) &quot;zinc&quot; becomes
                                        ' Bolt [3/8] 'zinc'.
                                        MiscDesc = MiscDesc.Replace("(", "[")
                                        MiscDesc = MiscDesc.Replace(")", "]")
                                        MiscDesc = MiscDesc.Replace("&amp;", "")
                                        MiscDesc = MiscDesc.Replace("&quot;", "'")
                                        MiscDesc = MiscDesc.Replace("quot;", "'")
                                        ' Mid keeps at most the first 30 characters; shorter
                                        ' descriptions pass unchanged.
                                        MiscDesc = Mid(MiscDesc, 1, 30)

                                        ' When the item is found by its number, its own arcode
                                        ' (result 2) replaces the SalesCode sent in the JSON. The
                                        ' desc field is read but not used.
                                        AlnoVioCmd = "getrec~filetype=im01,keyno=1,key=`" & MiscItemNumber & "`,fields=(desc,arcode)"
                                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                                        If rc = 0 Then
                                            MiscCode = DPComm.DPGetResult(2)
                                        Else
                                            ' The alternate-key read also returns num as result 3,
                                            ' which replaces the number sent, so the detail line
                                            ' carries the item's own number. If both reads fail,
                                            ' the SalesCode and ItemNumber from the JSON are
                                            ' posted as given.
                                            AlnoVioCmd = "getrec~filetype=im01,keyno=5,key=`" & MiscItemNumber & "`,fields=(desc,arcode,num)"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)
                                            If rc = 0 Then
                                                MiscCode = DPComm.DPGetResult(2)
                                                MiscItemNumber = DPComm.DPGetResult(3)
                                            End If
                                        End If

                                        ' The taxable flag is the same for every line and depends
                                        ' only on whether the invoice's TaxAmount is zero; there
                                        ' is no per-line tax setting.
                                        If CDbl(xTaxAmt) = 0 Then
                                            MiscTax = "N"
                                        Else
                                            MiscTax = "Y"
                                        End If

                                        ' Detail values are positional like the header: sales
                                        ' code, item number, description, tax flag, quantity,
                                        ' unit, MiscCatchall, unit price, amount and MiscBreak.
                                        ' The two Misc placeholders are always empty strings.
                                        AlnoVioCmd = "postar~op=add,rectype=detail,data=(`" & MiscCode & "`,`"
                                        AlnoVioCmd = AlnoVioCmd & MiscItemNumber & "`,`" & MiscDesc & "`,`"
                                        AlnoVioCmd = AlnoVioCmd & MiscTax & "`,`"
                                        AlnoVioCmd = AlnoVioCmd & MiscQty & "`,`" & MiscUM & "`,`" & MiscCatchall & "`,`"
                                        AlnoVioCmd = AlnoVioCmd & MiscUnitPrice & "`,`"
                                        AlnoVioCmd = AlnoVioCmd & MiscAmt & "`,`" & MiscBreak & "`)"
                                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                                        If rc = 0 Then
                                            'Detail Added
                                        Else
                                            'Detail Failed
                                            aRV.ErrorCode = "6"
                                            aRV.ErrorDesc = "Invoice Detail Failed"
                                            aRV.Success = False
                                            ' The first failing line stops the loop, and lines
                                            ' already sent are not retried. With Success now
                                            ' False, the commit below is skipped.
                                            Exit For
                                        End If
                                    Next
                                    AlnoVioCmd = "postar~op=commit"
                                    ' The commit is sent only when every detail line succeeded.
                                    ' The If chain tests Success before rc because rc still holds
                                    ' the failed detail's code when the commit was skipped.
                                    If aRV.Success = True Then rc = DPComm.DPSendMessage(AlnoVioCmd)
                                    If aRV.Success = False Then
                                        'Detail failed: the invoice is not committed
                                    ElseIf rc = 0 Then
                                        'Commit Successful
                                        aRV.InvoiceNumber = DPComm.DPGetResult(1)
                                        ' The first result of the commit reply becomes
                                        ' InvoiceNumber; the header itself sent an empty invoice
                                        ' number.
                                        aRV.Success = True

                                    Else
                                        'Commit failed
                                        aRV.ErrorCode = "7"
                                        aRV.ErrorDesc = "Invoice Commit Failed"
                                        aRV.Success = False
                                    End If

                                Else
                                    'Header Failed
                                    aRV.ErrorCode = "5"
                                    aRV.ErrorDesc = "Invoice Header Failed"
                                    aRV.Success = False

                                End If

                            End If

                        End If

                    End If
                    ' Closes the session whether the invoice was committed, a detail failed before
                    ' any commit, or an earlier step was refused.
                    DPComm.DPDisconnect()

                Else
                    aRV.ErrorCode = "3"
                    aRV.ErrorDesc = "Cannot Connect"
                    aRV.Success = False
                End If

            End If

        End If

        Return aRV

    End Function

    ''' <summary>
    ''' Posts a sales order: a header, one detail command per JSON line, an optional pair of
    ''' tracking lines, then a commit whose reply gives the order number. Customer resolution has a
    ''' fourth step the invoice version lacks: when neither the number nor the email matches, the
    ''' order falls back to a configured web customer account. After a successful commit, it may
    ''' post a deposit and, for that web customer, attach a note holding the shipping details.
    ''' Failures in these after-commit steps do not change Success.
    ''' </summary>
    <WebMethod()>
    Public Function PostSalesOrder(aRequest As SalesOrderRequest) As SalesOrderResponse

        Dim aRV As New SalesOrderResponse
        Dim DPComm As New DPComm

        Dim iSOType As String = "1"
        Dim iCustNumber As String = ""
        Dim iTransDate As String = ""
        Dim iCustPO As String = ""
        Dim iDesc As String = ""
        Dim iSONumber As String = ""

        Dim iShipName As String = ""
        Dim iShipAddr1 As String = ""
        Dim iShipAddr2 As String = ""
        Dim iShipCity As String = ""
        Dim iShipState As String = ""
        Dim iShipZip As String = ""
        Dim iShipCountry As String = ""
        Dim iTaxCode As String = ""

        Dim iFreight As String = ""
        Dim iDeposit As String = ""
        Dim iCustName As String = ""
        Dim iCustEmail As String = ""
        Dim xsTaxFlag As String = ""
        Dim xTaxAmt As String = "0.00"
        Dim xTaxCode As String = ""
        Dim MiscTax As String = ""

        Dim iSalesman As String = ""
        Dim iShipVia As String = ""
        Dim iClientNotes As String = ""
        Dim iJobNotes As String = ""
        Dim iPriceLevel As String = "1"
        Dim iTermsCode As String = ""
        Dim iShipDate As String = ""
        Dim iNotes As String = ""

        Dim xMiscCode, xMiscItemNumber, xMiscDesc, xMiscUM, xMiscQty, xMiscUnitPrice, xMiscAmount, xMiscGLAcct, xMiscDiscRate As String
        xMiscGLAcct = ""
        xMiscDiscRate = ""

        Dim xItemBuf As String = ""

        ' The web customer number is read from DPLib.DPVar under the name DPWebCustomer on every
        ' call, before the request is validated. It is used only when the caller's customer cannot
        ' be resolved.
        Dim WebCustomerNumber As String = DPLib.DPVar("DPWebCustomer")

        ' Set to Y only when the order falls back to the web customer; it later decides whether
        ' the billing note is written.
        Dim WebCustomerYN As String = "N"

        Dim iOrderNumber As String

        Dim iDisc As String = ""
        Dim iPOPrinted As String = ""
        Dim TrackingNumber As String = ""

        aRV.Success = True

        If String.IsNullOrEmpty(aRequest.Username) = True Or String.IsNullOrEmpty(aRequest.Password) = True Then
            aRV.ErrorCode = "1"
            aRV.ErrorDesc = "Login Not Specified"
            aRV.Success = False
        End If

        If aRV.Success = True Then

            'Check CustomerNumber
            If String.IsNullOrEmpty(aRequest.CustomerNumber) = True AndAlso String.IsNullOrEmpty(aRequest.EmailAddress) Then
                aRV.ErrorCode = "2"
                aRV.ErrorDesc = "Customer Number Or Email Not Specified"
                aRV.Success = False
            End If
            If aRV.Success = True Then

                Dim rc As Integer = DPComm.DPConnect("", "", "", "")

                If rc = 0 Then

                    Dim AlnoVioCmd As String = "login~username=`" & DPLib.DPCommandText(aRequest.Username) & "`,password=`" & DPLib.DPCommandText(aRequest.Password) & "`"
                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                    If rc <> 0 Then
                        aRV.ErrorCode = "3"
                        aRV.ErrorDesc = "Invalid Login"
                        aRV.Success = False
                    Else

                        AlnoVioCmd = "checkrights~system=so,option=so0101"
                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                        If rc <> 0 Then
                            aRV.ErrorCode = "4"
                            aRV.ErrorDesc = "Permission Denied"
                            aRV.Success = False
                        Else

                            If String.IsNullOrEmpty(aRequest.CustomerNumber) = True Then
                                iCustNumber = ""
                            Else
                                iCustNumber = DPLib.DPCommandText(aRequest.CustomerNumber)
                            End If
                            If String.IsNullOrEmpty(aRequest.OrderType) = True Then
                                iSOType = "1"
                            Else
                                iSOType = DPLib.DPCommandText(aRequest.OrderType)
                            End If
                            If String.IsNullOrEmpty(aRequest.OrderDate) = True Then
                                iTransDate = ""
                            Else
                                iTransDate = DPLib.DPCommandText(aRequest.OrderDate)
                            End If
                            If String.IsNullOrEmpty(aRequest.Description) = True Then
                                iDesc = ""
                            Else
                                iDesc = DPLib.DPCommandText(aRequest.Description)
                            End If
                            If String.IsNullOrEmpty(aRequest.SONumber) = True Then
                                iSONumber = ""
                            Else
                                iSONumber = DPLib.DPCommandText(aRequest.SONumber)
                            End If
                            If String.IsNullOrEmpty(aRequest.CustomerPO) = True Then
                                iCustPO = ""
                            Else
                                iCustPO = DPLib.DPCommandText(aRequest.CustomerPO)
                            End If
                            If String.IsNullOrEmpty(aRequest.ShipName) = True Then
                                iShipName = ""
                            Else
                                iShipName = DPLib.DPCommandText(aRequest.ShipName)
                            End If
                            If String.IsNullOrEmpty(aRequest.ShipAddr1) = True Then
                                iShipAddr1 = ""
                            Else
                                iShipAddr1 = DPLib.DPCommandText(aRequest.ShipAddr1)
                            End If
                            If String.IsNullOrEmpty(aRequest.ShipAddr2) = True Then
                                iShipAddr2 = ""
                            Else
                                iShipAddr2 = DPLib.DPCommandText(aRequest.ShipAddr2)
                            End If
                            If String.IsNullOrEmpty(aRequest.ShipCity) = True Then
                                iShipCity = ""
                            Else
                                iShipCity = DPLib.DPCommandText(aRequest.ShipCity)
                            End If
                            If String.IsNullOrEmpty(aRequest.ShipState) = True Then
                                iShipState = ""
                            Else
                                iShipState = DPLib.DPCommandText(aRequest.ShipState)
                            End If
                            If String.IsNullOrEmpty(aRequest.ShipZip) = True Then
                                iShipZip = ""
                            Else
                                iShipZip = DPLib.DPCommandText(aRequest.ShipZip)
                            End If
                            If String.IsNullOrEmpty(aRequest.ShipCountry) = True Then
                                iShipCountry = ""
                            Else
                                iShipCountry = DPLib.DPCommandText(aRequest.ShipCountry)
                            End If
                            If String.IsNullOrEmpty(aRequest.DiscountPercent) = True Then
                                iDisc = ""
                            Else
                                iDisc = DPLib.DPCommandText(aRequest.DiscountPercent)
                            End If
                            If String.IsNullOrEmpty(aRequest.Salesman) = True Then
                                iSalesman = ""
                            Else
                                iSalesman = DPLib.DPCommandText(aRequest.Salesman)
                            End If
                            If String.IsNullOrEmpty(aRequest.FreightAmount) = True Then
                                iFreight = ""
                            Else
                                iFreight = DPLib.DPCommandText(aRequest.FreightAmount)
                            End If
                            If String.IsNullOrEmpty(aRequest.DepositAmount) = True Then
                                iDeposit = ""
                            Else
                                iDeposit = DPLib.DPCommandText(aRequest.DepositAmount)
                            End If
                            If String.IsNullOrEmpty(aRequest.EmailAddress) = True Then
                                iCustEmail = ""
                            Else
                                iCustEmail = DPLib.DPCommandText(aRequest.EmailAddress)
                            End If
                            If String.IsNullOrEmpty(aRequest.TaxAmount) = True Then
                                xTaxAmt = "0.00"
                            Else
                                ' TaxAmount stays unconverted for the CDbl tests below. The 0.00
                                ' default means no tax lookup, and every line is flagged N.
                                xTaxAmt = aRequest.TaxAmount
                            End If
                            If String.IsNullOrEmpty(aRequest.ShipVia) = True Then
                                iShipVia = ""
                            Else
                                iShipVia = DPLib.DPCommandText(aRequest.ShipVia)
                            End If
                            If String.IsNullOrEmpty(aRequest.TrackingNumber) = True Then
                                TrackingNumber = ""
                            Else
                                TrackingNumber = DPLib.DPCommandText(aRequest.TrackingNumber)
                            End If
                            ' OrderDetail is kept as raw JSON for parsing below, with
                            ' DPCommandText applied per field inside GetJSONResult.
                            If String.IsNullOrEmpty(aRequest.OrderDetail) = True Then
                                xItemBuf = ""
                            Else
                                xItemBuf = aRequest.OrderDetail
                            End If

                            iCustNumber = iCustNumber.Replace("(", "")
                            iCustNumber = iCustNumber.Replace(")", "")
                            iCustNumber = iCustNumber.Replace("-", "")
                            iCustNumber = iCustNumber.Replace(" ", "")

                            'Check the user file and the customer billing record
                            Dim AccountFlag As String = "Y"

                            ' The first read returns num and name, so a direct customer-number
                            ' match also supplies iCustName from result 2. The email lookups on
                            ' ar01 and ar08 replace both number and name with what they return:
                            ' num and name, or cnum and sname.
                            AlnoVioCmd = "getrec~filetype=ar01,keyno=1,key=`" & iCustNumber & "`,fields=(num,name)"
                            rc = DPComm.DPSendMessage(AlnoVioCmd)
                            If rc <> 0 Then
                                AlnoVioCmd = "getrec~filetype=ar01,keyno=4,key=`" & iCustEmail & "`,fields=(num,name)"

                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                If rc = 0 Then
                                    iCustNumber = DPComm.DPGetResult(1)
                                    iCustName = DPComm.DPGetResult(2)
                                Else
                                    'Check the user file
                                    AlnoVioCmd = "getrec~filetype=ar08,keyno=2,key=`" & iCustEmail & "`,fields=(cnum,sname)"
                                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                                    If rc = 0 Then
                                        iCustNumber = DPComm.DPGetResult(1)
                                        iCustName = DPComm.DPGetResult(2)
                                    Else
                                        ' Last resort: the configured web customer number is tried
                                        ' as a customer key. If found, its name is used and
                                        ' WebCustomerYN turns Y. If it is also missing, or the
                                        ' setting is empty, AccountFlag goes N and the order is
                                        ' refused with code 2.
                                        iCustNumber = WebCustomerNumber
                                        AlnoVioCmd = "getrec~filetype=ar01,keyno=1,key=`" & iCustNumber & "`,fields=(num,name)"
                                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                                        If rc = 0 Then
                                            iCustName = DPComm.DPGetResult(2)
                                            WebCustomerYN = "Y"
                                        Else
                                            AccountFlag = "N"
                                        End If
                                    End If
                                End If
                            Else
                                iCustName = DPComm.DPGetResult(2)
                            End If

                            If AccountFlag = "N" Then
                                'Customer Not Found
                                aRV.ErrorCode = "2"
                                aRV.ErrorDesc = "Customer Not Found"
                                aRV.Success = False
                            Else

                                'Look up the tax code by ship zip
                                If CDbl(xTaxAmt) <> 0 Then
                                    ' The same ranged zip lookup as in PostARInvoice, but the
                                    ' result lands in iTaxCode and the range is closed with a
                                    ' lower-case stop command. It runs only for a non-zero
                                    ' TaxAmount.
                                    AlnoVioCmd = "getrec~filetype=ar06,begkey=`" & iShipZip & "`,endkey=`" & iShipZip & "ZZZZZ`,fields=(num,prate)"
                                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                                    If rc = 0 Then
                                        iTaxCode = DPComm.DPGetResult(1)
                                        AlnoVioCmd = "getrec~stop"
                                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                                    End If
                                End If

                                'Salesman
                                If iSalesman.Length > 0 Then
                                    ' The salesman value is first tried as the ar05 primary key
                                    ' and kept as given when that works. Otherwise keyno=3 is
                                    ' tried, and a match replaces it with the record's num, so a
                                    ' salesman sent as another key is translated. If both fail,
                                    ' the salesman is sent empty rather than failing the order.
                                    AlnoVioCmd = "getrec~filetype=ar05,key=`" & iSalesman & "`,fields=(num)"
                                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                                    If rc <> 0 Then
                                        AlnoVioCmd = "getrec~filetype=ar05,keyno=3,key=`" & iSalesman & "`,fields=(num)"
                                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                                        If rc = 0 Then
                                            iSalesman = DPComm.DPGetResult(1)
                                        Else
                                            iSalesman = ""
                                        End If
                                    End If
                                End If

                                'Account Successful
                                AlnoVioCmd = "postso~op=add,rectype=header,data=(`"
                                AlnoVioCmd = AlnoVioCmd & iSONumber & "`,`" & iCustNumber & "`,`" & iCustPO & "`,`" & iSOType & "`,`"
                                AlnoVioCmd = AlnoVioCmd & iDesc & "`,`" & iTransDate & "`,`" & iClientNotes & "`,`" & iJobNotes & "`,`"
                                AlnoVioCmd = AlnoVioCmd & iShipName & "`,`" & iShipAddr1 & "`,`" & iShipAddr2 & "`,`" & iShipCity & "`,`"
                                AlnoVioCmd = AlnoVioCmd & iShipState & "`,`" & iShipZip & "`,`" & iShipCountry & "`,`" & xsTaxFlag & "`,`" & iTaxCode & "`,`"
                                AlnoVioCmd = AlnoVioCmd & iPriceLevel & "`,`" & iDisc & "`,`" & iSalesman & "`,`" & xTaxCode & "`,`"
                                AlnoVioCmd = AlnoVioCmd & iPOPrinted & "`,`" & iTermsCode & "`,`" & iShipDate & "`,`" & iShipVia & "`,`"
                                AlnoVioCmd = AlnoVioCmd & iFreight & "`,``,`" & iNotes & "`,`" & iCustEmail
                                AlnoVioCmd = AlnoVioCmd & "`)"
                                ' A header failure is code 5, and no detail or commit is sent on
                                ' that path.
                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                If rc = 0 Then

                                    'Header Added
                                    Dim oArray As ArrayList = If(JsonConvert.DeserializeObject(Of ArrayList)(xItemBuf), New ArrayList)
                                    ' The same empty-text fallback and per-element JSON handling
                                    ' as in PostARInvoice.
                                    For Each xItemData As Object In oArray

                                        xMiscCode = GetJSONResult(xItemData.ToString, "SalesCode")
                                        xMiscItemNumber = GetJSONResult(xItemData.ToString, "ItemNumber")
                                        xMiscDesc = GetJSONResult(xItemData.ToString, "LineDescription")
                                        xMiscQty = GetJSONResult(xItemData.ToString, "Quantity")
                                        xMiscUM = GetJSONResult(xItemData.ToString, "UnitOfMeasure")
                                        xMiscUnitPrice = GetJSONResult(xItemData.ToString, "UnitPrice")
                                        xMiscAmount = GetJSONResult(xItemData.ToString, "SalesAmount")

                                        ' The same character replacements and 30-character limit
                                        ' as the invoice lines, applied to the order line
                                        ' description.
                                        xMiscDesc = xMiscDesc.Replace("(", "[")
                                        xMiscDesc = xMiscDesc.Replace(")", "]")
                                        xMiscDesc = xMiscDesc.Replace("&amp;", "")
                                        xMiscDesc = xMiscDesc.Replace("&quot;", "'")
                                        xMiscDesc = xMiscDesc.Replace("quot;", "'")
                                        xMiscDesc = Mid(xMiscDesc, 1, 30)

                                        ' An item found by number supplies its arcode; one found
                                        ' through the alternate key also supplies its own number.
                                        ' If neither read succeeds, the JSON values are posted
                                        ' unchanged.
                                        AlnoVioCmd = "getrec~filetype=im01,keyno=1,key=`" & xMiscItemNumber & "`,fields=(desc,arcode)"
                                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                                        If rc = 0 Then
                                            xMiscCode = DPComm.DPGetResult(2)
                                        Else
                                            AlnoVioCmd = "getrec~filetype=im01,keyno=5,key=`" & xMiscItemNumber & "`,fields=(desc,arcode,num)"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)
                                            If rc = 0 Then
                                                xMiscCode = DPComm.DPGetResult(2)
                                                xMiscItemNumber = DPComm.DPGetResult(3)
                                            End If
                                        End If

                                        If CDbl(xTaxAmt) = 0 Then
                                            MiscTax = "N"
                                        Else
                                            MiscTax = "Y"
                                        End If
                                        ' Order detail slots are sales code, item number,
                                        ' description, tax flag, quantity, unit, discount rate,
                                        ' unit price, amount and GL account; discount rate and GL
                                        ' account are always empty here.
                                        AlnoVioCmd = "postso~op=add,rectype=detail,data=(`"
                                        AlnoVioCmd = AlnoVioCmd & xMiscCode & "`,`" & xMiscItemNumber & "`,`" & xMiscDesc & "`,`"
                                        AlnoVioCmd = AlnoVioCmd & MiscTax & "`,`"
                                        AlnoVioCmd = AlnoVioCmd & xMiscQty & "`,`" & xMiscUM & "`,`" & xMiscDiscRate & "`,`"
                                        AlnoVioCmd = AlnoVioCmd & xMiscUnitPrice & "`,`"
                                        AlnoVioCmd = AlnoVioCmd & xMiscAmount & "`,`" & xMiscGLAcct & "`"
                                        AlnoVioCmd = AlnoVioCmd & ")"
                                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                                        If rc = 0 Then
                                            'Detail Added
                                        Else
                                            'Detail Failed
                                            aRV.ErrorCode = "6"
                                            aRV.ErrorDesc = "Order Detail Failed"
                                            aRV.Success = False
                                            Exit For
                                        End If
                                    Next

                                    'Add tracking number if entered
                                    If iShipVia.Length > 0 And TrackingNumber.Length > 0 Then
                                        ' Tracking lines are added only when both ShipVia and
                                        ' TrackingNumber are non-empty, and the And evaluates both
                                        ' lengths. Each line uses .. as the sales code and carries
                                        ' its text in the description slot, with tax N and zero
                                        ' amounts. The first line holds the ship-via text and the
                                        ' second the tracking number.
                                        AlnoVioCmd = "postso~op=add,rectype=detail,data=(`"
                                        AlnoVioCmd = AlnoVioCmd & ".." & "`,`" & "" & "`,`" & iShipVia & "`,`"
                                        AlnoVioCmd = AlnoVioCmd & "N" & "`,`" & "0.0" & "`,`" & "" & "`,`"
                                        AlnoVioCmd = AlnoVioCmd & "0.0" & "`,`" & "0.0" & "`,`" & "0.0" & "`,`"
                                        AlnoVioCmd = AlnoVioCmd & "" & "`"
                                        AlnoVioCmd = AlnoVioCmd & ")"
                                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                                        If rc = 0 Then
                                            'Detail Added
                                        Else
                                            'Detail Failed
                                            aRV.ErrorCode = "6"
                                            aRV.ErrorDesc = "Order Detail Failed"
                                            ' A failed tracking line clears Success but does not
                                            ' skip the second tracking line; either failure is
                                            ' enough to skip the commit below.
                                            aRV.Success = False
                                        End If
                                        AlnoVioCmd = "postso~op=add,rectype=detail,data=(`"
                                        AlnoVioCmd = AlnoVioCmd & ".." & "`,`" & "" & "`,`" & TrackingNumber & "`,`"
                                        AlnoVioCmd = AlnoVioCmd & "N" & "`,`" & "0.0" & "`,`" & "" & "`,`"
                                        AlnoVioCmd = AlnoVioCmd & "0.0" & "`,`" & "0.0" & "`,`" & "0.0" & "`,`"
                                        AlnoVioCmd = AlnoVioCmd & "" & "`"
                                        AlnoVioCmd = AlnoVioCmd & ")"
                                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                                        If rc = 0 Then
                                            'Detail Added
                                        Else
                                            'Detail Failed
                                            aRV.ErrorCode = "6"
                                            aRV.ErrorDesc = "Order Detail Failed"
                                            aRV.Success = False
                                        End If
                                    End If

                                    AlnoVioCmd = "postso~op=commit"
                                    ' The commit goes out only if every line, including the
                                    ' tracking lines, succeeded. The If chain tests Success first
                                    ' because rc may hold a stale code.
                                    If aRV.Success = True Then rc = DPComm.DPSendMessage(AlnoVioCmd)
                                    If aRV.Success = False Then
                                        'Detail failed: the order is not committed
                                    ElseIf rc = 0 Then
                                        'Commit Successful
                                        aRV.SONumber = DPComm.DPGetResult(1)
                                        ' SONumber comes from the first result of the commit reply
                                        ' and is reused as the key for the deposit and the note
                                        ' below.
                                        aRV.Success = True

                                        'If deposit entered, post deposit
                                        iOrderNumber = aRV.SONumber

                                        ' A deposit is posted only when the amount is non-empty
                                        ' and not zero, and CDbl throws on a non-numeric amount.
                                        ' The payment type comes from the DPSODepositType setting
                                        ' via DPLib.DPVar, and the card number and expiry are sent
                                        ' empty. The result is ignored, so the order stays
                                        ' successful even if the deposit is refused.
                                        If iDeposit.Length > 0 Then
                                            If CDbl(iDeposit) <> 0 Then
                                                Dim DepositType As String = DPLib.DPVar("DPSODepositType")
                                                AlnoVioCmd = "postdep~orderno=`" & iOrderNumber & "`,amt=`" & iDeposit & "`,paytype=" & DepositType
                                                AlnoVioCmd = AlnoVioCmd & ",name=`" & iCustName & "`,cardno=,expdate="
                                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                                If rc = 0 Then
                                                    'Deposit Successful
                                                Else
                                                    'Deposit Failed - continue anyway
                                                End If
                                            End If
                                        End If

                                        ' The billing note is written only for orders placed under
                                        ' the fallback web customer, so the shipping details the
                                        ' caller sent are kept with the order.
                                        If WebCustomerYN = "Y" Then


                                            Dim UserName, Note1, CurrentDate, CurrentTime As String
                                            Dim NoteLine As Integer

                                            UserName = "WEB"
                                            CurrentDate = DPLib.DPCurrentDate()
                                            CurrentTime = DPLib.DPCurrentTime()
                                            Note1 = "Billing Information"
                                            ' The note header names so01 and the order number as
                                            ' its account, with user WEB and the current date and
                                            ' time from DPLib, sent without backticks. It carries
                                            ' no commit: the addrec commands that follow add note
                                            ' lines to it, and addrec~op=commit finishes it. These
                                            ' sends must therefore stay in this order on this
                                            ' connection.
                                            AlnoVioCmd = "addrec~filetype=note,fields=(filetype,account,user,date,time,title)"
                                            AlnoVioCmd = AlnoVioCmd & ",data=(so01,`" & iOrderNumber & "`,`"
                                            AlnoVioCmd = AlnoVioCmd & UserName & "`,"
                                            AlnoVioCmd = AlnoVioCmd & CurrentDate & ","
                                            AlnoVioCmd = AlnoVioCmd & CurrentTime
                                            AlnoVioCmd = AlnoVioCmd & ",`" & Note1 & "`)"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)
                                            If rc = 0 Then
                                                'Billing Note added
                                            Else
                                                'Billing Note failed - Continue anyway
                                            End If

                                            NoteLine = 1

                                            'Ship Name
                                            If Len(iShipName) > 0 Then
                                                AlnoVioCmd = "addrec~fields=(note[" & NoteLine & "]),data=(`"
                                                AlnoVioCmd = AlnoVioCmd & iShipName & "`)"
                                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                                If rc = 0 Then
                                                    'Ship Name added
                                                Else
                                                    'Ship Name failed - Continue anyway
                                                End If
                                                NoteLine = NoteLine + 1
                                            End If
                                            'Ship Address Line 1
                                            If Len(iShipAddr1) > 0 Then
                                                AlnoVioCmd = "addrec~fields=(note[" & NoteLine & "]),data=(`"
                                                AlnoVioCmd = AlnoVioCmd & iShipAddr1 & "`)"
                                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                                If rc = 0 Then
                                                    'Ship Addr 1 added
                                                Else
                                                    'Ship Addr 1 failed - Continue anyway
                                                End If
                                                NoteLine = NoteLine + 1
                                            End If
                                            'Ship Address Line 2
                                            If Len(iShipAddr2) > 0 Then
                                                AlnoVioCmd = "addrec~fields=(note[" & NoteLine & "]),data=(`"
                                                AlnoVioCmd = AlnoVioCmd & iShipAddr2 & "`)"
                                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                                If rc = 0 Then
                                                    'Ship Addr 2 added
                                                Else
                                                    'Ship Addr 2 failed - Continue anyway
                                                End If
                                                NoteLine = NoteLine + 1
                                            End If
                                            'Ship City
                                            If Len(iShipCity) > 0 Then
                                                AlnoVioCmd = "addrec~fields=(note[" & NoteLine & "]),data=(`"
                                                AlnoVioCmd = AlnoVioCmd & iShipCity & "`)"
                                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                                If rc = 0 Then
                                                    'Ship City added
                                                Else
                                                    'Ship City failed - Continue anyway
                                                End If
                                                NoteLine = NoteLine + 1
                                            End If
                                            'Ship State
                                            If Len(iShipState) > 0 Then
                                                AlnoVioCmd = "addrec~fields=(note[" & NoteLine & "]),data=(`"
                                                AlnoVioCmd = AlnoVioCmd & iShipState & "`)"
                                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                                If rc = 0 Then
                                                    'Ship State added
                                                Else
                                                    'Ship State failed - Continue anyway
                                                End If
                                                NoteLine = NoteLine + 1
                                            End If
                                            'Ship Zip
                                            If Len(iShipZip) > 0 Then
                                                AlnoVioCmd = "addrec~fields=(note[" & NoteLine & "]),data=(`"
                                                AlnoVioCmd = AlnoVioCmd & iShipZip & "`)"
                                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                                If rc = 0 Then
                                                    'Ship Zip added
                                                Else
                                                    'Ship Zip failed - Continue anyway
                                                End If
                                                NoteLine = NoteLine + 1
                                            End If
                                            'Customer Email
                                            If Len(iCustEmail) > 0 Then
                                                AlnoVioCmd = "addrec~fields=(note[" & NoteLine & "]),data=(`"
                                                AlnoVioCmd = AlnoVioCmd & iCustEmail & "`)"
                                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                                If rc = 0 Then
                                                    'Customer Email added
                                                Else
                                                    'Customer Email failed - Continue anyway
                                                End If
                                                NoteLine = NoteLine + 1
                                            End If

                                            ' The note commit result is ignored, like the
                                            ' individual lines. A failure here still leaves
                                            ' Success True because the order itself was already
                                            ' committed.
                                            AlnoVioCmd = "addrec~op=commit"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)
                                            If rc = 0 Then
                                                'Commit Successful
                                            Else
                                                'Commit failed - Continue anyway
                                            End If

                                        End If
                                    Else
                                        'Commit failed
                                        aRV.ErrorCode = "7"
                                        ' Code 7 means every line went through but the commit
                                        ' itself returned nonzero.
                                        aRV.ErrorDesc = "Order Commit Failed"
                                        aRV.Success = False
                                    End If

                                Else
                                    'Header Failed
                                    aRV.ErrorCode = "5"
                                    aRV.ErrorDesc = "Order Header Failed"
                                    aRV.Success = False

                                End If

                            End If
                        End If

                    End If

                    DPComm.DPDisconnect()
                Else
                    aRV.ErrorCode = "3"
                    aRV.ErrorDesc = "Cannot Connect"
                    aRV.Success = False
                End If

            End If

        End If

        Return aRV

    End Function

    ''' <summary>
    ''' Returns a customer's billing details, a total balance from the five ageing fields, and a
    ''' JSON list of unpaid transactions. The customer is resolved through the same number, email
    ''' and user-file chain as the posting methods. The customer record is then read again by the
    ''' resolved number to get the detail fields. Transactions come from a keyed range read over
    ''' ar02, walked with getrec~next.
    ''' </summary>
    <WebMethod()>
    Public Function GetCustomer(aRequest As GetCustomerRequest) As GetCustomerResponse

        Dim aRV As New GetCustomerResponse
        Dim DPComm As New DPComm
        Dim UnpaidItems As New List(Of AROpenItems)

        Dim iInvDate As String
        Dim iBal3, iBal2, iBal1, iBalCurr, iBalExtra As String
        Dim TotalOwedDbl As Double
        Dim iType As String
        Dim iName, iAddr1, iAddr2, iCity, iState, iZip, iCountry, iInvNum, iDesc As String
        Dim iSales, iTax, iFreight As String
        Dim iPaidYN, iDueDate, iPostDate As String
        Dim iPaidToDate As String
        Dim iSalesman As String
        Dim AmtDue As Double

        Dim iCustNumber, iCustEmail As String
        Dim jOpenItems As String = ""

        aRV.Success = True

        'Check Login
        If String.IsNullOrEmpty(aRequest.Username) = True Or String.IsNullOrEmpty(aRequest.Password) = True Then
            aRV.ErrorCode = "1"
            aRV.ErrorDesc = "Login Not Specified"
            aRV.Success = False
        End If

        If aRV.Success = True Then

            'Check Customer Number
            If String.IsNullOrEmpty(aRequest.CustomerNumber) = True AndAlso String.IsNullOrEmpty(aRequest.EmailAddress) Then
                aRV.ErrorCode = "2"
                aRV.ErrorDesc = "Customer Number Or Email Not Specified"
                aRV.Success = False
            End If

            If aRV.Success = True Then

                Dim rc As Integer = DPComm.DPConnect("", "", "", "")

                If rc = 0 Then
                    Dim AlnoVioCmd As String = "login~username=`" & DPLib.DPCommandText(aRequest.Username) & "`,password=`" & DPLib.DPCommandText(aRequest.Password) & "`"
                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                    If rc <> 0 Then
                        aRV.ErrorCode = "3"
                        aRV.ErrorDesc = "Invalid Login"
                        aRV.Success = False
                    Else
                        ' Sends a rights option of its own, separate from the options the posting
                        ' methods send.
                        AlnoVioCmd = "checkrights~system=ar,option=ar0100"
                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                        If rc <> 0 Then
                            aRV.ErrorCode = "4"
                            aRV.ErrorDesc = "Permission Denied"
                            aRV.Success = False
                        Else

                            If String.IsNullOrEmpty(aRequest.CustomerNumber) = True Then
                                iCustNumber = ""
                            Else
                                iCustNumber = DPLib.DPCommandText(aRequest.CustomerNumber)
                            End If

                            If String.IsNullOrEmpty(aRequest.EmailAddress) = True Then
                                iCustEmail = ""
                            Else
                                iCustEmail = DPLib.DPCommandText(aRequest.EmailAddress)
                            End If

                            iCustNumber = iCustNumber.Replace("(", "")
                            iCustNumber = iCustNumber.Replace(")", "")
                            iCustNumber = iCustNumber.Replace("-", "")
                            iCustNumber = iCustNumber.Replace(" ", "")

                            'Check the user file and the customer billing record
                            Dim AccountFlag As String = "Y"

                            ' A number match keeps the cleaned number; the email lookups replace
                            ' it with the returned num or cnum. The detail read and the
                            ' transaction range below are keyed on this resolved number.
                            AlnoVioCmd = "getrec~filetype=ar01,keyno=1,key=`" & iCustNumber & "`,fields=(num)"
                            rc = DPComm.DPSendMessage(AlnoVioCmd)
                            If rc <> 0 Then
                                AlnoVioCmd = "getrec~filetype=ar01,keyno=4,key=`" & iCustEmail & "`,fields=(num)"
                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                If rc = 0 Then
                                    iCustNumber = DPComm.DPGetResult(1)
                                Else
                                    'Check the user file
                                    AlnoVioCmd = "getrec~filetype=ar08,keyno=2,key=`" & iCustEmail & "`,fields=(cnum)"
                                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                                    If rc = 0 Then
                                        iCustNumber = DPComm.DPGetResult(1)
                                    Else
                                        AccountFlag = "N"
                                    End If
                                End If
                            End If

                            If AccountFlag = "N" Then
                                'Customer Not Found
                                aRV.ErrorCode = "2"
                                aRV.ErrorDesc = "Customer Not Found"
                                aRV.Success = False
                            Else
                                'Customer Found
                                AlnoVioCmd = "getrec~filetype=ar01,keyno=1,key=`" & iCustNumber & "`,fields=(name,email,slm,addr1[1],addr2[1],city[1],state[1],zip[1],cntry[1],"
                                AlnoVioCmd = AlnoVioCmd & "ageing[1],ageing[2],ageing[3],ageing[4],ageing[5])"
                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                ' This second read can still fail, for instance when the user file
                                ' yields a number with no customer record. That case reports the
                                ' same code 2 as an unresolved customer.
                                If rc <> 0 Then
                                    'Customer Not Found
                                    aRV.ErrorCode = "2"
                                    aRV.ErrorDesc = "Customer Not Found"
                                    aRV.Success = False
                                Else

                                    'Customer Found

                                    iName = DPComm.DPGetResult(1)
                                    ' The email returned in the response is the one stored on the
                                    ' customer record, replacing whatever the caller sent.
                                    iCustEmail = DPComm.DPGetResult(2)
                                    iSalesman = DPComm.DPGetResult(3)
                                    iAddr1 = DPComm.DPGetResult(4)
                                    iAddr2 = DPComm.DPGetResult(5)
                                    iCity = DPComm.DPGetResult(6)
                                    iState = DPComm.DPGetResult(7)
                                    iZip = DPComm.DPGetResult(8)
                                    iCountry = DPComm.DPGetResult(9)
                                    ' Results 10 to 14 are ageing[1] to ageing[5], and all five
                                    ' are summed into TotalOwedDbl. Buckets of 0, 0, 25.5, 100 and
                                    ' 0 give 125.5, returned through CStr as the string 125.5.
                                    ' CDbl throws on any bucket that is not numeric.
                                    iBal3 = DPComm.DPGetResult(10)
                                    iBal2 = DPComm.DPGetResult(11)
                                    iBal1 = DPComm.DPGetResult(12)
                                    iBalCurr = DPComm.DPGetResult(13)
                                    iBalExtra = DPComm.DPGetResult(14)

                                    'Total owed = sum of all ageing buckets
                                    TotalOwedDbl = CDbl(iBal3) + CDbl(iBal2) + CDbl(iBal1) + CDbl(iBalCurr) + CDbl(iBalExtra)
                                    'get list of transactions
                                    AlnoVioCmd = "getrec~filetype=ar02,begkey=(`" & iCustNumber & "`,#f,#f,#f),"
                                    ' Both begkey and endkey fix the customer number and use #f
                                    ' and #l for the three remaining key parts, so the range
                                    ' covers that customer's ar02 records only. The eleven fields
                                    ' listed set the result positions read in the loop.
                                    AlnoVioCmd = AlnoVioCmd & "endkey=(`" & iCustNumber & "`,#l,#l,#l),"
                                    AlnoVioCmd = AlnoVioCmd & "fields=(date,type,invnum,desc,paidyn,saleamt,taxamt,framt,duedate,postdate,paidtodate)"
                                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                                    ' The loop runs while the last getrec or getrec~next returned
                                    ' 0. The first nonzero return ends it, including when the
                                    ' range is empty, in which case the list stays empty.
                                    While rc = 0
                                        iInvDate = DPComm.DPGetResult(1)
                                        iType = DPComm.DPGetResult(2)
                                        iInvNum = DPComm.DPGetResult(3)
                                        iDesc = DPComm.DPGetResult(4)
                                        iPaidYN = DPComm.DPGetResult(5)
                                        iSales = DPComm.DPGetResult(6)
                                        iTax = DPComm.DPGetResult(7)
                                        iFreight = DPComm.DPGetResult(8)
                                        iDueDate = DPComm.DPGetResult(9)
                                        iPostDate = DPComm.DPGetResult(10)
                                        iPaidToDate = DPComm.DPGetResult(11)

                                        ' Amount due is sale plus tax plus freight minus paid to
                                        ' date, so 100 + 8 + 5 - 50 gives 63. It is computed for
                                        ' every record but used only for the ones kept below.
                                        AmtDue = CDbl(iSales) + CDbl(iTax) + CDbl(iFreight) - CDbl(iPaidToDate)

                                        ' Only records with paidyn 0 and type 100 or less are
                                        ' kept. Both CInt calls run even when the first test
                                        ' fails, because And does not short-circuit, so a
                                        ' non-numeric type throws even on a paid record.
                                        If CInt(iPaidYN) = 0 And CInt(iType) <= 100 Then
                                            Dim iTypeDesc As String = ""
                                            ' Types 0 to 9 get a short label, and any other kept
                                            ' type up to 100 gets an empty label. The tests are
                                            ' independent Ifs, and at most one can match a single
                                            ' type value.
                                            If CInt(iType) = 0 Then
                                                iTypeDesc = "NS"
                                            End If
                                            If CInt(iType) = 1 Then
                                                iTypeDesc = "Inv"
                                            End If
                                            If CInt(iType) = 2 Then
                                                iTypeDesc = "CM"
                                            End If
                                            If CInt(iType) = 3 Then
                                                iTypeDesc = "DM"
                                            End If
                                            If CInt(iType) = 4 Then
                                                iTypeDesc = "Adj"
                                            End If
                                            If CInt(iType) = 5 Then
                                                iTypeDesc = "FC"
                                            End If
                                            If CInt(iType) = 6 Then
                                                iTypeDesc = "Ret"
                                            End If
                                            If CInt(iType) = 7 Then
                                                iTypeDesc = "Dep"
                                            End If
                                            If CInt(iType) = 8 Then
                                                iTypeDesc = "Pay"
                                            End If
                                            If CInt(iType) = 9 Then
                                                iTypeDesc = "BF"
                                            End If


                                            Dim OpenItem As New AROpenItems
                                            OpenItem.InvoiceNumber = iInvNum
                                            OpenItem.InvoiceDate = iInvDate
                                            OpenItem.InvoiceType = iType
                                            OpenItem.InvoiceTypeDesc = iTypeDesc
                                            OpenItem.InvoiceDescription = iDesc
                                            OpenItem.InvoiceDueDate = iDueDate
                                            ' The amount leaves as text via CStr, so 63 becomes 63
                                            ' and 12.5 becomes 12.5 in the current culture's
                                            ' number format.
                                            OpenItem.InvoiceAmountDue = CStr(AmtDue)
                                            UnpaidItems.Add(OpenItem)

                                        End If
                                        ' getrec~next advances within the range set by the getrec
                                        ' above, and its return code drives the While test.
                                        AlnoVioCmd = "getrec~next"
                                        rc = DPComm.DPSendMessage(AlnoVioCmd)

                                    End While

                                    ' UnpaidItems is serialized to a JSON array string; with no
                                    ' open items, the result is [].
                                    jOpenItems = JsonConvert.SerializeObject(UnpaidItems)

                                    aRV.Success = True
                                    aRV.CustomerNumber = iCustNumber
                                    aRV.CustomerName = iName
                                    aRV.EmailAddress = iCustEmail
                                    aRV.Salesman = iSalesman
                                    aRV.BillAddress1 = iAddr1
                                    aRV.BillAddress2 = iAddr2
                                    aRV.BillCity = iCity
                                    aRV.BillState = iState
                                    aRV.BillZip = iZip
                                    aRV.BillCountry = iCountry
                                    ' BalanceDue is the sum of the ageing buckets, not the sum of
                                    ' the listed open items, so the two figures can differ.
                                    aRV.BalanceDue = CStr(TotalOwedDbl)
                                    aRV.UnpaidItems = jOpenItems

                                End If

                            End If

                        End If
                    End If
                    DPComm.DPDisconnect()
                Else
                    aRV.ErrorCode = "3"
                    aRV.ErrorDesc = "Cannot Connect"
                    aRV.Success = False
                End If
            End If
        End If

        Return aRV

    End Function

    ''' <summary>
    ''' Checks a customer's own password against the password field on the customer record. The
    ''' caller's Username and Password only open the session. The customer is found through the
    ''' number, email and user-file chain and must then match CustomerPassword exactly. On success,
    ''' the resolved customer number is returned with ErrorCode 0. No checkrights command is sent.
    ''' </summary>
    <WebMethod()>
    Public Function CustomerLogin(aRequest As CustomerLoginRequest) As CustomerLoginResponse

        Dim aRV As New CustomerLoginResponse
        Dim DPComm As New DPComm
        Dim iCustNumber, iPassword, iRetPassword, iCustEmail As String

        aRV.Success = True

        'Check Login
        If String.IsNullOrEmpty(aRequest.Username) = True Or String.IsNullOrEmpty(aRequest.Password) = True Then
            aRV.ErrorCode = "1"
            aRV.ErrorDesc = "Login Not Specified"
            aRV.Success = False
        End If

        If aRV.Success = True Then

            'Check Customer Number
            If String.IsNullOrEmpty(aRequest.CustomerNumber) = True AndAlso String.IsNullOrEmpty(aRequest.EmailAddress) Then
                aRV.ErrorCode = "2"
                aRV.ErrorDesc = "Customer Number Or Email Not Specified"
                aRV.Success = False
            End If

            If aRV.Success = True Then

                Dim rc As Integer = DPComm.DPConnect("", "", "", "")

                If rc = 0 Then
                    Dim AlnoVioCmd As String = "login~username=`" & DPLib.DPCommandText(aRequest.Username) & "`,password=`" & DPLib.DPCommandText(aRequest.Password) & "`"
                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                    If rc <> 0 Then
                        aRV.ErrorCode = "3"
                        aRV.ErrorDesc = "Invalid Login"
                        aRV.Success = False
                    Else

                        If String.IsNullOrEmpty(aRequest.CustomerNumber) = True Then
                            iCustNumber = ""
                        Else
                            iCustNumber = DPLib.DPCommandText(aRequest.CustomerNumber)
                        End If
                        If String.IsNullOrEmpty(aRequest.EmailAddress) = True Then
                            iCustEmail = ""
                        Else
                            iCustEmail = DPLib.DPCommandText(aRequest.EmailAddress)
                        End If
                        ' The customer password is not passed through DPCommandText because it is
                        ' only compared locally and never placed in a command. A missing password
                        ' becomes an empty string.
                        If String.IsNullOrEmpty(aRequest.CustomerPassword) = True Then
                            iPassword = ""
                        Else
                            iPassword = aRequest.CustomerPassword
                        End If

                        iCustNumber = iCustNumber.Replace("(", "")
                        iCustNumber = iCustNumber.Replace(")", "")
                        iCustNumber = iCustNumber.Replace("-", "")
                        iCustNumber = iCustNumber.Replace(" ", "")

                        'Check the user file and the customer billing record
                        Dim AccountFlag As String = "Y"

                        ' A number match keeps the cleaned number; an email match replaces it with
                        ' the returned num or cnum, and that is the number whose password is read.
                        AlnoVioCmd = "getrec~filetype=ar01,keyno=1,key=`" & iCustNumber & "`,fields=(num)"
                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                        If rc <> 0 Then
                            AlnoVioCmd = "getrec~filetype=ar01,keyno=4,key=`" & iCustEmail & "`,fields=(num)"
                            rc = DPComm.DPSendMessage(AlnoVioCmd)
                            If rc = 0 Then
                                iCustNumber = DPComm.DPGetResult(1)
                            Else
                                'Check the user file
                                AlnoVioCmd = "getrec~filetype=ar08,keyno=2,key=`" & iCustEmail & "`,fields=(cnum)"
                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                If rc = 0 Then
                                    iCustNumber = DPComm.DPGetResult(1)
                                Else
                                    AccountFlag = "N"
                                End If
                            End If
                        End If

                        If AccountFlag = "N" Then
                            'Customer Not Found
                            aRV.ErrorCode = "2"
                            aRV.ErrorDesc = "Customer Not Found"
                            aRV.Success = False
                        Else
                            ' This read uses the default key with no keyno. A failure here is
                            ' reported as code 3, Invalid Customer Login, the same code as a wrong
                            ' password.
                            AlnoVioCmd = "getrec~filetype=ar01,key=`" & iCustNumber & "`,fields=(password)"
                            rc = DPComm.DPSendMessage(AlnoVioCmd)
                            If rc <> 0 Then
                                'Customer Not Found
                                aRV.ErrorCode = "3"
                                aRV.ErrorDesc = "Invalid Customer Login"
                                aRV.Success = False
                            Else
                                iRetPassword = DPComm.DPGetResult(1)
                                'Check the password
                                If StrComp(iPassword, iRetPassword, CompareMethod.Binary) = 0 Then
                                    aRV.Success = True
                                    ' ErrorCode 0 is set only on this path; every earlier failure
                                    ' leaves its own code.
                                    aRV.ErrorCode = "0"
                                    aRV.CustomerNumber = iCustNumber
                                Else
                                    aRV.ErrorCode = "3"
                                    aRV.ErrorDesc = "Invalid Customer Login"
                                    aRV.Success = False
                                End If
                            End If
                        End If

                    End If
                    DPComm.DPDisconnect()
                Else
                    aRV.ErrorCode = "3"
                    aRV.ErrorDesc = "Cannot Connect"
                    aRV.Success = False
                End If
            End If
        End If

        Return aRV

    End Function

    ''' <summary>
    ''' Posts a customer payment: a header describing the payment method and amount, one detail
    ''' command per open item listed in the JSON, then a commit whose first result is returned as
    ''' AuthNumber. The customer is resolved through the same number, email and user-file chain as
    ''' the other methods. Card or bank details from the request are packed into the header's card
    ''' data slot according to the payment type.
    ''' </summary>
    <WebMethod()>
    Public Function PostARPayment(aRequest As ARPaymentRequest) As ARPaymentResponse

        Dim aRV As New ARPaymentResponse
        Dim DPComm As New DPComm

        ' Transaction type defaults to 8 and the payment method flag to CC. The other locals are
        ' sent empty in the header unless set below.
        Dim xTransType As String = "8"
        Dim xCustNumber As String = ""
        Dim xTransDate As String = ""
        Dim xCCNumber As String = ""
        Dim xCCExp As String = ""
        Dim xCCCVV As String = ""
        Dim xCCName As String = ""
        Dim xACHNumber As String = ""
        Dim xACHRoute As String = ""
        Dim xTransFlag As String = "CC"
        Dim xPayFlag As String = ""
        Dim xCardData As String = ""
        Dim xDesc As String = ""
        Dim xTransAmt As String = ""

        Dim xNotes As String = ""
        Dim xPONumber As String = ""
        Dim xRefTrack As String = ""
        Dim xCustEmail As String = ""
        Dim xCheckNumber As String = ""
        Dim xEntryDate As String = ""
        Dim xUser As String = ""
        Dim xItemBuf As String = ""

        Dim xInvNumber, xInvType, xInvDate, xInvBalance As String

        aRV.Success = True

        If String.IsNullOrEmpty(aRequest.Username) = True Or String.IsNullOrEmpty(aRequest.Password) = True Then
            aRV.ErrorCode = "1"
            aRV.ErrorDesc = "Login Not Specified"
            aRV.Success = False
        End If

        If aRV.Success = True Then

            'Check CustomerNumber
            If String.IsNullOrEmpty(aRequest.CustomerNumber) = True AndAlso String.IsNullOrEmpty(aRequest.EmailAddress) Then
                aRV.ErrorCode = "2"
                aRV.ErrorDesc = "Customer Number Or Email Not Specified"
                aRV.Success = False
            End If
            If aRV.Success = True Then

                Dim rc As Integer = DPComm.DPConnect("", "", "", "")

                If rc = 0 Then

                    Dim AlnoVioCmd As String = "login~username=`" & DPLib.DPCommandText(aRequest.Username) & "`,password=`" & DPLib.DPCommandText(aRequest.Password) & "`"
                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                    If rc <> 0 Then
                        aRV.ErrorCode = "3"
                        aRV.ErrorDesc = "Invalid Login"
                        aRV.Success = False
                    Else

                        AlnoVioCmd = "checkrights~system=ar,option=ar0103"
                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                        If rc <> 0 Then
                            aRV.ErrorCode = "4"
                            aRV.ErrorDesc = "Permission Denied"
                            aRV.Success = False
                        Else

                            If String.IsNullOrEmpty(aRequest.CustomerNumber) = True Then
                                xCustNumber = ""
                            Else
                                xCustNumber = DPLib.DPCommandText(aRequest.CustomerNumber)
                            End If
                            If String.IsNullOrEmpty(aRequest.EmailAddress) = True Then
                                xCustEmail = ""
                            Else
                                xCustEmail = DPLib.DPCommandText(aRequest.EmailAddress)
                            End If
                            If String.IsNullOrEmpty(aRequest.TransactionType) = True Then
                                xTransType = "8"
                            Else
                                xTransType = DPLib.DPCommandText(aRequest.TransactionType)
                            End If
                            If String.IsNullOrEmpty(aRequest.TransactionDate) = True Then
                                xTransDate = ""
                            Else
                                xTransDate = DPLib.DPCommandText(aRequest.TransactionDate)
                            End If
                            If String.IsNullOrEmpty(aRequest.Description) = True Then
                                xDesc = ""
                            Else
                                xDesc = aRequest.Description
                            End If
                            ' A missing amount is sent as 0.0. The amount is not converted to a
                            ' number here, so its text goes into the header as given after
                            ' DPCommandText.
                            If String.IsNullOrEmpty(aRequest.PaymentAmount) = True Then
                                xTransAmt = "0.0"
                            Else
                                xTransAmt = DPLib.DPCommandText(aRequest.PaymentAmount)
                            End If
                            ' The payment type text is kept raw because it is only compared below.
                            ' Any value other than ACH, in any letter case, takes the card path.
                            If String.IsNullOrEmpty(aRequest.PaymentTypeCCorACH) = True Then
                                xTransFlag = "CC"
                            Else
                                xTransFlag = aRequest.PaymentTypeCCorACH
                            End If
                            If String.IsNullOrEmpty(aRequest.CreditCardNumber) = True Then
                                xCCNumber = ""
                            Else
                                xCCNumber = DPLib.DPCommandText(aRequest.CreditCardNumber)
                            End If
                            If String.IsNullOrEmpty(aRequest.CreditCardExpiration) = True Then
                                xCCExp = ""
                            Else
                                xCCExp = DPLib.DPCommandText(aRequest.CreditCardExpiration)
                            End If
                            If String.IsNullOrEmpty(aRequest.CreditCardSecurityCode) = True Then
                                xCCCVV = ""
                            Else
                                xCCCVV = DPLib.DPCommandText(aRequest.CreditCardSecurityCode)
                            End If
                            If String.IsNullOrEmpty(aRequest.CreditCardHolderName) = True Then
                                xCCName = ""
                            Else
                                xCCName = DPLib.DPCommandText(aRequest.CreditCardHolderName)
                            End If
                            If String.IsNullOrEmpty(aRequest.ACHBankAccountNumber) = True Then
                                xACHNumber = ""
                            Else
                                xACHNumber = DPLib.DPCommandText(aRequest.ACHBankAccountNumber)
                            End If
                            If String.IsNullOrEmpty(aRequest.ACHBankRoutingNumber) = True Then
                                xACHRoute = ""
                            Else
                                xACHRoute = DPLib.DPCommandText(aRequest.ACHBankRoutingNumber)
                            End If
                            ' The open item list stays raw JSON; its fields go through
                            ' DPCommandText inside GetJSONResult.
                            If String.IsNullOrEmpty(aRequest.OpenItemList) = True Then
                                xItemBuf = ""
                            Else
                                xItemBuf = aRequest.OpenItemList
                            End If

                            xCustNumber = xCustNumber.Replace("(", "")
                            xCustNumber = xCustNumber.Replace(")", "")
                            xCustNumber = xCustNumber.Replace("-", "")
                            xCustNumber = xCustNumber.Replace(" ", "")

                            'Check the user file
                            Dim AccountFlag As String = "Y"

                            ' The same resolution chain as elsewhere; the final number is used in
                            ' both the header and every detail line.
                            AlnoVioCmd = "getrec~filetype=ar01,keyno=1,key=`" & xCustNumber & "`,fields=(num)"
                            rc = DPComm.DPSendMessage(AlnoVioCmd)
                            If rc <> 0 Then
                                AlnoVioCmd = "getrec~filetype=ar01,keyno=4,key=`" & xCustEmail & "`,fields=(num)"
                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                If rc = 0 Then
                                    xCustNumber = DPComm.DPGetResult(1)
                                Else
                                    'Check the user file
                                    AlnoVioCmd = "getrec~filetype=ar08,keyno=2,key=`" & xCustEmail & "`,fields=(cnum)"
                                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                                    If rc = 0 Then
                                        xCustNumber = DPComm.DPGetResult(1)
                                    Else
                                        AccountFlag = "N"
                                    End If
                                End If
                            End If

                            If AccountFlag = "N" Then
                                'Customer Not Found
                                aRV.ErrorCode = "2"
                                aRV.ErrorDesc = "Customer Not Found"
                                aRV.Success = False
                            Else

                                ' The transaction date is set for the session before the header,
                                ' and its return code is ignored.
                                DPComm.DPSendMessage("set~date=`" & xTransDate & "`")

                                'Customer Found
                                If StrComp(xTransFlag, "ACH", vbTextCompare) = 0 Then
                                    ' For ACH, the header carries the flag ACH, card data of
                                    ' account number, a pipe and C, then Y in the expiry slot and
                                    ' the routing number in the name slot. For account 123 and
                                    ' route 456 that gives `123|C`, `Y`, `456`.
                                    xPayFlag = "ACH"
                                    xCardData = xACHNumber & "|" & "C"
                                    xCCExp = "Y"
                                    xCCName = xACHRoute
                                Else
                                    ' For a card, the flag stays empty and the card data is the
                                    ' card number, a pipe and the security code. Expiry and holder
                                    ' name go into their own slots.
                                    xCardData = xCCNumber & "|" & xCCCVV
                                End If
                                ' The header is positional: type, customer and date, then xNotes
                                ' and the word Payment without backticks, then the amount and the
                                ' unquoted pay flag. Card data, expiry, name, PO, reference, check
                                ' number, entry date and user follow. Blank locals are sent as
                                ' empty slots.
                                AlnoVioCmd = "payar~op=add,rectype=header,data=(`" & xTransType & "`,`" & xCustNumber & "`,`"
                                AlnoVioCmd = AlnoVioCmd & xTransDate & "`," & xNotes & ",Payment,"
                                AlnoVioCmd = AlnoVioCmd & "`" & xTransAmt & "`," & xPayFlag & ",`" & xCardData & "`,`" & xCCExp & "`,`"
                                AlnoVioCmd = AlnoVioCmd & xCCName & "`,`" & xPONumber & "`,`" & xRefTrack & "`,`" & xCheckNumber & "`,`"
                                AlnoVioCmd = AlnoVioCmd & xEntryDate & "`,`" & xUser & "`)"
                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                If rc = 0 Then
                                    'Header Added

                                    If xItemBuf.Length > 0 Then

                                        ' Parsed only when the list is non-empty; with no list,
                                        ' the header goes straight to the commit. Malformed JSON
                                        ' throws here and is not caught.
                                        Dim oArray As ArrayList = JsonConvert.DeserializeObject(Of ArrayList)(xItemBuf)
                                        For Each xJSONData As Object In oArray

                                            ' Each open item supplies invoice number, type, date
                                            ' and the amount from its InvoiceAmount property;
                                            ' missing properties become empty strings.
                                            xInvNumber = GetJSONResult(xJSONData.ToString, "InvoiceNumber")
                                            xInvType = GetJSONResult(xJSONData.ToString, "InvoiceType")
                                            xInvDate = GetJSONResult(xJSONData.ToString, "InvoiceDate")
                                            xInvBalance = GetJSONResult(xJSONData.ToString, "InvoiceAmount")

                                            ' Each detail line repeats the resolved customer
                                            ' number ahead of the invoice values, in that
                                            ' positional order.
                                            AlnoVioCmd = "payar~op=add,rectype=detail,data=(`" & xCustNumber & "`,`" & xInvNumber
                                            AlnoVioCmd = AlnoVioCmd & "`,`" & xInvType & "`,`" & xInvDate & "`,`" & xInvBalance & "`)"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)
                                            If rc = 0 Then
                                                'Item Added
                                            Else
                                                'Item Failed
                                                aRV.ErrorCode = "6"
                                                aRV.ErrorDesc = "Payment Item Failed"
                                                aRV.Success = False
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    AlnoVioCmd = "payar~op=commit"
                                    ' The commit is skipped after any failed item. The If chain
                                    ' checks Success first because rc then still holds the failed
                                    ' item's code.
                                    If aRV.Success = True Then rc = DPComm.DPSendMessage(AlnoVioCmd)
                                    If aRV.Success = False Then
                                        'Item failed: the payment is not committed
                                    ElseIf rc = 0 Then
                                        'Commit Successful
                                        aRV.AuthNumber = DPComm.DPGetResult(1)
                                        ' AuthNumber is the first result of the commit reply.
                                        aRV.Success = True

                                    Else
                                        'Commit failed
                                        aRV.ErrorCode = "7"
                                        aRV.ErrorDesc = "Payment Commit Failed"
                                        aRV.Success = False
                                    End If
                                Else
                                    'Posting failed
                                    aRV.ErrorCode = "5"
                                    aRV.ErrorDesc = "Payment Posting Failed"
                                    aRV.Success = False

                                End If

                            End If

                        End If

                    End If

                    DPComm.DPDisconnect()
                Else
                    aRV.ErrorCode = "3"
                    aRV.ErrorDesc = "Cannot Connect"
                    aRV.Success = False
                End If

            End If

        End If

        Return aRV

    End Function

    ''' <summary>
    ''' Builds a shipping list from every sales order whose type is 1 to 4 and whose status equals
    ''' CurrentStatus, ignoring letter case, and moves each listed order to NewStatus. One
    ''' connection scans the whole order file with getrec and getrec~next. A second connection does
    ''' the customer read, the line-weight sum and the status update for each match, so no other
    ''' command is interleaved with the outer scan's next calls on its connection. The list is
    ''' returned as JSON.
    ''' </summary>
    <WebMethod()>
    Public Function GetShippingOrderList(aRequest As GetOrderListRequest) As GetOrderListResponse

        Dim aRV As New GetOrderListResponse
        Dim DPComm As New DPComm
        ' DPComm1 is connected and logged in only after the status values pass their checks, and
        ' it is closed before the outer connection.
        Dim DPComm1 As New DPComm

        Dim SOType, SOCompany, SONumber, CurrentStatus, OrderStatus, SOCode, SOShipName, SOShipAddr1, SOShipAddr2, SOShipAddr3, SOShipAddr4, SOShipCity, SOShipState, SOShipZip, SOShipCountry As String
        Dim NewStatus As String
        Dim CustNumber As String
        Dim SOOrderList As New List(Of OrderList)
        Dim WeightAccum, LineUnshipped As Double
        Dim LineQty, LineShipped As String
        Dim SOShipEmail As String
        Dim ItemWeight As String

        Dim CustomerAddress1, CustomerAddress2, CustomerAddress3, CustomerAddress4, CustomerCity, CustomerState As String
        Dim CustomerZip, CustomerCountry, CustomerPhone, CustomerFax, CustomerContact As String

        aRV.Success = True

        'Check Login
        If String.IsNullOrEmpty(aRequest.Username) = True Or String.IsNullOrEmpty(aRequest.Password) = True Then
            aRV.ErrorCode = "1"
            aRV.ErrorDesc = "Login Not Specified"
            aRV.Success = False
        End If

        'Check Current Status and New Status
        If aRV.Success = True Then

            ' This early test rejects the request only when both statuses are missing. The test
            ' after login rejects it when either one is missing, with the same code 2.
            If String.IsNullOrEmpty(aRequest.CurrentStatus) = True AndAlso String.IsNullOrEmpty(aRequest.NewStatus) Then
                aRV.ErrorCode = "2"
                aRV.ErrorDesc = "CurrentStatus or NewStatus Not Specified"
                aRV.Success = False
            End If

            If aRV.Success = True Then

                'Login
                Dim rc As Integer = DPComm.DPConnect("", "", "", "")
                If rc = 0 Then

                    Dim AlnoVioCmd As String = "login~username=`" & DPLib.DPCommandText(aRequest.Username) & "`,password=`" & DPLib.DPCommandText(aRequest.Password) & "`"
                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                    If rc <> 0 Then
                        aRV.ErrorCode = "3"
                        aRV.ErrorDesc = "Invalid Login"
                        aRV.Success = False
                    Else
                        AlnoVioCmd = "checkrights~system=so,option=so0105"
                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                        If rc <> 0 Then
                            aRV.ErrorCode = "4"
                            aRV.ErrorDesc = "Permission Denied"
                            aRV.Success = False
                        Else

                            ' CurrentStatus is kept raw because it is only compared with each
                            ' order's status. NewStatus goes through DPCommandText because it is
                            ' written into the update command.
                            If String.IsNullOrEmpty(aRequest.CurrentStatus) = True Then
                                CurrentStatus = ""
                            Else
                                CurrentStatus = aRequest.CurrentStatus
                            End If
                            If String.IsNullOrEmpty(aRequest.NewStatus) = True Then
                                NewStatus = ""
                            Else
                                NewStatus = DPLib.DPCommandText(aRequest.NewStatus)
                            End If

                            If CurrentStatus.Length = 0 Or NewStatus.Length = 0 Then
                                aRV.ErrorCode = "2"
                                aRV.ErrorDesc = "CurrentStatus or NewStatus Not Specified"
                                aRV.Success = False
                            Else

                                'Second connection for customer and line lookups
                                Dim rc1 As Int32 = DPComm1.DPConnect("", "", "", "")
                                ' rc1 from this login is overwritten by the first customer read,
                                ' so only the per-order results on DPComm1 affect the list. A
                                ' customer read that fails leaves the order's own ship-to values
                                ' in place.
                                If rc1 = 0 Then
                                    AlnoVioCmd = "login~username=`" & DPLib.DPCommandText(aRequest.Username) & "`,password=`" & DPLib.DPCommandText(aRequest.Password) & "`"
                                    rc1 = DPComm1.DPSendMessage(AlnoVioCmd)
                                End If

                                'Get a list of orders that match the criteria

                                AlnoVioCmd = "getrec~filetype=so01,begkey=#f,endkey=#l,fields=(num,cnum,cname,status,type,"
                                AlnoVioCmd = AlnoVioCmd & "email,sname,saddr1,saddr2,saddr3,saddr4,scity,sstate,szip,scntry,scac)"
                                ' The range #f to #l covers the whole so01 file. The While loop
                                ' reads one order per iteration and ends on the first nonzero
                                ' return.
                                rc = DPComm.DPSendMessage(AlnoVioCmd)
                                While rc = 0

                                    ' Result positions follow the fields list above: num, cnum,
                                    ' cname, status, type, email, the ship name, four address
                                    ' lines, city, state, zip, country, and scac as 16.
                                    SONumber = DPComm.DPGetResult(1)
                                    CustNumber = DPComm.DPGetResult(2)
                                    SOCompany = DPComm.DPGetResult(3)
                                    OrderStatus = DPComm.DPGetResult(4)
                                    SOType = DPComm.DPGetResult(5)
                                    SOShipEmail = DPComm.DPGetResult(6)

                                    SOShipName = DPComm.DPGetResult(7)
                                    SOShipAddr1 = DPComm.DPGetResult(8)
                                    SOShipAddr2 = DPComm.DPGetResult(9)
                                    SOShipAddr3 = DPComm.DPGetResult(10)
                                    SOShipAddr4 = DPComm.DPGetResult(11)
                                    SOShipCity = DPComm.DPGetResult(12)
                                    SOShipState = DPComm.DPGetResult(13)
                                    SOShipZip = DPComm.DPGetResult(14)
                                    SOShipCountry = DPComm.DPGetResult(15)
                                    SOCode = DPComm.DPGetResult(16)

                                    ' Only order types 1 through 4 are considered. CInt throws on
                                    ' a non-numeric type, and And evaluates both comparisons.
                                    If CInt(SOType) > 0 And CInt(SOType) < 5 Then
                                        ' vbTextCompare makes the match case-insensitive, so a
                                        ' status of packed matches a CurrentStatus of PACKED.
                                        If StrComp(OrderStatus, CurrentStatus, vbTextCompare) = 0 Then

                                            'SO is the right status.  If the order is an invoice, credit memo, debit memo, or finance charge
                                            'and the order status equals the current status, get the customer address for bill to and/or
                                            'ship to and the attn and email address for the bill to.

                                            CustomerPhone = ""
                                            CustomerFax = ""
                                            CustomerContact = ""
                                            ' Phone, fax and contact are reset first, so a failed
                                            ' read for this order cannot carry values over from
                                            ' the previous order.
                                            AlnoVioCmd = "getrec~filetype=ar01,key=`" & CustNumber & "`,fields=(addr1[1],addr2[1],addr3[1],addr4[1],city[1],"
                                            AlnoVioCmd = AlnoVioCmd & "state[1],zip[1],cntry[1],phone,fax,contact)"
                                            rc1 = DPComm1.DPSendMessage(AlnoVioCmd)
                                            If rc1 = 0 Then

                                                'Customer Record Found

                                                CustomerAddress1 = DPComm1.DPGetResult(1)
                                                CustomerAddress2 = DPComm1.DPGetResult(2)
                                                CustomerAddress3 = DPComm1.DPGetResult(3)
                                                CustomerAddress4 = DPComm1.DPGetResult(4)
                                                CustomerCity = DPComm1.DPGetResult(5)
                                                CustomerState = DPComm1.DPGetResult(6)
                                                CustomerZip = DPComm1.DPGetResult(7)
                                                CustomerCountry = DPComm1.DPGetResult(8)
                                                CustomerPhone = DPComm1.DPGetResult(9)
                                                CustomerFax = DPComm1.DPGetResult(10)
                                                CustomerContact = DPComm1.DPGetResult(11)

                                                ' A ship name that is empty, or the word Same in any
                                                ' case, is replaced by the order's company name.
                                                If Len(SOShipName) = 0 Or StrComp(SOShipName, "Same", vbTextCompare) = 0 Then
                                                    SOShipName = SOCompany
                                                End If

                                                ' When the first ship address line is empty or Same,
                                                ' every address line plus the city, state, zip and
                                                ' country are taken from the customer's billing
                                                ' address, not just the first line.
                                                If Len(SOShipAddr1) = 0 Or StrComp(SOShipAddr1, "Same", vbTextCompare) = 0 Then
                                                    SOShipAddr1 = CustomerAddress1
                                                    SOShipAddr2 = CustomerAddress2
                                                    SOShipAddr3 = CustomerAddress3
                                                    SOShipAddr4 = CustomerAddress4
                                                    SOShipCity = CustomerCity
                                                    SOShipState = CustomerState
                                                    SOShipZip = CustomerZip
                                                    SOShipCountry = CustomerCountry
                                                End If

                                            End If

                                            'Get Weight
                                            WeightAccum = 0

                                            ' The so02 range keyed on the order number walks that
                                            ' order's lines.
                                            AlnoVioCmd = "getrec~filetype=so02,begkey=(`" & SONumber & "`,#f),"
                                            AlnoVioCmd = AlnoVioCmd & "endkey=(`" & SONumber & "`,#l),"
                                            AlnoVioCmd = AlnoVioCmd & "fields=(qtyord,qtyshp,weight)"
                                            rc1 = DPComm1.DPSendMessage(AlnoVioCmd)

                                            While rc1 = 0

                                                LineQty = DPComm1.DPGetResult(1)
                                                LineShipped = DPComm1.DPGetResult(2)
                                                ItemWeight = DPComm1.DPGetResult(3)
                                                ' Weight counts only unshipped quantity: 10 ordered,
                                                ' 4 shipped and 2.5 per unit add 15 to the total. A
                                                ' line with more shipped than ordered gives a
                                                ' negative difference and lowers the total.
                                                LineUnshipped = CDbl(LineQty) - CDbl(LineShipped)

                                                WeightAccum = WeightAccum + (LineUnshipped * CDbl(ItemWeight))

                                                ' WeightAccum is reset to 0 before each order's
                                                ' loop, so the total never carries over between
                                                ' orders.
                                                rc1 = DPComm1.DPSendMessage("getrec~next")
                                            End While

                                            'Get the Order

                                            Dim OneItem As New OrderList
                                            ' The list entry uses the ship-to values as resolved
                                            ' above, the customer's phone and contact from the
                                            ' billing record, and the email from the order.
                                            OneItem.CustomerNumber = CustNumber
                                            OneItem.CustomerName = SOCompany
                                            OneItem.Address1 = SOShipAddr1
                                            OneItem.Address2 = SOShipAddr2
                                            OneItem.City = SOShipCity
                                            OneItem.State = SOShipState
                                            OneItem.ZipCode = SOShipZip
                                            OneItem.Country = SOShipCountry
                                            OneItem.Phone = CustomerPhone
                                            OneItem.Weight = CStr(WeightAccum)
                                            OneItem.OrderNumber = SONumber
                                            OneItem.AttentionTo = CustomerContact
                                            OneItem.EmailAddress = SOShipEmail
                                            SOOrderList.Add(OneItem)

                                            ' The order moves to NewStatus right after it is
                                            ' listed, on the second connection. The result is
                                            ' ignored, so an order can appear in the list even if
                                            ' its status update was refused.
                                            DPComm1.DPSendMessage("updrec~filetype=so01,key=`" & SONumber & "`,fields=(status),data=(`" & NewStatus & "`),op=commit")

                                        End If
                                    End If

                                    ' Advances the outer scan on the first connection after every
                                    ' order, matched or not.
                                    rc = DPComm.DPSendMessage("getrec~next")
                                End While
                                DPComm1.DPDisconnect()

                                aRV.Success = True
                                ' An empty match set serializes to [], with Success still True.
                                aRV.OrderList = JsonConvert.SerializeObject(SOOrderList)

                            End If

                        End If

                    End If

                    DPComm.DPDisconnect()
                Else
                    aRV.ErrorCode = "3"
                    aRV.ErrorDesc = "Cannot Connect"
                    aRV.Success = False

                End If

            End If

        End If

        Return aRV

    End Function

    ''' <summary>
    ''' Records shipments for a list of orders given as JSON. For each entry, one committed command
    ''' updates the order's ship date, package count, carrier, tracking number and status. If that
    ''' update succeeded, each step whose flag is Y then runs: adding three description lines to the
    ''' order, writing a shipment note, and overwriting the freight amount. Failures after the list
    ''' is parsed are not reported, and Success ends True once the loop finishes.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateOrderShipments(aRequest As OrderShipmentRequest) As OrderShipmentResponse

        Dim aRV As New OrderShipmentResponse
        Dim DPComm As New DPComm

        Dim SOCarrier As String = ""
        Dim TrackDetailYN As String = ""
        Dim TrackNoteYN As String = ""
        Dim UpdateFreightYN As String = ""

        Dim ShipmentList As String = ""

        Dim SONumber, TrackingNumber, ShipMethod, NumberPackages, Weight As String

        Dim FreightAmt As String = ""

        Dim LineNumber As Integer

        SONumber = ""
        TrackingNumber = ""
        ' These initial values are replaced by each entry's JSON fields before use.
        ShipMethod = "CC"
        NumberPackages = ""
        Weight = ""

        aRV.Success = True

        'Check Login
        If String.IsNullOrEmpty(aRequest.Username) = True Or String.IsNullOrEmpty(aRequest.Password) = True Then
            aRV.ErrorCode = "1"
            aRV.ErrorDesc = "Login Not Specified"
            aRV.Success = False
        End If

        If aRV.Success = True Then

            If aRV.Success = True Then

                'Login
                Dim rc As Integer = DPComm.DPConnect("", "", "", "")
                If rc = 0 Then

                    Dim AlnoVioCmd As String = "login~username=`" & DPLib.DPCommandText(aRequest.Username) & "`,password=`" & DPLib.DPCommandText(aRequest.Password) & "`"
                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                    If rc <> 0 Then
                        aRV.ErrorCode = "3"
                        aRV.ErrorDesc = "Invalid Login"
                        aRV.Success = False
                    Else
                        AlnoVioCmd = "checkrights~system=so,option=so0105"
                        rc = DPComm.DPSendMessage(AlnoVioCmd)
                        If rc <> 0 Then
                            aRV.ErrorCode = "4"
                            aRV.ErrorDesc = "Permission Denied"
                            aRV.Success = False
                        Else

                            If String.IsNullOrEmpty(aRequest.CarrierCode) = True Then
                                SOCarrier = ""
                            Else
                                SOCarrier = DPLib.DPCommandText(aRequest.CarrierCode)
                            End If
                            ' Each Y/N flag defaults to N when missing. The later tests compare
                            ' with Y ignoring case, so y also enables the step and any other text
                            ' disables it.
                            If String.IsNullOrEmpty(aRequest.AddTrackingDetailYN) = True Then
                                TrackDetailYN = "N"
                            Else
                                TrackDetailYN = aRequest.AddTrackingDetailYN
                            End If

                            If String.IsNullOrEmpty(aRequest.AddTrackingNoteYN) = True Then
                                TrackNoteYN = "N"
                            Else
                                TrackNoteYN = aRequest.AddTrackingNoteYN
                            End If

                            If String.IsNullOrEmpty(aRequest.UpdateFreightChargeYN) = True Then
                                UpdateFreightYN = "N"
                            Else
                                UpdateFreightYN = aRequest.UpdateFreightChargeYN
                            End If

                            If String.IsNullOrEmpty(aRequest.OrderShipmentList) = True Then
                                ShipmentList = ""
                            Else
                                ShipmentList = aRequest.OrderShipmentList
                            End If

                            ' Only an empty list is rejected, with code 2.
                            If ShipmentList.Length = 0 Then
                                aRV.ErrorCode = "2"
                                aRV.ErrorDesc = "Order Shipment List Empty"
                                aRV.Success = False
                            Else

                                ' Malformed JSON, or JSON that is not an array, throws here. Each
                                ' element's fields come through GetJSONResult, so missing
                                ' properties become empty strings.
                                Dim oArray As ArrayList = JsonConvert.DeserializeObject(Of ArrayList)(ShipmentList)
                                For Each xShipmentData As Object In oArray

                                    SONumber = GetJSONResult(xShipmentData.ToString, "OrderNumber")
                                    TrackingNumber = GetJSONResult(xShipmentData.ToString, "TrackingNumber")
                                    ShipMethod = GetJSONResult(xShipmentData.ToString, "ShipMethod")
                                    FreightAmt = GetJSONResult(xShipmentData.ToString, "FreightAmount")
                                    Weight = GetJSONResult(xShipmentData.ToString, "Weight")
                                    NumberPackages = GetJSONResult(xShipmentData.ToString, "NumberPackages")

                                    ' Fields and data pair by position: ldate gets the current
                                    ' date from DPLib, packages the entry's package count, scac
                                    ' the request's carrier code, pronum the tracking number, and
                                    ' status a fixed literal. A nonzero return skips the optional
                                    ' steps for this entry without reporting any error.
                                    AlnoVioCmd = "updrec~filetype=so01,key=`" & SONumber & "`,fields=(ldate,packages,scac,pronum,status),data=(`"
                                    AlnoVioCmd = AlnoVioCmd & DPLib.DPCurrentDate() & "`,`" & NumberPackages & "`,`"
                                    AlnoVioCmd = AlnoVioCmd & SOCarrier & "`,`" & TrackingNumber & "`,`" & "Shipped FedEx`),op=commit"
                                    rc = DPComm.DPSendMessage(AlnoVioCmd)
                                    If rc = 0 Then

                                        If StrComp(TrackDetailYN, "Y", vbTextCompare) = 0 Then

                                            'What is the highest line number?
                                            LineNumber = 0
                                            ' LineNumber ends as the linenum of the last record
                                            ' the range returns, which is taken as the highest.
                                            ' With no lines it stays 0, so the new lines start at
                                            ' 1.
                                            AlnoVioCmd = "getrec~filetype=so02,begkey=(`" & SONumber & "`,#f),"
                                            AlnoVioCmd = AlnoVioCmd & "endkey=(`" & SONumber & "`,#l),"
                                            AlnoVioCmd = AlnoVioCmd & "fields=(linenum)"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)
                                            While rc = 0
                                                LineNumber = CInt(DPComm.DPGetResult(1))
                                                rc = DPComm.DPSendMessage("getrec~next")
                                            End While
                                            LineNumber = LineNumber + 1

                                            ' Each added line is its own committed addrec with
                                            ' sales code . and a text description. Results are
                                            ' ignored, so a refused line does not stop the next
                                            ' one.
                                            AlnoVioCmd = "addrec~filetype=so02,fields=(sonum,linenum,sc,desc),data=(`" & SONumber & "`,`"
                                            AlnoVioCmd = AlnoVioCmd & LineNumber & "`,.,`"
                                            AlnoVioCmd = AlnoVioCmd & "Shipped Via " & SOCarrier & " " & ShipMethod & "`),op=commit"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)

                                            LineNumber = LineNumber + 1

                                            AlnoVioCmd = "addrec~filetype=so02,fields=(sonum,linenum,sc,desc),data=(`" & SONumber & "`,`"
                                            AlnoVioCmd = AlnoVioCmd & LineNumber & "`,.,`"
                                            AlnoVioCmd = AlnoVioCmd & "Tracking #: " & TrackingNumber & "`),op=commit"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)

                                            LineNumber = LineNumber + 1

                                            AlnoVioCmd = "addrec~filetype=so02,fields=(sonum,linenum,sc,desc),data=(`" & SONumber & "`,`"
                                            AlnoVioCmd = AlnoVioCmd & LineNumber & "`,.,`"
                                            AlnoVioCmd = AlnoVioCmd & "Shipped on " & DPLib.DPFormatDate(DPLib.DPCurrentDate()) & "`),op=commit"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)

                                        End If

                                        ' The note is built as one addrec naming the note file,
                                        ' the order and a fixed user, then addrec commands that
                                        ' set note[1] to note[4], then addrec~op=commit. The steps
                                        ' depend on that order on one connection, and none of
                                        ' their results are checked.
                                        If StrComp(TrackNoteYN, "Y", vbTextCompare) = 0 Then

                                            AlnoVioCmd = "addrec~filetype=note,fields=(filetype,account,user,date,time,title)"
                                            AlnoVioCmd = AlnoVioCmd & ",data=(so01,`" & SONumber & "`,`"
                                            AlnoVioCmd = AlnoVioCmd & "FedEx" & "`,"
                                            AlnoVioCmd = AlnoVioCmd & DPLib.DPCurrentDate() & ","
                                            AlnoVioCmd = AlnoVioCmd & DPLib.DPCurrentTime()
                                            AlnoVioCmd = AlnoVioCmd & ",`" & "FedEx Shipment`)"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)

                                            ' The ship method appears both in this first note line
                                            ' and on its own in note[3].
                                            AlnoVioCmd = "addrec~fields=(note[1]),data=(`" & "Shipped Via FedEx " & ShipMethod & " on " & DPLib.DPFormatDate(DPLib.DPCurrentDate()) & "`)"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)

                                            AlnoVioCmd = "addrec~fields=(note[2]),data=(`" & "Tracking #: " & TrackingNumber & "`)"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)

                                            AlnoVioCmd = "addrec~fields=(note[3]),data=(`" & ShipMethod & "`)"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)

                                            ' Weight is sent as given in the JSON, labeled in
                                            ' pounds.
                                            AlnoVioCmd = "addrec~fields=(note[4]),data=(`Weight: " & Weight & " lbs`)"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)

                                            AlnoVioCmd = "addrec~op=commit"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)

                                        End If

                                        ' The entry's freight amount replaces framt through its
                                        ' own committed update; an empty FreightAmount is written
                                        ' as an empty value.
                                        If StrComp(UpdateFreightYN, "Y", vbTextCompare) = 0 Then

                                            AlnoVioCmd = "updrec~filetype=so01,key=`" & SONumber & "`,fields=(framt),"

                                            AlnoVioCmd = AlnoVioCmd & "data=(`" & FreightAmt & "`),op=commit"
                                            rc = DPComm.DPSendMessage(AlnoVioCmd)

                                        End If

                                    End If

                                Next

                                ' Set regardless of how individual entries fared, so a True
                                ' response only means the list was parsed and walked.
                                aRV.Success = True

                            End If

                        End If

                    End If

                    DPComm.DPDisconnect()
                Else
                    aRV.ErrorCode = "3"
                    aRV.ErrorDesc = "Cannot Connect"
                    aRV.Success = False

                End If

            End If

        End If

        Return aRV

    End Function

    ''' <summary>
    ''' Reads one property from a JSON object's text and returns it through DPLib.DPCommandText. The
    ''' text is deserialized into a string-keyed dictionary on each call, so a caller reading seven
    ''' fields parses the same element seven times. A missing property, a null object or any error
    ''' raised by DPCommandText returns an empty string.
    ''' </summary>
    Function GetJSONResult(ByVal ResultStr As String, ByVal ResultField As String) As String

        ' Deserialization sits outside the Try. Text that is not a JSON object, such as a bare
        ' number or string element from the caller's array, therefore throws to the web method
        ' rather than returning an empty string.
        Dim dic As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(ResultStr)

        Try
            ' The indexer throws KeyNotFoundException for an absent property, and the Catch turns
            ' that into an empty string. Names are matched by the dictionary's default comparer,
            ' so they are case-sensitive: Quantity matches but quantity does not.
            Return DPLib.DPCommandText(dic(ResultField))
        Catch ex As Exception
            ' Every failure path returns an empty string, so callers cannot tell a missing
            ' property from one whose value was empty.
            Return ""
        End Try

    End Function

End Class
