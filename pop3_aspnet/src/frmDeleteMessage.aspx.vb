Public Class frmDeleteMessage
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim lID As String = ""

        ' Put user code to initialize the page here
        ' try-catch to validate data sent by the client
        Try
            lID = Request.QueryString.Item("msg_id")
        Catch ex As System.Exception

        End Try

        'validate IDs
        If lID <> "" Then
            If Not Session.Item("oSession").DeleteMessage(Mid(lID, 4)) Then
                Response.Write("The message could not be deleted.")
            End If
        End If

    End Sub

End Class
