Imports System.Data.OleDb
Imports System.Web.Mail

''' <summary>
''' Web form that lets an approved user post a new topic into one FAQ. It checks the email and
''' password, writes a post row and its first thread row, updates the counters on the FAQ and the
''' user, mails a notice and then returns to the post list.
''' </summary>
Public Class AddPost
	Inherits System.Web.UI.Page

	Protected WithEvents hlnkFaqs As System.Web.UI.WebControls.HyperLink
	Protected WithEvents hlnkThreads As System.Web.UI.WebControls.HyperLink
	Protected WithEvents lblCurrentLink As System.Web.UI.WebControls.Label
	Protected WithEvents lblPostNewMessage As System.Web.UI.WebControls.Label
	Protected WithEvents btnRegister As System.Web.UI.WebControls.Button
	Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
	Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
	Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
	Protected WithEvents RegularExpressionValidator1 As System.Web.UI.WebControls.RegularExpressionValidator
	Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
	Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
	Protected WithEvents txtSubject As System.Web.UI.WebControls.TextBox
	Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
	Protected WithEvents btnPost As System.Web.UI.WebControls.Button
	Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
	Protected WithEvents RequiredFieldValidator4 As System.Web.UI.WebControls.RequiredFieldValidator
	Protected WithEvents ftbMessage As FreeTextBoxControls.FreeTextBox

	'NOTE: The following placeholder declaration is required by the Web Form Designer.
	'Do not delete or move it.
	Private designerPlaceholderDeclaration As System.Object

	''' <summary>
	''' FAQ being posted to. Each request gets a new page instance that starts this at 0, so
	''' Page_Load refills it from the query string on first load or from view state on a postback.
	''' </summary>
	Private mintFaqID As Integer
	Private mstrConString As String
	Private mstrDomainName As String
	''' <summary>
	''' Whole hours added to the server clock for every stored date. Page_Load overwrites this
	''' default from the timeZoneOffset setting, and a missing or non-numeric setting makes
	''' Integer.Parse throw on every request.
	''' </summary>
	Private mintTimeZoneOffset As Integer = 0

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

	''' <summary>
	''' Load runs before the button click handlers on a postback, so the handlers can rely on the
	''' config fields and mintFaqID already being filled.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'Config from Web.config
		mstrConString = System.Configuration.ConfigurationSettings.AppSettings("conStringFaq")
		mstrDomainName = System.Configuration.ConfigurationSettings.AppSettings("domainName")
		mintTimeZoneOffset = Integer.Parse(System.Configuration.ConfigurationSettings.AppSettings("timeZoneOffset"))

		'Load the Faq ID into the local field
		If Not IsPostBack Then
			'the FaqID was passed through the query string
			Try
				' A missing or non-numeric faqid makes Parse throw. The Catch then redirects, and
				' Redirect ends the response so nothing below runs.
				mintFaqID = Integer.Parse(Request.QueryString("faqid"))
			Catch
				Response.Redirect("DisplayFaqs.aspx")
			End Try

			'Store the Faq ID to view state
			ViewState("FaqID") = mintFaqID

			hlnkThreads.NavigateUrl = String.Format("DisplayPosts.aspx?faqid={0}", mintFaqID)
			' The link text wraps the FAQ name in full-width parentheses. If the lookup fails,
			' GetFaqName returns an empty string and the parentheses stay empty.
			hlnkThreads.Text = String.Format("スレッド({0})", GetFaqName(mintFaqID))
		Else
			'preserve the Faq ID from view state
			mintFaqID = CInt(ViewState("FaqID"))
		End If

	End Sub

	Private Sub btnRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegister.Click

		Dim strRedirect As String = "AddUser.aspx"

		Response.Redirect(strRedirect)

	End Sub

	Private Sub btnPost_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPost.Click
		' Validators also run on the server. Stop here if any required field or the email pattern
		' failed, which leaves their messages on the page.
		If Not Page.IsValid Then Exit Sub

		Dim strEmail As String = txtEmail.Text
		Dim strPassword As String = txtPassword.Text
		Dim intPostID As Integer = 0
		Dim intUserID As Integer = 0
		Dim intLastThreadID As Integer = 0
		Dim dtmLastPostDate As DateTime
		Dim dtmLastThreadDate As DateTime
		Dim dtmLastLogin As DateTime
		Dim dtmLastActivity As DateTime


		'Get password from tblUsers based on email
		Dim strDBPassword As String = String.Empty
		strDBPassword = GetPasswordByEmail(strEmail)
		' When no approved row matches the email, ExecuteScalar returns Nothing and CStr keeps it
		' Nothing. VB's string = treats that as equal to String.Empty, so unknown and unapproved
		' addresses get the same message.
		If strDBPassword = String.Empty Then
			lblMessage.Text = "メールアドレス未登録または未承認です！"
			Exit Sub
		ElseIf Not VerifyPassword(strPassword, strDBPassword) Then	'if the password is wrong
			lblMessage.Text = "パスワードが不一致です！"
			Exit Sub
		End If

		' Clear any message left over from an earlier failed attempt.
		lblMessage.Text = String.Empty

		'Check validity passed, so add the post and thread records

		'Get UserID by email
		intUserID = GetUserIDByEmail(strEmail)

		'Add the post
		Dim strSubject As String = txtSubject.Text
		' Worked example: with timeZoneOffset 9 and a server clock of 01:00, the post is stored as
		' 10:00 the same day. Each timestamp below calls Now separately, so the stored times can
		' differ slightly.
		dtmLastPostDate = DateTime.Now.AddHours(mintTimeZoneOffset)
		' The post row is inserted first because its new ID is the foreign key for the thread row
		' and the target of the later updates.
		intPostID = AddPostRec(mintFaqID, intUserID, strSubject, dtmLastPostDate)

		'Add the thread
		Dim strBody As String = ftbMessage.Text
		dtmLastThreadDate = DateTime.Now.AddHours(mintTimeZoneOffset)
		' The returned thread ID is needed next to point the post at its latest thread.
		intLastThreadID = AddThreadRec(intPostID, intUserID, strSubject, strBody, dtmLastThreadDate)

		'Update last thread ID and thread date in tblPosts
		UpdatePostsLastThreadID(intLastThreadID, dtmLastThreadDate, intPostID)

		'Update last post id and total posts in tblFaqs
		UpdateFaqLastPostID(intPostID, mintFaqID)

		'Update last login, last activity and total posts in tblUsers
		dtmLastLogin = DateTime.Now.AddHours(mintTimeZoneOffset)
		dtmLastActivity = DateTime.Now.AddHours(mintTimeZoneOffset)
		' Each of these writes opens and closes its own connection, so they commit one at a time
		' in this order.
		UpdateUsersTotalPosts(dtmLastLogin, dtmLastActivity, intUserID)

		'*** Send email notification ***
		Dim strFrom As String = System.Configuration.ConfigurationSettings.AppSettings("emailFrom")
		Dim strTo As String = System.Configuration.ConfigurationSettings.AppSettings("emailTo")
		Dim strSubject2 As String = "Access FAQ Post Notification"
		Dim strSmtpServer As String = System.Configuration.ConfigurationSettings.AppSettings("emailServer")

		Dim strBody2 As String = "新しいスレッドが投稿されました！" & _
			ControlChars.CrLf & "↓↓↓" & ControlChars.CrLf
		' mstrDomainName is joined with no separator, so the setting must end with a slash: "X/"
		' and faqid 3 give "X/DisplayPosts.aspx?faqid=3".
		strBody2 = strBody2 & String.Format("{0}DisplayPosts.aspx?faqid={1}", mstrDomainName, mintFaqID)

		' Mail is sent only after every database write above has returned. An empty emailServer
		' setting makes SendMail return without sending.
		SendMail(strFrom, strTo, strSubject2, strBody2, strSmtpServer)

		Dim strRedirect As String = String.Format("DisplayPosts.aspx?faqid={0}", mintFaqID)

		' Redirecting instead of re-rendering means a browser refresh reloads the list rather than
		' resubmitting the form.
		Response.Redirect(strRedirect)

	End Sub

	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

		' Cancel only runs on a postback, so mintFaqID here was restored from view state.
		Dim strRedirect As String = String.Format("DisplayPosts.aspx?faqid={0}", mintFaqID.ToString)

		Response.Redirect(strRedirect)

	End Sub

	''' <summary>
	''' Adds one to the FAQ's post counter and points it at the newest post. Returns the number of
	''' rows affected, which is 0 when no FAQ has that ID.
	''' </summary>
	Public Function UpdateFaqLastPostID(ByVal intLastPostID As Integer, ByVal intFaqID As Integer) As Integer

		Dim strSql As String = "UPDATE tblFaqs SET [TotalPosts] = [TotalPosts]+1, LastPostID = @LastPostID WHERE [FaqID] = @FaqID"

		Dim objConnection As New OleDbConnection(mstrConString)
		Dim objCommand As New OleDbCommand(strSql, objConnection)

		' OleDb binds parameters by position, not by name, so the Add calls must follow the order
		' of the placeholders in the SQL.
		objCommand.Parameters.Add("@LastPostID", intLastPostID)
		objCommand.Parameters.Add("@FaqID", intFaqID)

		objConnection.Open()
		Dim intRecordsAffected As Integer = objCommand.ExecuteNonQuery()
		objConnection.Close()

		Return intRecordsAffected

	End Function

	Public Function UpdatePostsLastThreadID(ByVal intThreadID As Integer, _
		ByVal dtmThreadDate As DateTime, ByVal intPostID As Integer) As Integer

		Dim strSql As String = "UPDATE tblPosts SET LastThreadID = @LastThreadID, " & _
			"ThreadDate = @ThreadDate WHERE [PostID] =@PostID"

		Dim objConnection As New OleDbConnection(mstrConString)
		Dim objCommand As New OleDbCommand(strSql, objConnection)

		objCommand.Parameters.Add("@LastThreadID", intThreadID)
		' The date is passed as text formatted by the server's current culture, and the database
		' converts it.
		objCommand.Parameters.Add("@ThreadDate", dtmThreadDate.ToString)
		objCommand.Parameters.Add("@PostID", intPostID)

		objConnection.Open()
		Dim intRecordsAffected As Integer = objCommand.ExecuteNonQuery()
		objConnection.Close()

		Return intRecordsAffected

	End Function

	''' <summary>
	''' Adds one to the user's post count and stamps both the login and activity times with the
	''' values the caller computed.
	''' </summary>
	Public Function UpdateUsersTotalPosts(ByVal dtmLastLogin As DateTime, _
		ByVal dtmLastActivity As DateTime, ByVal intUserID As Integer) As Integer

		Dim strSql As String = "UPDATE tblUsers SET [TotalPosts] = [TotalPosts]+1, " & _
			"LastLogin = @LastLogin, LastActivity = @LastActivity " & _
			"WHERE [UserID] = @UserID"

		Dim objConnection As New OleDbConnection(mstrConString)
		Dim objCommand As New OleDbCommand(strSql, objConnection)

		objCommand.Parameters.Add("@LastLogin", dtmLastLogin.ToString)
		objCommand.Parameters.Add("@LastActivity", dtmLastActivity.ToString)
		objCommand.Parameters.Add("@UserID", intUserID)

		objConnection.Open()
		Dim intRecordsAffected As Integer = objCommand.ExecuteNonQuery()
		objConnection.Close()

		Return intRecordsAffected

	End Function

	''' <summary>
	''' Inserts the post and returns its new autonumber ID.
	''' </summary>
	Public Function AddPostRec(ByVal intFaqID As Integer, ByVal intUserID As Integer, _
		ByVal strSubject As String, ByVal dtmPostDate As DateTime) As Integer

		Dim strSql As String = "INSERT INTO tblPosts ( [FaqID], [UserID], " & _
			"[Subject], [PostDate] ) VALUES " & _
			"(@FaqID, @UserID, @Subject, @PostDate)"

		' @@IDENTITY reports the last autonumber created on the same connection, so it must run on
		' objConnection after the insert and before Close.
		Dim strSelect As String = "SELECT @@IDENTITY AS LastID"

		Dim objConnection As New OleDbConnection(mstrConString)
		Dim objCommand As New OleDbCommand(strSql, objConnection)
		Dim objCommand2 As New OleDbCommand(strSelect, objConnection)

		objCommand.Parameters.Add("@FaqID", intFaqID)
		objCommand.Parameters.Add("@UserID", intUserID)
		objCommand.Parameters.Add("@Subject", strSubject)
		objCommand.Parameters.Add("@PostDate", dtmPostDate.ToString)

		objConnection.Open()
		Dim intRecordsAffected As Integer = objCommand.ExecuteNonQuery()
		' Only the new ID is returned; the insert's affected-row count is not used.
		Dim intNewPostID As Integer = CInt(objCommand2.ExecuteScalar)
		objConnection.Close()

		Return intNewPostID

	End Function

	Public Function AddThreadRec(ByVal intPostID As Integer, ByVal intUserID As Integer, _
		ByVal strSubject As String, ByVal strBody As String, _
		ByVal dtmThreadDate As DateTime) As Integer

		Dim strSql As String = "INSERT INTO tblThreads ( [PostID], [UserID], " & _
			"[Subject], [Body], [ThreadDate] ) VALUES " & _
			"(@PostID, @UserID, @Subject, @Body, @ThreadDate)"

		Dim strSelect As String = "SELECT @@IDENTITY AS LastID"

		Dim objConnection As New OleDbConnection(mstrConString)
		Dim objCommand As New OleDbCommand(strSql, objConnection)
		Dim objCommand2 As New OleDbCommand(strSelect, objConnection)

		objCommand.Parameters.Add("@PostID", intPostID)
		objCommand.Parameters.Add("@UserID", intUserID)
		objCommand.Parameters.Add("@Subject", strSubject)
		objCommand.Parameters.Add("@Body", strBody)
		objCommand.Parameters.Add("@ThreadDate", dtmThreadDate.ToString)

		objConnection.Open()
		Dim intRecordsAffected As Integer = objCommand.ExecuteNonQuery()
		Dim intNewThreadID As Integer = CInt(objCommand2.ExecuteScalar)
		objConnection.Close()

		Return intNewThreadID

	End Function

	''' <summary>
	''' Returns the stored password for an approved user, or Nothing when no approved row matches.
	''' If the email occurs more than once, only the first row's value is read.
	''' </summary>
	Public Function GetPasswordByEmail(ByVal strEmail As String) As String

		Dim strSql As String = "SELECT [Password] FROM tblUsers " & _
			"WHERE ([Email] = @Email AND [Approved] = True)"
		Dim objConnection As New OleDbConnection(mstrConString)
		Dim objCommand As New OleDbCommand(strSql, objConnection)

		objCommand.Parameters.Add("@Email", strEmail)

		objConnection.Open()
		Dim strReturnedPassword As String = CStr(objCommand.ExecuteScalar)
		objConnection.Close()

		Return strReturnedPassword

	End Function

	''' <summary>
	''' Unlike the password lookup, this query ignores Approved. btnPost only calls it after
	''' GetPasswordByEmail has found an approved row with that email.
	''' </summary>
	Public Function GetUserIDByEmail(ByVal strEmail As String) As Integer

		Dim strSql As String = "SELECT [UserID] FROM tblUsers WHERE [Email] = @Email"
		Dim objConnection As New OleDbConnection(mstrConString)
		Dim objCommand As New OleDbCommand(strSql, objConnection)

		objCommand.Parameters.Add("@Email", strEmail)

		objConnection.Open()
		' The value is converted to text and parsed back to Integer. If no row matched,
		' ExecuteScalar gives Nothing and Parse throws.
		Dim intReturnedUserID As Integer = Integer.Parse(CStr(objCommand.ExecuteScalar))
		objConnection.Close()

		Return intReturnedUserID

	End Function

	Public Function GetFaqName(ByVal intFaqID As Integer) As String

		Dim strSelect As String = "SELECT [Name] FROM tblFaqs WHERE [FaqID] = @FaqID"

		Dim objConnection As New OleDbConnection(mstrConString)
		Dim objCommand As New OleDbCommand(strSelect, objConnection)

		objCommand.Parameters.Add("@FaqID", intFaqID)

		Dim strFaqName As String
		' Any failure, including a bad connection string or an unreachable database, yields an
		' empty name instead of an exception, so the page still renders. Finally closes the
		' connection on both paths.
		Try
			objConnection.Open()
			strFaqName = CStr(objCommand.ExecuteScalar)
			objConnection.Close()
		Catch
			strFaqName = String.Empty
		Finally
			objConnection.Close()
		End Try

		Return strFaqName

	End Function

	Public Sub SendMail(ByVal strFrom As String, ByVal strTo As String, ByVal strSubject As String, _
		ByVal strBody As String, ByVal strSmtpServer As String)

		' An empty server setting turns off mail notification.
		If strSmtpServer.Length = 0 Then
			Exit Sub
		End If

		Dim objMail As New MailMessage()

		With objMail
			.From = strFrom
			.To = strTo
			.Subject = strSubject
			.BodyFormat = MailFormat.Text
			.Body = strBody
		End With

		' SmtpServer is a shared setting on SmtpMail, so it is set just before each send.
		SmtpMail.SmtpServer = strSmtpServer
		SmtpMail.Send(objMail)

	End Sub

End Class
