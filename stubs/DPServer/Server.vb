' Stand-in for the ERP server that DPComm talks to; not the real server.
' It serves the commands that the project's code sends, on tables held in memory
' and loaded from a JSON data file (DPServerData.json beside it by default).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json

Public Class UserInfo
    Public Property Name() As String
    Public Property Password() As String
    Public Property Rights() As List(Of String)
End Class

Public Class DataFile
    Public Property Users() As List(Of UserInfo)
    Public Property Keys() As Dictionary(Of String, Dictionary(Of String, List(Of String)))
    Public Property NewOrderStatus() As String
    Public Property NewRecord() As Dictionary(Of String, Dictionary(Of String, String))
    Public Property Tables() As Dictionary(Of String, List(Of Dictionary(Of String, String)))
End Class

Partial Public Class Server
    Private ReadOnly Data As DataFile
    Private Listener As TcpListener
    Private LastAuth As Integer = 0

    Public Sub New(ByVal DataPath As String)
        Data = JsonConvert.DeserializeObject(Of DataFile)(File.ReadAllText(DataPath))
        For Each Name As String In Data.Tables.Keys.ToList()
            Data.Tables(Name) = Data.Tables(Name).Select(Function(r) New Dictionary(Of String, String)(r, StringComparer.OrdinalIgnoreCase)).ToList()
        Next
    End Sub

    Public Sub Start(ByVal Port As Integer)
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        Listener.Start()
        Dim AcceptThread As New Thread(AddressOf AcceptLoop)
        AcceptThread.IsBackground = True
        AcceptThread.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim Client As TcpClient = Listener.AcceptTcpClient()
                Dim ClientThread As New Thread(Sub() Serve(Client))
                ClientThread.IsBackground = True
                ClientThread.Start()
            Loop
        Catch ex As SocketException
            ' the listener was stopped
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(ByVal Client As TcpClient)
        Dim Conn As New Connection
        Using Client
            Dim Stream As NetworkStream = Client.GetStream()
            Try
                Do
                    Dim Head As String = ReadText(Stream, 5)
                    If Head Is Nothing Then Exit Do
                    Dim Message As String = ReadText(Stream, CInt(Head.Substring(1)))
                    If Message Is Nothing Then Exit Do
                    Console.WriteLine("<- " & Message)
                    Dim Reply As String
                    SyncLock Data
                        Try
                            Reply = Execute(Conn, Message)
                        Catch ex As Exception
                            Reply = Fail(ex.Message)
                        End Try
                    End SyncLock
                    Console.WriteLine("-> " & Reply)
                    Dim Bytes As Byte() = Encoding.ASCII.GetBytes(If(Reply.StartsWith("0"), "0", "1") & Reply.Length.ToString("D4") & Reply)
                    Stream.Write(Bytes, 0, Bytes.Length)
                    If Conn.Closed Then Exit Do
                Loop
            Catch ex As Exception
                ' the client went away, or sent what is not a message: drop the connection
            End Try
        End Using
    End Sub

    Private Shared Function ReadText(ByVal Stream As NetworkStream, ByVal Count As Integer) As String
        Dim Buffer(Count - 1) As Byte
        Dim Done As Integer = 0
        Do While Done < Count
            Dim n As Integer = Stream.Read(Buffer, Done, Count - Done)
            If n = 0 Then Return Nothing
            Done += n
        Loop
        Return Encoding.ASCII.GetString(Buffer)
    End Function

    ' What belongs to one connection: its login, set date, open range, record being added and posting.
    Private Class Connection
        Public User As UserInfo
        Public SetDate As String = ""
        Public Closed As Boolean
        Public Range As List(Of Dictionary(Of String, String))
        Public RangeIndex As Integer
        Public RangeFields As List(Of String)
        Public NewTable As String
        Public NewRec As Dictionary(Of String, String)
        Public PostVerb As String
        Public PostHeader As List(Of String)
        Public PostDetails As New List(Of List(Of String))
    End Class

