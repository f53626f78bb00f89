Imports OSPOP3

''' <summary>
''' Shows one POP3 message from the session's mail object as a flat run of HTML divs. Every field
''' goes through HtmlEncode, so message content appears as text rather than as markup.
''' </summary>
Public Class frmMessage
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' ParseMessage writes straight to the response during Load, so its divs come before the page's
    ''' own rendered markup.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ParseMessage()
    End Sub

    Public Sub ParseMessage()
        Dim lID As String = ""

        Dim oMessage As Message
        Dim oEmail As Email
        Dim oHeader As Header
        Dim oAttachment As Attachment

        Dim sValue As String

        ' try-catch to validate data sent by the client
        Try
            ' If msg_id is absent the result is Nothing, which VB compares as equal to "", so the
            ' early exit below also covers a missing parameter.
            lID = Request.QueryString.Item("msg_id")
        Catch ex As System.Exception

        End Try

        'validate IDs
        If lID = "" Then
            Exit Sub
        End If

        ' Drops the first three characters, whatever they are. The session page gives each table
        ' row the ID "msg" & number, so "msg12" becomes "12".
        lID = Mid(lID, 4)

        ' Only the exact value "true" selects the header-only fetch; an absent or different value
        ' fetches the full message. The test at 187 repeats this check, so the two must stay in
        ' agreement.
        If Request.QueryString.Item("headers_only") = "true" Then
            ' Late-bound call on the object that Session_Start stored under "oSession"; both
            ' branches pass the stripped ID as it is.
            oMessage = Session.Item("oSession").GetMessageHeaders(lID)
        Else
            oMessage = Session.Item("oSession").GetMessage(lID)
        End If

        'display message id
        Response.Write("<div class=divMessage>message " & Server.HtmlEncode(lID) & "</div>")

        'display from
        Response.Write("<div class=div1>from</div>")
        Response.Write("<div class=div2>name: " & Server.HtmlEncode(oMessage.Sender.Name) & "</div>")
        Response.Write("<div class=div2>address: " & Server.HtmlEncode(oMessage.Sender.Address) & "</div>")

        'display to
        Response.Write("<div class=div1>to</div>")
        ' Writes one recipient block per entry. An empty Recipients collection leaves only the
        ' "to" heading.
        For Each oEmail In oMessage.Recipients
            Response.Write("<div class=div2>recipient</div>")
            Response.Write("<div class=div3>name: " & Server.HtmlEncode(oEmail.Name) & "</div>")
            Response.Write("<div class=div3>address: " & Server.HtmlEncode(oEmail.Address) & "</div>")
        Next

        'display subject, dateSent and contentType
        Response.Write("<div class=div1>subject</div>")
        Response.Write("<div class=div2>" & Server.HtmlEncode(oMessage.Subject) & "</div>")
        Response.Write("<div class=div1>date</div>")
        Response.Write("<div class=div2>" & Server.HtmlEncode(oMessage.DateSent) & "</div>")
        Response.Write("<div class=div1>Content-Type</div>")
        Response.Write("<div class=div2>" & Server.HtmlEncode(oMessage.ContentType) & "</div>")
        Response.Write("<div class=div1>Charset</div>")
        Response.Write("<div class=div2>" & Server.HtmlEncode(oMessage.Charset) & "</div>")
        Response.Write("<div class=div1>UIDL</div>")
        Response.Write("<div class=div2>" & Server.HtmlEncode(oMessage.UIDL) & "</div>")

        'display headers
        Response.Write("<div class=div1>headers</div>")
        ' Each header may carry several values, so each value is nested under the header name as
        ' its own div3 line.
        For Each oHeader In oMessage.Headers
            Response.Write("<div class=div2>" & Server.HtmlEncode(oHeader.Name) & "</div>")

            For Each sValue In oHeader.Values
                Response.Write("<div class=div3>" & Server.HtmlEncode(sValue) & "</div>")
            Next sValue
        Next
        ' Body, HTML body and attachments are written only when the full message was fetched
        ' above.
        If Request.QueryString.Item("headers_only") <> "true" Then
            'display body and html

            Response.Write("<div class=div1>body</div>")
            Response.Write("<div class=div2>" & Server.HtmlEncode(oMessage.Body) & "</div>")
            Response.Write("<div class=div1>html</div>")
            Response.Write("<div class=div2>" & Server.HtmlEncode(oMessage.HTMLBody) & "</div>")

            'display attachments
            Response.Write("<div class=div1>attachments</div>")
            ' Attachment bodies are written inline as encoded text, in the same layout as the
            ' other fields.
            For Each oAttachment In oMessage.Attachments
                Response.Write("<div class=div2>" & Server.HtmlEncode(oAttachment.AttachmentName) & "</div>")
                Response.Write("<div class=div3>ContentDisposition: " & Server.HtmlEncode(oAttachment.ContentDisposition) & "</div>")
                Response.Write("<div class=div3>ContentTransferEncoding: " & Server.HtmlEncode(oAttachment.ContentTransferEncoding) & "</div>")
                Response.Write("<div class=div3>ContentType: " & Server.HtmlEncode(oAttachment.ContentType) & "</div>")
                Response.Write("<div class=div3>FileName: " & Server.HtmlEncode(oAttachment.Filename) & "</div>")
                Response.Write("<div class=div3>Body: " & Server.HtmlEncode(oAttachment.Body) & "</div>")
            Next
        End If
        ' If the Err object holds a nonzero number, its number and description are appended after
        ' any content already written.
        If Err.Number Then
            Response.Write("Error " & Err.Number & ": " & Err.Description)
        End If
    End Sub

End Class
