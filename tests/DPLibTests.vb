Imports System.IO
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState
Imports Xunit

' Runs DPLib's web login calls inside an ASP.NET application domain, as a page of the site would;
' System.Web set up in the tests' own domain would take over their appSettings.
Public Class AspNetProbe
    Inherits MarshalByRefObject

    Public Shared Function Create() As AspNetProbe
        ' Trimming the trailing separator makes GetDirectoryName give the parent of the base
        ' directory rather than the base directory itself: a base of C:\site\bin\ becomes
        ' C:\site\bin, whose directory is C:\site.
        Dim SiteFolder As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c))
        ' CreateApplicationHost starts a new ASP.NET application domain for virtual path /shop
        ' over that folder and builds the probe inside it. Because the class is a
        ' MarshalByRefObject, the caller gets a proxy, and each call below runs in that domain.
        Return CType(ApplicationHost.CreateApplicationHost(GetType(AspNetProbe), "/shop", SiteFolder), AspNetProbe)
    End Function

    Private Shared Function NewContext(ByVal Page As String, ByVal Query As String, ByVal Session As HttpSessionStateContainer) As HttpContext
        ' Each call makes a fresh request whose output goes to a throwaway writer, so its Response
        ' shows only what that request's calls did. Setting HttpContext.Current lets code that
        ' reads the current context see this request and the given session.
        Dim Context As New HttpContext(New SimpleWorkerRequest(Page, Query, New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(Context, Session)
        HttpContext.Current = Context
        Return Context
    End Function

    Private Shared Function NewSession() As HttpSessionStateContainer
        ' This is a cookie-based in-process session with a 20 minute timeout, marked new and not
        ' read-only, so the code under test can write LoginID into it.
        Return New HttpSessionStateContainer("id", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
    End Function

    ' Answers the redirect location and session user after each step: not logged in, logged in, logged out.
    Public Function LoginSteps(ByVal Page As String, ByVal Query As String) As String()
        ' One session is kept across the three steps so the login state carries over, while each
        ' step gets its own context and therefore its own redirect.
        Dim Session As HttpSessionStateContainer = NewSession()
        Dim Steps As New List(Of String)
        For Each StepName As String In {"none", "in", "out"}
            Dim Context As HttpContext = NewContext(Page, Query, Session)
            If StepName = "in" Then DPLib.DPSetLoggedIn("admin", "secret", "Admin")
            If StepName = "out" Then DPLib.DPSetLoggedOut()
            DPLib.DPCheckLoggedIn("login.aspx")
            ' RedirectLocation is Nothing when no redirect was made, and CStr of a missing session
            ' value is Nothing too. Concatenation turns both into empty text, giving entries such
            ' as |admin.
            Steps.Add(Context.Response.RedirectLocation & "|" & CStr(Context.Session("LoginID")))
        Next
        Return Steps.ToArray()
    End Function

    ' Logs the session's user in and answers DPSetUserID's result and then a rights check's.
    Public Function SetUserID(ByVal Port As String, ByVal LoginID As String, ByVal Password As String) As Integer()
        NewContext("cart.aspx", "", NewSession())
        DPLib.DPSetLoggedIn(LoginID, Password, LoginID)
        Dim Comm As New DPComm
        Comm.DPConnect("localhost", Port, "01", "121626")
        ' The array is filled left to right, so DPSetUserID acts on the connection before the
        ' rights check is sent over it. Both result codes are returned for the test to compare.
        Dim Result As Integer() = {DPLib.DPSetUserID(Comm), Comm.DPSendMessage("checkrights~system=im,option=im0406")}
        Comm.DPDisconnect()
        Return Result
    End Function
End Class

Public Class DPLibTests

    <Fact>
    Public Sub FormatsAndPadsDates()
        Assert.Equal("12/16/26", DPLib.DPFormatDate("121626"))
        Assert.Equal("", DPLib.DPFormatDate(""))
        Assert.Equal("07", DPLib.ZeroPad("7", 2))
        Assert.Equal(Now.ToString("MMddyy"), DPLib.DPCurrentDate())
        ' The time pattern accepts hours 01 to 12, two-digit minutes and a trailing A or P, e.g.
        ' 09:05A.
        Assert.Matches("^(0[1-9]|1[0-2]):[0-5][0-9][AP]$", DPLib.DPCurrentTime())
    End Sub

    <Fact>
    Public Sub CalculatesDatesAcrossMonthAndYearEnds()
        Dim Lib1 As New DPLib
        ' Worked cases in MMDDYY: 31 Jan plus a day is 1 Feb. 1 Mar minus a day is 28 Feb, since
        ' 26 gives no leap day. 25 Dec plus a week crosses into the next year.
        Assert.Equal("020126", Lib1.DPCalculateDate("013126", 1))
        Assert.Equal("022826", Lib1.DPCalculateDate("030126", -1))
        Assert.Equal("010127", Lib1.DPCalculateDate("122526", 7))
        Assert.Equal("", Lib1.DPCalculateDate("", 3))
    End Sub

    <Fact>
    Public Sub MovesDatesByAYearAndWrapsTheCentury()
        Dim Lib1 As New DPLib
        Assert.Equal("121627", Lib1.DPNextYearDate("121626"))
        ' The two-digit year wraps: 99 moves forward to 00, and 00 moves back to 99.
        Assert.Equal("121600", Lib1.DPNextYearDate("121699"))
        Assert.Equal("010108", Lib1.DPLastYearDate("010109"))
        Assert.Equal("010199", Lib1.DPLastYearDate("010100"))
        Assert.Equal("", Lib1.DPNextYearDate(""))
        Assert.Equal("", Lib1.DPLastYearDate(""))
    End Sub

    <Fact>
    Public Sub Simple3DesDecryptsOnlyWithItsKey()
        Dim Secret As String = "Card 4111-1111"
        Dim Encrypted As String = New Simple3Des("key one").Encrypt(Secret)
        Assert.NotEqual(Secret, Encrypted)
        Assert.Equal(Secret, New Simple3Des("key one").Decrypt(Encrypted))
        Dim WithOtherKey As String = Nothing
        ' Decrypting with the wrong key may throw CryptographicException, which leaves
        ' WithOtherKey as Nothing, or may give other text. The assertion below holds in both
        ' cases.
        Try
            WithOtherKey = New Simple3Des("key two").Decrypt(Encrypted)
        Catch ex As CryptographicException
        End Try
        Assert.NotEqual(Secret, WithOtherKey)
    End Sub

    <Fact>
    Public Sub WebLoginStateRedirectsOnlyWhenLoggedOut()
        Dim Probe As AspNetProbe = AspNetProbe.Create()
        ' The LastPage value is the page's virtual path and query URL-encoded (%2f for /, %3f for
        ' ?, %3d for =). The logged-in step has no redirect and shows admin as the session user.
        ' After logout the redirect returns and LoginID is empty.
        Assert.Equal({"/shop/login.aspx?LastPage=%2fshop%2fcart.aspx%3fitem%3d5|", "|admin", "/shop/login.aspx?LastPage=%2fshop%2fcart.aspx%3fitem%3d5|"}, Probe.LoginSteps("cart.aspx", "item=5"))
        ' With an empty query, no encoded ? is appended to LastPage.
        Assert.Equal("/shop/login.aspx?LastPage=%2fshop%2fcart.aspx|", Probe.LoginSteps("cart.aspx", "")(0))
    End Sub

End Class