#Region "Messages"
    ' Parses "name=value,..." where a value is `quoted`, a (list) or a bare token.
    Private Shared Function ParseArgs(ByVal Text As String) As Dictionary(Of String, Object)
        Dim Args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim i As Integer = 0
        Do While i < Text.Length
            Dim NameEnd As Integer = Text.IndexOfAny({"="c, ","c}, i)
            If NameEnd < 0 Then NameEnd = Text.Length
            Dim Name As String = Text.Substring(i, NameEnd - i).Trim()
            i = NameEnd
            If i < Text.Length AndAlso Text(i) = "="c Then
                i += 1
                If i < Text.Length AndAlso Text(i) = "("c Then
                    Dim Items As New List(Of String)
                    i += 1
                    Do
                        Items.Add(ReadItem(Text, i, ",)"))
                        If i >= Text.Length OrElse Text(i) = ")"c Then Exit Do
                        i += 1
                    Loop
                    i += 1
                    Args(Name) = Items
                Else
                    Args(Name) = ReadItem(Text, i, ",")
                End If
            Else
                Args(Name) = ""
            End If
            i += 1
        Loop
        Return Args
    End Function

    Private Shared Function ReadItem(ByVal Text As String, ByRef i As Integer, ByVal Stops As String) As String
        If i < Text.Length AndAlso Text(i) = "`"c Then
            Dim Close As Integer = Text.IndexOf("`"c, i + 1)
            If Close < 0 Then Close = Text.Length
            Dim Quoted As String = Text.Substring(i + 1, Close - i - 1)
            i = Close + 1
            Return Quoted
        End If
        Dim ItemEnd As Integer = Text.IndexOfAny(Stops.ToCharArray(), i)
        If ItemEnd < 0 Then ItemEnd = Text.Length
        Dim Bare As String = Text.Substring(i, ItemEnd - i)
        i = ItemEnd
        Return Bare
    End Function

    Private Shared Function Arg(ByVal Args As Dictionary(Of String, Object), ByVal Name As String) As String
        If Not Args.ContainsKey(Name) Then Return ""
        Return CStr(Args(Name))
    End Function

    Private Shared Function ListArg(ByVal Args As Dictionary(Of String, Object), ByVal Name As String) As List(Of String)
        If Not Args.ContainsKey(Name) Then Return New List(Of String)
        If TypeOf Args(Name) Is List(Of String) Then Return DirectCast(Args(Name), List(Of String))
        Return New List(Of String) From {CStr(Args(Name))}
    End Function

    Private Shared Function Fail(ByVal Reason As String) As String
        Return "1~" & Reason
    End Function

    Private Function Execute(ByVal Conn As Connection, ByVal Message As String) As String
        Dim Parts As String() = Message.Split({"~"c}, 2)
        Dim Verb As String = Parts(0).Trim().ToLowerInvariant()
        Dim Args As Dictionary(Of String, Object) = ParseArgs(If(Parts.Length > 1, Parts(1), ""))
        Select Case Verb
            Case "set"
                If Arg(Args, "date").Length > 0 Then Conn.SetDate = Arg(Args, "date")
                Return "0"
            Case "login"
                Conn.User = Data.Users.FirstOrDefault(Function(u) String.Equals(u.Name, Arg(Args, "username"), StringComparison.OrdinalIgnoreCase) AndAlso u.Password = Arg(Args, "password"))
                Return If(Conn.User Is Nothing, Fail("Invalid login"), "0")
            Case "discon"
                Conn.Closed = True
                Return "0"
        End Select
        If Conn.User Is Nothing Then Return Fail("Not logged in")
        Select Case Verb
            Case "checkrights"
                Return If(Conn.User.Rights.Contains(Arg(Args, "option"), StringComparer.OrdinalIgnoreCase), "0", Fail("No rights"))
            Case "getrec"
                Return GetRec(Conn, Args)
            Case "updrec"
                Dim Rec As Dictionary(Of String, String) = FindRecord(Arg(Args, "filetype"), Arg(Args, "keyno"), ListArg(Args, "key"))
                If Rec Is Nothing Then Return Fail("Record not found")
                SetFields(Rec, ListArg(Args, "fields"), ListArg(Args, "data"))
                Return "0"
            Case "addrec"
                Return AddRec(Conn, Args)
            Case "getprice"
                Dim Item As Dictionary(Of String, String) = FindRecord("im01", "1", ListArg(Args, "itemno"))
                Dim Cust As Dictionary(Of String, String) = FindRecord("ar01", "1", ListArg(Args, "custno"))
                If Item Is Nothing Or Cust Is Nothing Then Return Fail("Item or customer not found")
                Return "0~" & FieldOf(Item, "price[" & FieldOf(Cust, "price") & "]")
            Case "postar", "postso", "payar"
                Return Post(Conn, Verb, Args)
            Case "postdep"
                Dim Order As Dictionary(Of String, String) = FindRecord("so01", "1", ListArg(Args, "orderno"))
                If Order Is Nothing Then Return Fail("Order not found")
                Order("deposit") = CStr(Math.Round(Num(FieldOf(Order, "deposit")) + Num(Arg(Args, "amt")), 2))
                Return "0"
        End Select
        Return Fail("Unknown command")
    End Function
#End Region

