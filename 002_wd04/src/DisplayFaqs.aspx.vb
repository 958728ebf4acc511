Imports System.Data
Imports System.Data.OleDb
Imports System.Configuration

Public Class DisplayFaqs
	Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Protected WithEvents lblForums As System.Web.UI.WebControls.Label
	Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
	Protected WithEvents lblFaqs As System.Web.UI.WebControls.Label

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

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' *********************************************
		' * Determine if this is a postback or callback
		' *********************************************
		If (IsPostBack = False) Then
			BindGrid()
		Else
			' this is a postback or callback
		End If

	End Sub

	Public Sub BindGrid()
		Dim strQuery As String
		strQuery = "SELECT [FaqID], [Name], TotalPosts, TotalThreads, LastPostID FROM tblFaqs ORDER BY [SortOrder]"
		DataGrid1.DataSource = CreateDataReader(strQuery)
		DataGrid1.DataBind()
		CType(DataGrid1.DataSource, OleDbDataReader).Close()
	End Sub

	Public Function GetLastPost(ByVal intPostID As Integer) As String
		Dim dtrPosts As OleDbDataReader
		Dim strQuery As String
		Dim strLastPost As String
		strQuery = "SELECT p.PostID, p.PostDate, u.ScreenName " & _
				   "FROM tblUsers As u INNER JOIN tblPosts As p " & _
				   "ON u.UserID = p.UserID " & _
				   "WHERE p.PostID = @PostID"
		dtrPosts = FindPostByID(strQuery, intPostID)
		If dtrPosts.Read Then
			strLastPost = String.Format("{0:g} by {1}", dtrPosts("PostDate"), dtrPosts("ScreenName"))
		Else
			strLastPost = String.Empty
		End If
		dtrPosts.Close()
		Return strLastPost
	End Function

	Public Function FindPostByID(ByVal strQuery As String, _
								 ByVal intPostID As Integer, _
								 Optional ByVal strConnectionString As String = "conStringFaq") As OleDbDataReader
		Dim objConnection As OleDbConnection = New OleDbConnection(ConfigurationSettings.AppSettings(strConnectionString))
		Dim objCommand As OleDbCommand = New OleDbCommand(strQuery, objConnection)
		objCommand.Parameters.Add("@PostID", intPostID)
		objConnection.Open()
		Return objCommand.ExecuteReader(CommandBehavior.CloseConnection)
	End Function

	Public Function CreateDataReader(ByVal strQuery As String, Optional ByVal strConnectionString As String = "conStringFaq") As OleDbDataReader
		Dim objConnection As OleDbConnection = New OleDbConnection(ConfigurationSettings.AppSettings(strConnectionString))
		Dim objCommand As OleDbCommand = New OleDbCommand(strQuery, objConnection)
		objConnection.Open()
		Return objCommand.ExecuteReader(CommandBehavior.CloseConnection)
	End Function

End Class
