Imports OSPOP3

''' <summary>
''' Page that drives a user's POP3 mailbox: connect or disconnect, refresh or reset the mailbox, and
''' a running log of protocol traffic built from the session's events.
''' </summary>
Public Class frmSession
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
    ''' The new object from this initializer is replaced in Page_Load by the per-user object from
    ''' session state. Because the field is WithEvents, the handlers below attach to whichever
    ''' object the field currently holds.
    ''' </summary>
    Public WithEvents oSession As OSPOP3.Session = New OSPOP3.SessionClass

    'web-form controls flag variables
    Protected WithEvents txtLogin As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtServer As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdConnect As System.Web.UI.WebControls.Button
    Protected WithEvents txtSize As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNumber As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdRefresh As System.Web.UI.WebControls.Button
    Protected WithEvents cmdReset As System.Web.UI.WebControls.Button
    Protected WithEvents txtStatus As System.Web.UI.WebControls.Label
    Protected WithEvents lvwMessages As System.Web.UI.WebControls.Table


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        oSession = Session.Item("oSession")
        ' Runs on every request, including postbacks. Load comes before button click events, so
        ' the size, count and list stay cleared unless a handler such as GetStats refills them in
        ' the same request.
        ClearSession()

    End Sub

    Private Sub Page_Unload(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        ' Writes the object back to session state for the next request, then releases the page's
        ' reference.
        Session.Item("oSession") = oSession
        oSession = Nothing
    End Sub

    Private Sub cmdConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdConnect.Click

        ' The button is disabled first. If OpenPOP3 returns False, nothing here enables it again;
        ' that is left to the ErrorPOP3 and Closed handlers.
        cmdConnect.Enabled = False

        If cmdConnect.Text = "Connect" Then

            txtStatus.Text = ""

            ' Always connects on port 110, the standard POP3 port.
            If oSession.OpenPOP3(txtServer.Text, 110, txtLogin.Text, txtPassword.Text) Then
                cmdConnect.Text = "Disconnect"
                cmdConnect.Enabled = True
            End If
        Else
            oSession.ClosePOP3()
            ClearSession()

            cmdConnect.Text = "Connect"
            cmdConnect.Enabled = True
        End If
    End Sub

    Private Sub cmdRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRefresh.Click
        GetStats()
    End Sub

    Private Sub cmdReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReset.Click
        oSession.ResetSession()

        GetStats()
    End Sub

    ''' <summary>
    ''' Resets the display, the button and the bConnected session flag whenever the mail object
    ''' reports that its connection has closed.
    ''' </summary>
    Private Sub oSession_Closed() Handles oSession.Closed
        ClearSession()

        cmdConnect.Text = "Connect"
        cmdConnect.Enabled = True

        Session.Item("bConnected") = False
    End Sub

    Private Sub oSession_Connected() Handles oSession.Connected
        'FYI: Connected event fires *after* successfully logging in to the server

        GetStats()

        'enable command button
        cmdConnect.Text = "Disconnect"
        cmdConnect.Enabled = True
    End Sub

    Private Sub oSession_ErrorPOP3(ByVal Number As Short, ByRef Description As String) Handles oSession.ErrorPOP3
        'oh no!
        If oSession.State <= StateConstants.popConnected Then
            cmdConnect.Text = "Connect"
            cmdConnect.Enabled = True
        End If
    End Sub

    Private Sub oSession_StatusChanged(ByVal Status As String, ByVal StatusType As OSPOP3.StatusTypeConstants) Handles oSession.StatusChanged
        Dim strOut As String


        Select Case StatusType
            Case StatusTypeConstants.stPOP3Request
                strOut = "< "
            Case StatusTypeConstants.stPOP3Response
                strOut = "> "
            Case StatusTypeConstants.stError
                strOut = "! "
            Case StatusTypeConstants.stState
                strOut = "# "
            Case Else
                strOut = "? "
        End Select

        ' Encodes the prefix and the status, then turns each CRLF into a line break and appends
        ' the result. For example, a response "+OK" adds "&gt; +OK<br>" followed by CRLF.
        txtStatus.Text = txtStatus.Text & Server.HtmlEncode(strOut) & Replace(Server.HtmlEncode(Status), vbCrLf, "<br>" & vbCrLf) & "<br>" & vbCrLf
    End Sub

    Private Sub GetStats()
        'get global mailbox size and number of messages
        oSession.GetMailboxSize()

        ' Both values are read after GetMailboxSize.
        txtSize.Text = oSession.MailboxSize
        txtNumber.Text = oSession.MessageCount

        'get the list of messages
        Do While lvwMessages.Rows.Count > 2
            ' Each pass removes the second-to-last row, so the first row and the last row are
            ' kept. With 5 rows, indices 3, 2 and 1 are removed.
            lvwMessages.Rows.RemoveAt(lvwMessages.Rows.Count - 2)

        Loop

        oSession.GetMessageList()

        Dim oMsg As MessageListEntry
        Dim oCell As System.Web.UI.WebControls.TableCell
        Dim oRow As System.Web.UI.WebControls.TableRow
        ' Adds one row per list entry with ID, size and encoded UIDL cells. Rows.Add appends each
        ' after the rows that remain.
        For Each oMsg In oSession.MessageList
            oRow = New System.Web.UI.WebControls.TableRow
            oCell = New System.Web.UI.WebControls.TableCell
            oCell.Text = oMsg.ID
            oRow.Cells.Add(oCell)

            oCell = New System.Web.UI.WebControls.TableCell
            oCell.Text = oMsg.Size
            oRow.Cells.Add(oCell)

            oCell = New System.Web.UI.WebControls.TableCell
            oCell.Text = Server.HtmlEncode(oMsg.UIDL)
            oRow.Cells.Add(oCell)

            ' The "msg" prefix here is what the message pages strip with Mid(lID, 4).
            oRow.ID = "msg" & oMsg.ID
            lvwMessages.Rows.Add(oRow)
        Next
    End Sub

    ''' <summary>
    ''' Sets both text boxes to 0 and trims the table to two rows, the same way GetStats does before
    ''' refilling it.
    ''' </summary>
    Private Sub ClearSession()
        'clear global mailbox size and number of messages
        txtSize.Text = 0
        txtNumber.Text = 0

        'Clear the list of messages
        Do While lvwMessages.Rows.Count > 2
            lvwMessages.Rows.RemoveAt(lvwMessages.Rows.Count - 2)
        Loop

    End Sub
End Class