#Region "Records"
    Private Function Table(ByVal FileType As String) As List(Of Dictionary(Of String, String))
        Dim Name As String = FileType.ToLowerInvariant()
        If Not Data.Tables.ContainsKey(Name) Then Data.Tables(Name) = New List(Of Dictionary(Of String, String))
        Return Data.Tables(Name)
    End Function

    Private Function KeyFields(ByVal FileType As String, ByVal KeyNo As String) As List(Of String)
        If KeyNo.Length = 0 Then KeyNo = "1"
        Return Data.Keys(FileType.ToLowerInvariant())(KeyNo)
    End Function

    Private Shared Function FieldOf(ByVal Rec As Dictionary(Of String, String), ByVal Field As String) As String
        Dim Value As String = Nothing
        If Rec.TryGetValue(Field, Value) Then Return Value
        Return ""
    End Function

    Private Shared Function Num(ByVal Text As String) As Double
        If IsNumeric(Text) Then Return CDbl(Text)
        Return 0
    End Function

    ' Compares one key part: #f is lowest, #l highest, numbers as numbers, else text.
    Private Shared Function ComparePart(ByVal Value As String, ByVal Bound As String) As Integer
        If Bound = "#f" Then Return 1
        If Bound = "#l" Then Return -1
        If IsNumeric(Value) And IsNumeric(Bound) Then Return CDbl(Value).CompareTo(CDbl(Bound))
        Return String.Compare(Value, Bound, StringComparison.OrdinalIgnoreCase)
    End Function

    ' Compares a record's key with the given parts (only as many parts as are given).
    Private Shared Function CompareKey(ByVal Rec As Dictionary(Of String, String), ByVal Fields As List(Of String), ByVal Key As List(Of String)) As Integer
        For p As Integer = 0 To Math.Min(Fields.Count, Key.Count) - 1
            Dim c As Integer = ComparePart(FieldOf(Rec, Fields(p)), Key(p))
            If c <> 0 Then Return c
        Next
        Return 0
    End Function

    Private Function FindRecord(ByVal FileType As String, ByVal KeyNo As String, ByVal Key As List(Of String)) As Dictionary(Of String, String)
        Dim Fields As List(Of String) = KeyFields(FileType, KeyNo)
        If Key.All(Function(k) k.Length = 0) Then Return Nothing ' a blank key finds no record
        Return Table(FileType).FirstOrDefault(Function(r) CompareKey(r, Fields, Key) = 0)
    End Function

    Private Shared Sub SetFields(ByVal Rec As Dictionary(Of String, String), ByVal Fields As List(Of String), ByVal Values As List(Of String))
        For f As Integer = 0 To Math.Min(Fields.Count, Values.Count) - 1
            Rec(Fields(f)) = Values(f)
        Next
    End Sub

    Private Shared Function Answer(ByVal Rec As Dictionary(Of String, String), ByVal Fields As List(Of String)) As String
        Return "0~" & String.Join("~", Fields.Select(Function(f) FieldOf(Rec, f)))
    End Function

    Private Function GetRec(ByVal Conn As Connection, ByVal Args As Dictionary(Of String, Object)) As String
        If Args.ContainsKey("stop") Then
            Conn.Range = Nothing
            Return "0"
        End If
        If Args.ContainsKey("next") Then
            If Conn.Range Is Nothing OrElse Conn.RangeIndex + 1 >= Conn.Range.Count Then
                Conn.Range = Nothing
                Return Fail("End of range")
            End If
            Conn.RangeIndex += 1
            Return Answer(Conn.Range(Conn.RangeIndex), Conn.RangeFields)
        End If
        Dim FileType As String = Arg(Args, "filetype")
        Dim Fields As List(Of String) = ListArg(Args, "fields")
        If Args.ContainsKey("key") Then
            Dim Rec As Dictionary(Of String, String) = FindRecord(FileType, Arg(Args, "keyno"), ListArg(Args, "key"))
            If Rec Is Nothing Then Return Fail("Record not found")
            Return Answer(Rec, Fields)
        End If
        Dim KeyParts As List(Of String) = KeyFields(FileType, Arg(Args, "keyno"))
        Dim BegKey As List(Of String) = ListArg(Args, "begkey")
        Dim EndKey As List(Of String) = ListArg(Args, "endkey")
        Dim Found As List(Of Dictionary(Of String, String)) = Table(FileType).Where(Function(r) CompareKey(r, KeyParts, BegKey) >= 0 AndAlso CompareKey(r, KeyParts, EndKey) <= 0).ToList()
        Found.Sort(Function(a, b) CompareKey(a, KeyParts, KeyParts.Select(Function(f) FieldOf(b, f)).ToList()))
        If Found.Count = 0 Then
            Conn.Range = Nothing
            Return Fail("No records in range")
        End If
        Conn.Range = Found
        Conn.RangeIndex = 0
        Conn.RangeFields = Fields
        Return Answer(Found(0), Fields)
    End Function

    ' A new record holds the data file's starting values for its filetype.
    Private Function NewRecord(ByVal FileType As String) As Dictionary(Of String, String)
        Dim Rec As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim Defaults As Dictionary(Of String, String) = Nothing
        If Data.NewRecord.TryGetValue(FileType.ToLowerInvariant(), Defaults) Then
            SetFields(Rec, Defaults.Keys.ToList(), Defaults.Values.ToList())
        End If
        Return Rec
    End Function

    Private Function AddRec(ByVal Conn As Connection, ByVal Args As Dictionary(Of String, Object)) As String
        If Args.ContainsKey("filetype") Then
            Conn.NewTable = Arg(Args, "filetype")
            Conn.NewRec = NewRecord(Conn.NewTable)
        End If
        If Conn.NewRec Is Nothing Then Return Fail("No record being added")
        SetFields(Conn.NewRec, ListArg(Args, "fields"), ListArg(Args, "data"))
        If Arg(Args, "op").ToLowerInvariant() = "commit" Then
            Table(Conn.NewTable).Add(Conn.NewRec)
            Conn.NewRec = Nothing
        End If
        Return "0"
    End Function
#End Region

End Class
