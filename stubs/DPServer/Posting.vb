' Stand-in for the ERP server that DPComm talks to; not the real server.
' The posting transactions: postar (AR invoice), postso (sales order) and payar (AR payment).

Partial Public Class Server

    Private Function Post(ByVal Conn As Connection, ByVal Verb As String, ByVal Args As Dictionary(Of String, Object)) As String
        If Arg(Args, "op").ToLowerInvariant() = "add" Then
            If Arg(Args, "rectype").ToLowerInvariant() = "header" Then
                Conn.PostVerb = Verb
                Conn.PostHeader = ListArg(Args, "data")
                Conn.PostDetails = New List(Of List(Of String))
            ElseIf Conn.PostHeader Is Nothing OrElse Conn.PostVerb <> Verb Then
                Return Fail("No header")
            Else
                Dim Detail As List(Of String) = ListArg(Args, "data")
                ' an invoice or order line's quantity and amount, where given, must be numbers
                If Verb <> "payar" AndAlso {Detail(4), Detail(8)}.Any(Function(v) v.Length > 0 AndAlso Not IsNumeric(v)) Then Return Fail("Quantity or amount is not a number")
                Conn.PostDetails.Add(Detail)
            End If
            Return "0"
        End If
        If Arg(Args, "op").ToLowerInvariant() <> "commit" OrElse Conn.PostHeader Is Nothing OrElse Conn.PostVerb <> Verb Then Return Fail("Nothing to commit")
        Dim Header As List(Of String) = Conn.PostHeader
        Conn.PostHeader = Nothing
        Dim Cust As Dictionary(Of String, String) = FindRecord("ar01", "1", New List(Of String) From {Header(1)})
        If Cust Is Nothing Then Return Fail("Customer not found")
        Select Case Verb
            Case "postar"
                Return CommitInvoice(Conn, Cust, Header, Conn.PostDetails)
            Case "postso"
                Return CommitOrder(Cust, Header, Conn.PostDetails)
            Case Else
                Return CommitPayment(Cust, Header, Conn.PostDetails)
        End Select
    End Function

    Private Function NextNumber(ByVal FileType As String, ByVal Field As String) As String
        Return CStr(Table(FileType).Select(Function(r) Num(FieldOf(r, Field))).DefaultIfEmpty(0).Max() + 1)
    End Function

    ' Header: type, customer, date, invoice number, PO, description, ship-to (9), tax code, discount,
    ' salesman, -, ship via, terms, freight, ...; detail: code, item, description, taxable, quantity,
    ' unit, -, unit price, amount, -.
    Private Function CommitInvoice(ByVal Conn As Connection, ByVal Cust As Dictionary(Of String, String), ByVal Header As List(Of String), ByVal Details As List(Of List(Of String))) As String
        Dim InvoiceNumber As String = If(Header(3).Length > 0, Header(3), NextNumber("ar02", "invnum"))
        Dim InvoiceDate As String = If(Header(2).Length > 0, Header(2), Conn.SetDate)
        Dim TaxCode As Dictionary(Of String, String) = Table("ar06").FirstOrDefault(Function(r) Header(15).Length > 0 AndAlso FieldOf(r, "num") = Header(15))
        Dim Rate As Double = If(TaxCode Is Nothing, 0, Num(FieldOf(TaxCode, "prate")))
        Dim Sales As Double = Math.Round(Details.Sum(Function(d) Num(d(8))), 2)
        Dim Tax As Double = Math.Round(Details.Where(Function(d) d(3) = "Y").Sum(Function(d) Num(d(8))) * Rate / 100, 2)
        Dim Freight As Double = Num(Header(21))
        Dim Invoice As Dictionary(Of String, String) = NewRecord("ar02")
        SetFields(Invoice, New List(Of String) From {"cnum", "invnum", "type", "date", "desc", "paidyn", "saleamt", "taxamt", "framt", "duedate", "postdate", "paidtodate"},
                  New List(Of String) From {Cust("num"), InvoiceNumber, Header(0), InvoiceDate, Header(5), "0", CStr(Sales), CStr(Tax), CStr(Freight), InvoiceDate, Conn.SetDate, "0"})
        Table("ar02").Add(Invoice)
        Cust("ageing[4]") = CStr(Math.Round(Num(FieldOf(Cust, "ageing[4]")) + Sales + Tax + Freight, 2))
        Return "0~" & InvoiceNumber
    End Function

    ' Header: order number, customer, PO, type, description, date, -, -, ship-to name, addr1, addr2,
    ' city, state, zip, country, ..., salesman (19), ..., ship via (24), freight, -, notes, e-mail;
    ' detail: code, item, description, tax, quantity, unit, discount, unit price, amount, account.
    Private Function CommitOrder(ByVal Cust As Dictionary(Of String, String), ByVal Header As List(Of String), ByVal Details As List(Of List(Of String))) As String
        Dim OrderNumber As String = If(Header(0).Length > 0, Header(0), NextNumber("so01", "num"))
        Dim Order As Dictionary(Of String, String) = NewRecord("so01")
        SetFields(Order, New List(Of String) From {"num", "cnum", "cname", "status", "type", "email", "sname", "saddr1", "saddr2", "scity", "sstate", "szip", "scntry", "slm", "scac", "framt"},
                  New List(Of String) From {OrderNumber, Cust("num"), FieldOf(Cust, "name"), Data.NewOrderStatus, Header(3), Header(28), Header(8), Header(9), Header(10),
                                            Header(11), Header(12), Header(13), Header(14), Header(19), Header(24), Header(25)})
        Table("so01").Add(Order)
        For LineNumber As Integer = 1 To Details.Count
            Dim Detail As List(Of String) = Details(LineNumber - 1)
            Dim Item As Dictionary(Of String, String) = FindRecord("im01", "1", New List(Of String) From {Detail(1)})
            Dim Line As Dictionary(Of String, String) = NewRecord("so02")
            SetFields(Line, New List(Of String) From {"sonum", "linenum", "sc", "item", "desc", "qtyord", "qtyshp", "weight"},
                      New List(Of String) From {OrderNumber, CStr(LineNumber), Detail(0), Detail(1), Detail(2), Detail(4), "0", If(Item Is Nothing, "0", FieldOf(Item, "weight"))})
            Table("so02").Add(Line)
        Next
        Return "0~" & OrderNumber
    End Function

    ' Header: type, customer, date, notes, description, amount, ...; detail: customer, invoice
    ' number, type, date, amount (the open item's key and what is paid on it).
    Private Function CommitPayment(ByVal Cust As Dictionary(Of String, String), ByVal Header As List(Of String), ByVal Details As List(Of List(Of String))) As String
        Dim KeyParts As List(Of String) = KeyFields("ar02", "1")
        Dim Items As New List(Of Dictionary(Of String, String))
        For Each Detail As List(Of String) In Details
            Dim Item As Dictionary(Of String, String) = Table("ar02").FirstOrDefault(Function(r) CompareKey(r, KeyParts, Detail.Take(4).ToList()) = 0)
            If Item Is Nothing Then Return Fail("Open item not found")
            Items.Add(Item)
        Next
        For i As Integer = 0 To Items.Count - 1
            Dim Item As Dictionary(Of String, String) = Items(i)
            Item("paidtodate") = CStr(Math.Round(Num(FieldOf(Item, "paidtodate")) + Num(Details(i)(4)), 2))
            If Num(Item("paidtodate")) >= Math.Round(Num(FieldOf(Item, "saleamt")) + Num(FieldOf(Item, "taxamt")) + Num(FieldOf(Item, "framt")), 2) Then Item("paidyn") = "1"
        Next
        Cust("ageing[4]") = CStr(Math.Round(Num(FieldOf(Cust, "ageing[4]")) - Num(Header(5)), 2))
        LastAuth += 1
        Return "0~A" & LastAuth.ToString("D6")
    End Function

End Class
