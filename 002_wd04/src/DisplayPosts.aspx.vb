Imports System.Data
Imports System.Data.OleDb
Imports System.Configuration

Public Class DisplayPosts
	Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Protected WithEvents hlnkFaqs As System.Web.UI.WebControls.HyperLink
	Protected WithEvents hlnkNewThread As System.Web.UI.WebControls.HyperLink
	Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
	Protected WithEvents lblCurrentLink As System.Web.UI.WebControls.Label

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
	Private mintFaqID As Integer

	' *********************************************
	' * Configuration variables
	' *********************************************
	Private mstrConString As String

	'For Profile variables
	Private mintTimeZoneOffset As Integer = 0

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' *********************************************
		' * GET CONFIGURATION
		' *********************************************
		mstrConString = ConfigurationSettings.AppSettings("conStringFaq")

		' *********************************************
		' * Determine if this is a postback or callback
		' *********************************************
		If (IsPostBack = False) Then
			' Initialize data only during the first load

			' *********************************************
			' * Validate incoming values
			' *********************************************
			Try
				mintFaqID = Integer.Parse(Request.QueryString("faqid"))
			Catch
				Response.Redirect("DisplayFaqs.aspx")
			End Try

			ViewState("FaqID") = mintFaqID

			' *********************************************
			' * Perform actions specific to this page
			' *********************************************
			lblCurrentLink.Text = String.Format("スレッド({0})", GetFaqName(mintFaqID))
			hlnkNewThread.NavigateUrl = String.Format("AddPost.aspx?faqid={0}", mintFaqID.ToString())

			' *********************************************
			' * Populate Controls with Data
			' *********************************************
			BindGrid()
		Else
			' this is a postback or callback
			mintFaqID = ViewState("FaqID")
		End If

	End Sub

	Public Sub BindGrid()
		Dim strQuery As String
		strQuery = "SELECT p.PostID, p.Subject, u.ScreenName, p.TotalReplies, p.TotalViews, p.LastThreadID " & _
				   "FROM tblUsers As u INNER JOIN tblPosts As p ON u.UserID = p.UserID " & _
				   "WHERE p.FaqID = @FaqID ORDER BY p.ThreadDate DESC , p.PostID DESC"
		DataGrid1.DataSource = CreatePostsDSByFaqID(strQuery, mintFaqID)
		DataGrid1.DataBind()
	End Sub

	Public Function GetFaqName(ByVal intFaqID As Integer) As String
		Dim objConnect As OleDbConnection
		Dim objCommand As OleDbCommand
		Dim strQuery As String
		Dim strFaqName As String
		strQuery = "SELECT Name FROM tblFaqs WHERE FaqID = @FaqID"
		objConnect = New OleDbConnection(mstrConString)
		objCommand = New OleDbCommand(strQuery, objConnect)
		objCommand.Parameters.Add("@FaqID", intFaqID)
		Try
			objConnect.Open()
			strFaqName = objCommand.ExecuteScalar
			objConnect.Close()
		Catch
			strFaqName = String.Empty
		Finally
			objConnect.Close()
		End Try
		Return strFaqName
	End Function

	Public Function CreatePostsDSByFaqID(ByVal strQuery As String, ByVal intFaqID As Integer) As DataSet
		Dim objConnect As OleDbConnection = New OleDbConnection(mstrConString)
		Dim objCommand As OleDbCommand
		Dim objAdapter As OleDbDataAdapter = New OleDbDataAdapter()
		Dim objDataSet As DataSet = New DataSet()
		objCommand = New OleDbCommand(strQuery, objConnect)
		objCommand.Parameters.Add("@FaqID", intFaqID)
		objAdapter.SelectCommand = objCommand
		objAdapter.Fill(objDataSet)
		Return objDataSet
	End Function

	Public Function ReadPostsByFaqID(ByVal strQuery As String, ByVal intFaqID As Integer) As OleDbDataReader
		Dim objConnect As OleDbConnection = New OleDbConnection(mstrConString)
		Dim objCommand As OleDbCommand
		Dim objDataReader As OleDbDataReader
		objCommand = New OleDbCommand(strQuery, objConnect)
		objCommand.Parameters.Add("@FaqID", intFaqID)
		objConnect.Open()
		objDataReader = objCommand.ExecuteReader(CommandBehavior.CloseConnection)
		Return objDataReader
	End Function

	Public Function GetLastThread(ByVal intThreadID As Integer) As String
		' This function expects a valid ThreadID and returns a 
		' string value containing the date and time of the last 
		' thread for the specified post and the screen name of
		' the user who made the last entry.  It returns the 
		' format "m/d/y h:m AM/PM by ScreenName"
		Dim objReader As OleDbDataReader		' used to store results

		' depending upon the search, return an appropriate record
		Dim strQuery As String
		strQuery = "SELECT t.ThreadID, t.ThreadDate, u.ScreenName " & _
				   "FROM tblThreads As t INNER JOIN tblUsers As u " & _
				   "ON t.UserID = u.UserID " & _
				   "WHERE t.ThreadID = @ThreadID"
		objReader = FindThreadByID(strQuery, intThreadID)

		' Check for a record
		Dim strLastThread As String
		If (objReader.Read = True) Then
			strLastThread = String.Format("{0:g} by {1}", objReader("ThreadDate"), objReader("ScreenName"))
		Else
			strLastThread = String.Empty
		End If
		objReader.Close()
		Return strLastThread
	End Function

	Public Function FindThreadByID(ByVal strQuery As String, ByVal intThreadID As Integer) As OleDbDataReader
		Dim objConnection As OleDbConnection = New OleDbConnection(mstrConString)
		Dim objCommand As OleDbCommand = New OleDbCommand(strQuery, objConnection)
		Dim objReader As OleDbDataReader
		objCommand.Parameters.Add("@ThreadID", intThreadID)
		objConnection.Open()
		objReader = objCommand.ExecuteReader(CommandBehavior.CloseConnection)
		Return objReader
	End Function

	Public Function GetUrl(ByVal intPostID As Integer) As String
		Dim strUrl As String
		strUrl = String.Format("DisplayThreads.aspx?faqid={0}&postid={1}", mintFaqID, intPostID)
		Return strUrl
	End Function

End Class
