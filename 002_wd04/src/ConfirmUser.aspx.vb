Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb

Imports System.Configuration

Public Class ConfirmUser
	Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Protected WithEvents lblCurrentLink As System.Web.UI.WebControls.Label
	Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
	Protected WithEvents hlnkFaqs As System.Web.UI.WebControls.HyperLink

	'NOTE: The following placeholder declaration is required by the Web Form Designer.
	'Do not delete or move it.
	Private designerPlaceholderDeclaration As System.Object

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	' *********************************************
	' * Page variables
	' *********************************************
	' none

	' *********************************************
	' * Confirm variables
	' *********************************************
	Private mstrConString As String

	' *********************************************
	' * Others
	' *********************************************
	Private mintTimeZoneOffset As Integer = 0

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' *********************************************
		' * setting UserID value of the received
		' *********************************************
		' A missing or non-numeric UserID leaves 0, which no user has.
		Dim intUserID As Integer
		Integer.TryParse(Request.QueryString("UserID"), intUserID)
		' *********************************************
		' * GET CONFIGURATION
		' *********************************************
		mstrConString = ConfigurationSettings.AppSettings("conStringFaq")

		Dim strMessage As String
		If ApproveUser(intUserID, Request.QueryString("Key")) = 0 Then
			lblMessage.Text = "ユーザー登録を確認できませんでした！"
			Exit Sub
		End If
		strMessage = "Access FAQのユーザー登録完了しました！<br>"
		strMessage &= "これで新規スレッドの登録およびスレッドの返信入力が可能です.<br>"
		lblMessage.Text = strMessage
	End Sub

	Public Function ApproveUser(ByVal intUserID As Integer, ByVal strConfirmKey As String) As Integer
		Dim intRowsAffected As Integer
		Dim strQuery As String
		strQuery = "UPDATE tblUsers SET [Approved] = True WHERE [UserID] = @UserID AND [ConfirmKey] = @ConfirmKey"
		Dim objConnection As OleDbConnection = New OleDbConnection(mstrConString)
		Dim objCommand As OleDbCommand = New OleDbCommand(strQuery, objConnection)
		objCommand.Parameters.Add("@UserID", intUserID)
		objCommand.Parameters.Add("@ConfirmKey", strConfirmKey)
		objConnection.Open()
		intRowsAffected = objCommand.ExecuteNonQuery()
		objConnection.Close()
		Return intRowsAffected
	End Function

End Class
