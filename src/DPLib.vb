''' <summary>
''' Shared helpers for web pages that talk to the server through DPComm. Dates are six-digit MMDDYY
''' strings throughout. DPFormatDate adds slashes so that DPCalculateDate can shift a date by days,
''' while the year functions change only the last two digits. DPSetLoggedIn stores the login ID and
''' password in the ASP.NET session, and DPCheckLoggedIn redirects to a login page when the
''' session's LoggedIn flag is not "Y". DPSetUserID later reads the stored credentials and sends
''' them as a login command over a DPComm that is already connected. Connection settings come from
''' the app settings through DPVar.
''' </summary>
Public Class DPLib
    Public Shared Function DPVar(ByVal VarName As String) As String
        DPVar = System.Configuration.ConfigurationManager.AppSettings(VarName)
    End Function

    ''' <summary>
    ''' "071524" becomes "07/15/24"; an empty string stays empty.
    ''' </summary>
    Public Shared Function DPFormatDate(ByVal d As String) As String
        Dim returndate As String

        If Len(d) = 0 Then
            returndate = ""
        Else
            returndate = Mid(d, 1, 2) & "/" & Mid(d, 3, 2) & "/" & Mid(d, 5, 2)
        End If
        Return returndate
    End Function

    Public Shared Function DPCurrentDate() As String
        ' Builds the same MMDDYY form as the other helpers, with each part padded to two digits.
        DPCurrentDate = ZeroPad(CStr(Month(Now)), 2) & ZeroPad(CStr(Day(Now)), 2) & Right(CStr(Year(Now)), 2)
    End Function

    Public Shared Function DPCurrentTime() As String
        Dim strA As String
        Dim iHour As Integer

        iHour = Hour(Now)

        ' Converts to 12-hour form with A or P: hour 13 and minute 5 give "01:05P", and hour 0
        ' becomes 12 with A.
        If iHour > 11 Then
            iHour = iHour - 12
            strA = "P"
        Else
            strA = "A"
        End If

        If iHour = 0 Then
            iHour = 12
        End If

        DPCurrentTime = ZeroPad(CStr(iHour), 2) & ":" & ZeroPad(CStr(Minute(Now)), 2) & strA
    End Function

    Function DPCalculateDate(OrgDate As String, inc As Integer) As String
        Dim strDate As String
        Dim iMonth As String
        Dim iDay As String
        Dim iYear As String

        If Len(OrgDate) = 0 Then
            strDate = ""
        Else
            strDate = DPFormatDate(OrgDate)

            ' "123123" with inc 1 becomes "12/31/23", is moved to the following day by DateAdd,
            ' and is written back as "010124".
            strDate = CStr(DateAdd("d", inc, strDate))

            iMonth = ZeroPad(CStr(DatePart("m", strDate)), 2)
            iDay = ZeroPad(CStr(DatePart("d", strDate)), 2)
            iYear = Right(CStr(DatePart("yyyy", strDate)), 2)

            strDate = iMonth & iDay & iYear

        End If
        Return strDate
    End Function


    Public Function DPNextYearDate(ByVal CurrentDate As String) As String
        Dim Month As String
        Dim Day As String
        Dim Year As String
        Dim strYear As String
        Dim MyInt As Integer

        If Len(CurrentDate) = 0 Then
            DPNextYearDate = ""
        Else
            Month = Mid(CurrentDate, 1, 2)
            Day = Mid(CurrentDate, 3, 2)
            Year = Mid(CurrentDate, 5, 2)
            MyInt = 1 + CInt(Year)
            ' Years wrap within two digits, so "063099" gives "063000"; the month and day are
            ' copied unchanged.
            If MyInt > 99 Then MyInt = 0
            If MyInt <= 9 Then
                strYear = "0" & CStr(MyInt)
            Else
                strYear = "" & CStr(MyInt)
            End If
            DPNextYearDate = Month & Day & strYear
        End If
    End Function

    Public Function DPLastYearDate(ByVal CurrentDate As String) As String
        Dim Month As String
        Dim Day As String
        Dim Year As String
        Dim strYear As String
        Dim MyInt As Integer

        If Len(CurrentDate) = 0 Then
            DPLastYearDate = ""
        Else
            Month = Mid(CurrentDate, 1, 2)
            Day = Mid(CurrentDate, 3, 2)
            Year = Mid(CurrentDate, 5, 2)
            MyInt = CInt(Year) - 1
            ' Year 00 wraps to 99, so "010100" gives "010199".
            If MyInt < 0 Then MyInt = 99
            If MyInt <= 9 Then
                strYear = "0" & CStr(MyInt)
            Else
                strYear = "" & CStr(MyInt)
            End If
            DPLastYearDate = Month & Day & strYear
        End If
    End Function

    Public Shared Function ZeroPad(str As String, ByVal iSize As Integer) As String
        ' Pads on the left to iSize characters, so ZeroPad("7", 2) gives "07".
        ZeroPad = StrDup((iSize - Len(str)), "0") & Trim(str)
    End Function

    ' Text for a value in backticks in an ERP command: a backtick in it, which would end the value, becomes a quote.
    Public Shared Function DPCommandText(ByVal Value As String) As String
        ' A Nothing value becomes an empty string.
        DPCommandText = If(Value, "").Replace("`", "'")
    End Function

    ''' <summary>
    ''' The stored ID and password are what DPSetUserID sends later; the function always returns 0.
    ''' </summary>
    Public Shared Function DPSetLoggedIn(LoginID As String, Password As String, LoginName As String) As Integer
        System.Web.HttpContext.Current.Session("LoginID") = LoginID
        System.Web.HttpContext.Current.Session("Password") = Password
        System.Web.HttpContext.Current.Session("LoggedIn") = "Y"
        DPSetLoggedIn = 0
    End Function

    Public Shared Function DPSetLoggedOut() As Integer
        ' Clearing LoggedIn makes DPCheckLoggedIn send the next request to the login page.
        System.Web.HttpContext.Current.Session("LoginID") = ""
        System.Web.HttpContext.Current.Session("Password") = ""
        System.Web.HttpContext.Current.Session("LoggedIn") = ""
        DPSetLoggedOut = 0
    End Function

    Public Shared Function DPCheckLoggedIn(strNextPage As String) As Integer
        If System.Web.HttpContext.Current.Session("LoggedIn") <> "Y" Then
            Dim CurrentPage As String = System.Web.HttpContext.Current.Request.ServerVariables("URL")
            If (Len(System.Web.HttpContext.Current.Request.ServerVariables("QUERY_STRING")) > 0) Then
                CurrentPage = CurrentPage & "?" & System.Web.HttpContext.Current.Request.ServerVariables("QUERY_STRING")
            End If
            ' The current URL and query string go URL-encoded in LastPage, so "/orders.aspx?id=5"
            ' arrives as LastPage=%2forders.aspx%3fid%3d5.
            System.Web.HttpContext.Current.Response.Redirect(strNextPage & "?LastPage=" & System.Web.HttpUtility.UrlEncode(CurrentPage))
        End If
        DPCheckLoggedIn = 0
    End Function


    Public Shared Function DPSetUserID(ByVal objPWR As DPComm) As Integer
        Dim strMessage As String
        Dim strLoginID As String
        Dim strPassword As String
        Dim i As Integer

        strLoginID = CStr(System.Web.HttpContext.Current.Session("LoginID"))
        strPassword = CStr(System.Web.HttpContext.Current.Session("Password"))
        ' The credentials go in backtick-quoted values, each passed through DPCommandText; objPWR
        ' must already be connected by DPConnect, since DPSendMessage uses its stream.
        strMessage = "login~username=`" & DPCommandText(strLoginID) & "`,password=`" & DPCommandText(strPassword) & "`"
        i = objPWR.DPSendMessage(strMessage)

        ' Any nonzero result code, including -1 for a reply that could not be read as a number,
        ' becomes -1.
        If i = 0 Then
            DPSetUserID = 0
        Else
            DPSetUserID = -1
        End If

    End Function


End Class
