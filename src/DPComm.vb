Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Wraps one TCP connection to the server: DPConnect opens it and sends the company and date,
''' DPSendMessage does each request and reply, and the DPGet functions below only parse ResponseStr
''' as the latest send left it.
''' </summary>
Public Class DPComm
    Public objClient As New TcpClient
    Public networkStream As NetworkStream
    Public ClientConnected As Boolean = False
    ''' <summary>
    ''' Either 1 or 2, fixed by DPConnect from the sign of the port number and sent as the first
    ''' character of every message.
    ''' </summary>
    Public MessageMode As Integer
    ''' <summary>
    ''' Reply to the latest DPSendMessage, with fields separated by "~" and the result code first;
    ''' it is "-1" when the stream could not be written.
    ''' </summary>
    Public ResponseStr As String

    ''' <summary>
    ''' Empty arguments fall back to the app settings of the same meaning; returns the result code
    ''' of the company-and-date message, or -1 if the stream cannot both read and write.
    ''' </summary>
    Public Function DPConnect(ByVal HostName As String, ByVal PortNumber As String, ByVal CompanyID As String, ByVal AccountingDate As String) As Integer
        Dim iResponse As Integer
        Dim strMessage As String
        Dim _CompanyID As String
        Dim _AccountingDate As String

        Dim strHostName, strPortNumber As String

        If Len(HostName) > 0 Then
            strHostName = HostName
        Else
            strHostName = DPLib.DPVar("DPHostName")
        End If

        If Len(PortNumber) > 0 Then
            strPortNumber = PortNumber
        Else
            strPortNumber = DPLib.DPVar("DPPortNumber")
        End If

        If Len(CompanyID) > 0 Then
            _CompanyID = CompanyID
        Else
            _CompanyID = DPLib.DPVar("DPCompanyID")
        End If

        If Len(AccountingDate) > 0 Then
            _AccountingDate = AccountingDate
        Else
            _AccountingDate = DPLib.DPVar("DPAccountingDate")
        End If

        ' A negative port selects mode 2 and is made positive, so "-5000" connects to port 5000 in
        ' mode 2 while "5000" uses mode 1.
        If CInt(strPortNumber) < 0 Then
            strPortNumber = CStr(CInt(strPortNumber) * -1)
            MessageMode = 2
        Else
            MessageMode = 1
        End If

        Call objClient.Connect(strHostName, CInt(strPortNumber))

        networkStream = objClient.GetStream

        If networkStream.CanWrite And networkStream.CanRead Then
            strMessage = "set~company=" & _CompanyID & ",date=" & _AccountingDate
            iResponse = DPSendMessage(strMessage)
            ' Set as soon as the set message is sent, whatever its result code, so DPDisconnect
            ' will still send "discon" later.
            ClientConnected = True
            DPConnect = iResponse
        Else
            DPConnect = -1
            ClientConnected = False
        End If

    End Function

    ''' <summary>
    ''' Sends "discon" only when connected; the Finally closes the client even if that send throws,
    ''' and the function always returns 0.
    ''' </summary>
    Public Function DPDisconnect() As Integer
        If ClientConnected Then
            Try
                Call DPSendMessage("discon")
            Finally
                Call objClient.Close()
                ' A closed TcpClient cannot connect again, so a fresh one lets DPConnect be called
                ' on this object afterwards.
                objClient = New TcpClient
            End Try
        End If
        ClientConnected = False
        DPDisconnect = 0
    End Function

    Public Function DPSendMessage(ByVal DPMessage As String) As Integer
        ' Sends a message prefixed with the message mode and a four-digit length,
        ' then reads the result code, the reply length and the reply itself.

        Dim bytesToSend(1025) As Byte
        Dim bytesRead As Integer
        Dim numberOfBytesRead As Integer
        Dim iLen As Integer
        Dim NumBytesToRead As Integer

        Dim strLen As String
        Dim strTmp As String
        Dim strMessage As String


        If networkStream.CanWrite Then
            ' The length counts characters before ASCII encoding, so "hello" is sent as
            ' "10005hello" in mode 1.
            strLen = DPMessage.Length.ToString("D4")

            If MessageMode = 1 Then
                strMessage = "1" & strLen & DPMessage
            Else
                strMessage = "2" & strLen & DPMessage
            End If

            bytesToSend = System.Text.Encoding.ASCII.GetBytes(strMessage)

            ' Send the text
            networkStream.Write(bytesToSend, 0, bytesToSend.Length)
            networkStream.Flush()

            ' read the result code
            bytesRead = networkStream.Read(bytesToSend, 0, 1)
            strTmp = System.Text.Encoding.ASCII.GetString(bytesToSend, 0, 1)

            ' get the length of the string that we want to read; it may come in pieces
            bytesRead = 0
            ' Read may return fewer bytes than asked for, so the four length digits are collected
            ' by offset until all of them have arrived.
            Do While bytesRead < 4
                numberOfBytesRead = networkStream.Read(bytesToSend, bytesRead, 4 - bytesRead)
                If numberOfBytesRead = 0 Then
                    Throw New System.IO.IOException("Connection closed before the reply length was received.")
                End If
                bytesRead += numberOfBytesRead
            Loop
            strTmp = System.Text.Encoding.ASCII.GetString(bytesToSend, 0, 4)
            ' Length digits such as "0012" give 12, the number of reply bytes still to read.
            iLen = Convert.ToInt32(strTmp)

            ' read all of the bytes specified

            NumBytesToRead = iLen
            numberOfBytesRead = 0
            ' Read can return anything from 0 to numBytesToRead.
            ' Keep reading until numBytesToRead is reached.
            If iLen < 0 Then
                Throw New System.IO.IOException("Invalid reply length received from server.")
            End If
            Dim bytesToReceive(iLen) As Byte
            Do While NumBytesToRead > 0
                bytesRead = networkStream.Read(bytesToReceive, numberOfBytesRead, NumBytesToRead)
                If bytesRead = 0 Then
                    Throw New System.IO.IOException("Connection closed before the full reply was received.")
                End If
                numberOfBytesRead += bytesRead
                NumBytesToRead -= bytesRead
            Loop

            ResponseStr = System.Text.Encoding.ASCII.GetString(bytesToReceive, 0, iLen)
        Else
            ResponseStr = "-1"
        End If

        ' The return value is the number in the first "~" field of ResponseStr.
        DPSendMessage = DPGetResultCode()


    End Function

    ''' <summary>
    ''' Index 0 is the result code and later indexes are the reply fields; for "0~abc~def", 1 gives
    ''' "abc", and an index past the end, such as 3, gives an empty string.
    ''' </summary>
    Public Function DPGetResult(ByVal ParamNum As Integer) As String
        ' use this function to find out what the results is:
        Dim s() As String

        s = ResponseStr.Split("~"c)

        If ParamNum <= s.Length - 1 Then
            DPGetResult = s(ParamNum)
        Else
            DPGetResult = ""
        End If
    End Function

    ''' <summary>
    ''' A non-numeric first field gives -1, the same value as the "-1" reply that is set when the
    ''' stream was not writable.
    ''' </summary>
    Public Function DPGetResultCode() As Integer
        Dim strVal As String

        strVal = DPGetResult(0)

        If IsNumeric(strVal) Then
            DPGetResultCode = CInt(strVal)
        Else
            DPGetResultCode = -1
        End If
    End Function

    Public Function DPGetMessage() As String
        DPGetMessage = ResponseStr
    End Function


    ''' <summary>
    ''' Counts the fields after the result code, so "0~abc~def" gives 2 and a reply with no "~"
    ''' gives 0.
    ''' </summary>
    Public Function DPGetParamCount() As Integer
        ' use this function to find out what the results is:
        Dim s() As String

        s = ResponseStr.Split("~"c)

        DPGetParamCount = s.Length - 1
    End Function
End Class
