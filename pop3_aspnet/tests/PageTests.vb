Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

' Runs against the pages that test.sh serves (POP3ASPNET_URL) and the test Dovecot's mailbox
' "web"; each test is a visitor of its own, with its own cookie. No test quits after a delete.
Public Class PageTests
    ''' <summary>
    ''' Falls back to the local address when POP3ASPNET_URL is not set.
    ''' </summary>
    Private ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("POP3ASPNET_URL"), "http://127.0.0.1:8090/")
    ''' <summary>
    ''' The cookie container carries the session cookie across GetPage and Post, so a connect, a
    ''' delete and a refresh all act on one server-side POP3 session.
    ''' </summary>
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    ''' <summary>
    ''' Holds the HTML of the last frmSession.aspx response; Post, Field and Rows all read it, so it
    ''' must be set before the first Post.
    ''' </summary>
    Private Page As String

    Private Function GetPage(path As String) As String
        Return Client.GetStringAsync(BaseUrl & path).Result
    End Function

    Private Sub Post(ParamArray fields() As String)
        Dim form As New Dictionary(Of String, String)
        ' Copies every hidden input from the current page so the postback carries the page's own
        ' state; only inputs written with attributes in exactly this order (type, name, id, value)
        ' are picked up.
        For Each hidden As Match In Regex.Matches(Page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            form(hidden.Groups(1).Value) = hidden.Groups(2).Value
        Next
        ' The arguments are name/value pairs that override any hidden field of the same name;
        ' Post("cmdRefresh", "Refresh") sets form("cmdRefresh") = "Refresh", and an odd count
        ' would throw on fields(i + 1).
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Dim response As HttpResponseMessage = Client.PostAsync(BaseUrl & "frmSession.aspx", New FormUrlEncodedContent(form)).Result
        ' Page is replaced before the status check, so a failing test still leaves the response
        ' available for inspection.
        Page = response.Content.ReadAsStringAsync().Result
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
    End Sub

    Private Sub Connect(Optional password As String = "secret")
        Page = GetPage("frmSession.aspx")
        Post("txtServer", "127.0.0.1", "txtLogin", "web", "txtPassword", password, "cmdConnect", "Connect")
    End Sub

    Private Function Field(name As String) As String
        ' Takes the first input tag with this name, then its value attribute; returns "" when
        ' either is missing.
        Return Regex.Match(Regex.Match(Page, "<input[^>]* name=""" & name & """[^>]*>").Value, "value=""([^""]*)""").Groups(1).Value
    End Function

    Private Function Rows() As String
        ' Gives the message row ids in page order, such as "msg1 msg2 msg3", or "" when the table
        ' has no rows.
        Return String.Join(" ", Regex.Matches(Page, "<tr id=""(msg\d+)""").Cast(Of Match)().Select(Function(row) row.Groups(1).Value))
    End Function

    <Fact>
    Public Sub ConnectShowsTheMailbox()
        Connect()
        Assert.Equal("3", Field("txtNumber"))
        Assert.NotEqual("0", Field("txtSize"))
        Assert.Equal("msg1 msg2 msg3", Rows())
        Assert.Equal("Disconnect", Field("cmdConnect"))
        ' Sent commands show up HTML-escaped in the protocol log, so exactly one STAT line follows
        ' a connect.
        Assert.Equal(1, Regex.Matches(Page, "&lt; STAT<br>").Count)
    End Sub

    <Fact>
    Public Sub AWrongPasswordShowsTheErrorAndGivesConnectBack()
        Connect("wrong")
        Assert.Contains("! -ERR", Page)
        Assert.Equal("Connect", Field("cmdConnect"))
        Assert.Equal("", Rows())
    End Sub

    <Fact>
    Public Sub RefreshListsAgain()
        Connect()
        Post("cmdRefresh", "Refresh")
        Assert.Equal("msg1 msg2 msg3", Rows())
        ' Two LIST lines: one from Connect and one from Refresh.
        Assert.Equal(2, Regex.Matches(Page, "&lt; LIST<br>").Count)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheRow()
        Connect()
        ' The response is discarded; the delete acts through the shared cookie, and the following
        ' Refresh is what makes the mailbox listing show it.
        GetPage("frmDeleteMessage.aspx?msg_id=msg2")
        Post("cmdRefresh", "Refresh")
        Assert.Equal("msg1 msg3", Rows())
        Assert.Equal("2", Field("txtNumber"))
    End Sub

    <Fact>
    Public Sub ResetBringsTheDeletedRowBack()
        Connect()
        GetPage("frmDeleteMessage.aspx?msg_id=msg1")
        Post("cmdReset", "Reset")
        Assert.Equal("msg1 msg2 msg3", Rows())
    End Sub

    <Fact>
    Public Sub OpenShowsTheMessage()
        Connect()
        Dim message As String = GetPage("frmMessage.aspx?msg_id=msg2")
        For Each part As String In {"address: carol@example.com", "Report with attachment", "See the report.", "<div class=div2>report.txt</div>"}
            Assert.Contains(part, message)
        Next
    End Sub

    <Fact>
    Public Sub HeadersOnlyLeaveTheBodyOut()
        Connect()
        Dim message As String = GetPage("frmMessage.aspx?msg_id=msg2&headers_only=true")
        Assert.Contains("Report with attachment", message)
        Assert.DoesNotContain("See the report.", message)
        Assert.DoesNotContain("attachments", message)
    End Sub

    <Fact>
    Public Sub AMessagePageWithoutMsgIdIsEmpty()
        Connect()
        Assert.DoesNotContain("<div", GetPage("frmMessage.aspx"))
    End Sub

    <Fact>
    Public Sub DisconnectClearsTheSession()
        Connect()
        Post("cmdConnect", "Disconnect")
        Assert.Equal("Connect", Field("cmdConnect"))
        Assert.Equal("0", Field("txtSize"))
        Assert.Equal("", Rows())
        Assert.Contains("&lt; QUIT<br>", Page)
    End Sub
End Class
