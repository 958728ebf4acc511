Option Strict On
Option Explicit On 

Imports System.Data.OleDb

Public Class DisplayThreads
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents hlnkThreads As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblCurrentLink As System.Web.UI.WebControls.Label
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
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
    Public mintFaqID As Integer
    Public mintPostID As Integer
    Public mstrThreadName As String
    Private mstrConString As String
    Private mintTimeZoneOffset As Integer = 0

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Get the Connection String from the web.config
        mstrConString = System.Configuration.ConfigurationSettings.AppSettings("conStringFaq")

        ' The view count and grid are only updated on the first load, so postbacks do not count as
        ' extra views.
        If Not IsPostBack Then
            'Try to get the FaqID from the query string. If the query string
            'isn't passed then we should rediect to the default page
            Try
                ' Any missing, non-numeric or out-of-range value lands in the Catch; if faqid
                ' fails, postid is never read.
                mintFaqID = Int32.Parse(Request.QueryString("faqid"))
                mintPostID = Int32.Parse(Request.QueryString("postid"))
            Catch
                ' Redirect ends the request here, so the code below only runs when both IDs were
                ' parsed.
                Response.Redirect("DisplayFaqs.aspx")
            End Try

            ' The IDs are kept in ViewState so postbacks can get them without the query string.
            Me.ViewState("FaqID") = mintFaqID
            Me.ViewState("PostID") = mintPostID
            'Set the links.
            'We will set the name for the link to the faq
            hlnkThreads.NavigateUrl = String.Format("DisplayPosts.aspx?faqid={0}", mintFaqID)
            ' A category with no matching row gives Nothing, which formats as empty parentheses.
            hlnkThreads.Text = String.Format("スレッド({0})", GetFaqName(mintFaqID))
            'Now, get the name of the current thread
            mstrThreadName = GetThreadName(mintPostID)
            'Update the posts's total views
            UpdatePostTotalViews(mintPostID)
            BindGrid()
        Else
            mintFaqID = CType(Me.ViewState("FaqID"), Integer)
            mintPostID = CType(Me.ViewState("PostID"), Integer)
        End If

    End Sub
    ''' <summary>
    ''' A DataBinding routine for the DataGrid
    ''' </summary>
    Public Sub BindGrid()
        ' The inner join leaves out replies whose UserID has no row in tblUsers. Replies are
        ' listed in ThreadID order.
        Dim strQuery As String = "SELECT t.ThreadID, t.Subject, u.ScreenName, u.DateCreated, u.TotalPosts, t.ThreadDate, t.Body FROM tblThreads As t INNER JOIN tblUsers As u ON t.UserID = u.UserID WHERE t.PostID = @PostID ORDER BY t.ThreadID"

        DataGrid1.DataSource = ReadThreadsByPostID(strQuery, mintPostID)
        DataGrid1.DataBind()
        CType(DataGrid1.DataSource, OleDbDataReader).Close()

    End Sub
    ''' <summary>
    ''' Utility function to get the FAQ Name given it's ID.
    ''' </summary>
    ''' <param name="intFaqID">The ID of the FAQ</param>
    Public Function GetFaqName(ByVal intFaqID As Integer) As String
        Dim strSQL As String = "SELECT [Name] FROM tblFaqs WHERE FaqID = @FaqID"
        Dim objConnection As New OleDb.OleDbConnection(mstrConString)
        Dim objCommand As New OleDbCommand(strSQL, objConnection)

        objCommand.Parameters.Add("@FaqID", intFaqID)

        objConnection.Open()
        Dim strName As String = CType(objCommand.ExecuteScalar(), String)
        objConnection.Close()

        Return strName

    End Function
    ''' <summary>
    ''' Utility function to get the Thread Name given it's ID.
    ''' </summary>
    ''' <param name="intPostID">The ID of the Thread</param>
    Public Function GetThreadName(ByVal intPostID As Integer) As String
        Dim objConnection As OleDb.OleDbConnection
        Dim objCommand As OleDb.OleDbCommand
        Dim strSQL As String = "SELECT Subject FROM tblPosts WHERE PostID = @PostID"

        objConnection = New OleDb.OleDbConnection(mstrConString)
        objCommand = New OleDb.OleDbCommand(strSQL, objConnection)
        objCommand.Parameters.Add("@PostID", intPostID)

        objConnection.Open()
        Dim strName As String = CType(objCommand.ExecuteScalar(), String)
        objConnection.Close()

        Return strName

    End Function
    ''' <summary>
    ''' A DataReading Function to return threads given their PostID.
    ''' </summary>
    ''' <param name="strQuery">The SQL string with the WHERE clause</param>
    ''' <param name="intPostID"> The threads' Post ID.</param>
    Function ReadThreadsByPostID(ByVal strQuery As String, ByVal intPostID As Integer) As OleDbDataReader
        Dim objConnection As New OleDbConnection(mstrConString)
        Dim objCommand As New OleDbCommand(strQuery, objConnection)

        ' OLE DB binds parameters by position, not by name. The query passed in must have exactly
        ' one placeholder, and it must be for the post ID.
        objCommand.Parameters.Add("@PostID", intPostID)

        objConnection.Open()
        ' The connection stays open until the returned reader is closed, so whoever reads it must
        ' close it.
        Return objCommand.ExecuteReader(CommandBehavior.CloseConnection)

    End Function
    ''' <summary>
    ''' Update the TotalViews of the Post
    ''' </summary>
    Public Function UpdatePostTotalViews(ByVal intPostID As Integer) As Integer
        Dim objConnection As OleDb.OleDbConnection
        Dim objCommand As OleDb.OleDbCommand
        Dim intRows As Integer
        ' The count is incremented inside the UPDATE, so the page never reads the current value.
        Dim strSQL As String = "UPDATE tblPosts SET [TotalViews] = [TotalViews]+1 WHERE PostID = @PostID"

        objConnection = New OleDb.OleDbConnection(mstrConString)
        objCommand = New OleDb.OleDbCommand(strSQL, objConnection)

        objCommand.Parameters.Add("@PostID", intPostID)

        objConnection.Open()
        ' This is 0 when no post has this ID.
        intRows = objCommand.ExecuteNonQuery
        objConnection.Close()

        Return intRows

    End Function

End Class
