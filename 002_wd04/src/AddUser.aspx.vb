Imports System.Configuration
Imports System.Web.Mail
Imports System.Data.OleDb

''' <summary>
''' Registers a new user for the FAQ site. On submit, it rejects a handle name or email address
''' already in tblUsers. Otherwise it inserts the user with a random confirmation key and mails a
''' link carrying the new user ID and that key. Page_Load reads the connection string and site
''' address on every request, before either button handler runs. btnRegister_Click calls
''' VerifyEmailOrHandleName, then InsertUsers, whose returned ID goes into the link, then SendMail,
''' and each data method opens and closes its own OleDb connection.
''' </summary>
Public Class AddUser
	Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Protected WithEvents lblCurrentLink As System.Web.UI.WebControls.Label
	Protected WithEvents btnRegister As System.Web.UI.WebControls.Button
	Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
	Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtHandleName As System.Web.UI.WebControls.TextBox
	Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
	Protected WithEvents txtUserName As System.Web.UI.WebControls.TextBox
	Protected WithEvents Label1 As System.Web.UI.WebControls.Label
	Protected WithEvents hlnkForums As System.Web.UI.WebControls.HyperLink
	Protected WithEvents RegularExpressionValidator1 As System.Web.UI.WebControls.RegularExpressionValidator
	Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
	Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
	Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
	Protected WithEvents RequiredFieldValidator4 As System.Web.UI.WebControls.RequiredFieldValidator
	Protected WithEvents btnCancel As System.Web.UI.WebControls.Button

	'NOTE: The following placeholder declaration is required by the Web Form Designer.
	'Do not delete or move it.
	Private designerPlaceholderDeclaration As System.Object

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	Private mstrConString As String, mstrDomainName As String
	''' <summary>
	''' Hours added to the server clock for DateCreated; it stays 0 here, so the stored time is the
	''' server's local time.
	''' </summary>
	Private mintTimeZoneOffset As Integer = 0

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'Retrieve setting from web.config
		mstrConString = ConfigurationSettings.AppSettings("conStringFaq")
		' This value is joined directly in front of "ConfirmUser.aspx" in the mail body, so it
		' must already end with a path separator.
		mstrDomainName = ConfigurationSettings.AppSettings("domainName")
	End Sub

	Private Sub btnRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegister.Click
		' IsValid reflects the required-field and expression validators, so invalid input stops
		' here before any database access.
		If Not Page.IsValid Then Exit Sub
		Dim intRowCount As Integer
		Dim strHandleName As String = txtHandleName.Text
		Dim strEmailAddress As String = txtEmail.Text
		' The count covers rows matching either value, so a new handle name with an email address
		' already in use still returns 1 and blocks registration.
		intRowCount = VerifyEmailOrHandleName(strEmailAddress, strHandleName)
		If (intRowCount > 0) Then
			lblMessage.Text = "ハンドル名｜メールアドレスがすでに登録されています！"
		Else
			Dim strUserName As String = txtUserName.Text
			Dim strPassword As String = txtPassword.Text
			Dim intUserID As Integer
			Dim dtmDateCreated As DateTime
			dtmDateCreated = DateTime.Now.AddHours(mintTimeZoneOffset)
			' Only the mailed link carries this key, so only the mail's reader can confirm the user.
			Dim strConfirmKey As String = Guid.NewGuid().ToString("N")
			' The returned identity becomes the UserID in the confirmation link, so it must be the
			' row just inserted.
			intUserID = InsertUsers(strUserName, strHandleName, strPassword, strEmailAddress, dtmDateCreated, strConfirmKey)

			Dim strMessage As String
			Dim strEmailFrom As String, strEmailTo As String, strEmailBCC As String, strEmailSubject As String
			Dim strEmailBody As String, strEmailServer As String
			strEmailFrom = ConfigurationSettings.AppSettings("emailFrom")
			strEmailTo = strEmailAddress
			' The configured emailTo address is placed in Bcc, so it receives a hidden copy of
			' every registration mail.
			strEmailBCC = ConfigurationSettings.AppSettings("emailTo")
			strEmailSubject = "Access FAQ Registration"
			strEmailServer = ConfigurationSettings.AppSettings("emailServer")

			strEmailBody = "下記URLをクリックして確認のメールを受信したことを" & vbNewLine
			strEmailBody &= "通知してください." & vbNewLine
			strEmailBody &= "↓↓↓" & vbNewLine
			' With a new ID of 42, the query part becomes UserID=42&Key= followed by the 32 hex
			' digits of the "N" format GUID, which has no hyphens.
			strEmailBody &= String.Format("{0}ConfirmUser.aspx?UserID={1}&Key={2}", mstrDomainName, intUserID, strConfirmKey)
			' SendMail returns without sending when emailServer is empty, and it catches send
			' errors, so the success text below still appears while the inserted row remains.
			SendMail(strEmailFrom, strEmailTo, strEmailBCC, strEmailSubject, strEmailBody, strEmailServer)

			strMessage = "ユーザー情報をデータベースに登録しました！<br><br>"
			strMessage &= "ユーザー登録を完了させるには、メールにて送信された<br>"
			strMessage &= "登録確認通知書の返信用のURLをクリックしてください。"
			lblMessage.Text = strMessage
		End If
	End Sub

	''' <summary>
	''' Redirect ends the current response, so nothing after it runs.
	''' </summary>
	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
		Dim strUrl As String = "DisplayFaqs.aspx"
		Response.Redirect(strUrl)
	End Sub

	Public Function InsertUsers(ByVal strUserName As String, _
								ByVal strScreenName As String, _
								ByVal strPassword As String, _
								ByVal strEmail As String, _
								ByVal dtmDateCreated As DateTime, _
								ByVal strConfirmKey As String) As Integer

		Dim strQuery As String, strQueryID As String
		Dim intRowsAffected, intNewID As Integer

		'Initialize insert statement
		strQuery = "INSERT INTO tblUsers ( [UserName], [ScreenName], [Password], [Email], [DateCreated], [ConfirmKey] ) " & _
				   "VALUES (@UserName, @ScreenName, @Password, @Email, @DateCreated, @ConfirmKey)"
		' @@IDENTITY gives the last identity generated on the current connection, so it must run
		' on the same open connection straight after the insert.
		strQueryID = "SELECT @@IDENTITY AS LastID"

		'Set Connect Component
		Dim objConnection As OleDbConnection = New OleDbConnection(mstrConString)
		Dim objCmdInsert As OleDbCommand = New OleDbCommand(strQuery, objConnection)
		Dim objCmdSelectID As OleDbCommand = New OleDbCommand(strQueryID, objConnection)
		' OleDb binds parameters by position rather than by name, so these Add calls must follow
		' the placeholder order in the INSERT statement.
		objCmdInsert.Parameters.Add("@UserName", strUserName)
		objCmdInsert.Parameters.Add("@ScreenName", strScreenName)
		objCmdInsert.Parameters.Add("@Password", HashPassword(strPassword))
		objCmdInsert.Parameters.Add("@Email", strEmail)
		objCmdInsert.Parameters.Add("@DateCreated", dtmDateCreated.ToString())
		objCmdInsert.Parameters.Add("@ConfirmKey", strConfirmKey)

		'Starting the connection process
		objConnection.Open()

		'insert records
		intRowsAffected = objCmdInsert.ExecuteNonQuery()
		' ExecuteScalar returns an Object, which is converted implicitly to Integer on assignment.
		intNewID = objCmdSelectID.ExecuteScalar()

		'End connect process
		objConnection.Close()
		Return intNewID

	End Function

	Public Function VerifyEmailOrHandleName(ByVal strEmail As String, _
											ByVal strHandleName As String) As Integer
		Dim strQuery As String
		Dim intRowCount As Integer

		' Perform an aggregate query to determine how many
		'   records are present for the specified email address
		'   or handle name
		strQuery = "SELECT Count([UserID]) AS CountOfUser " & _
				   "FROM tblUsers " & _
				   "WHERE ([ScreenName] = @HandleName OR [Email] = @Email)"

		Dim objConnection As OleDbConnection = New OleDbConnection(mstrConString)
		Dim objCommand As OleDbCommand = New OleDbCommand(strQuery, objConnection)

		' Parameters are bound by position here too: the handle name goes first, matching the
		' ScreenName placeholder that comes before Email.
		objCommand.Parameters.Add("@HandleName", strHandleName)
		objCommand.Parameters.Add("@Email", strEmail)

		' Count always yields one row, so the scalar read next is a number, converted through CStr
		' and Integer.Parse; a result of 0 means both values are unused.
		objConnection.Open()

		'Get row count
		intRowCount = Integer.Parse(CStr(objCommand.ExecuteScalar()))
		objConnection.Close()
		Return intRowCount
	End Function

	Public Sub SendMail(ByVal strFrom As String, _
						ByVal strTo As String, _
						ByVal strBCC As String, _
						ByVal strSubject As String, _
						ByVal strBody As String, _
						ByVal strSmtpServer As String)
		'
		'	送信先情報を  ＊＊＊　すべて必ず埋めてください
		'	空データのままメール送信は行わないでください
		'　発信するドメインはWebserverの管理権限のあるドメインを
		'　使用してください.
		' 
		'	strFrom :	"user@xxx.yy"
		'	strTo   :	"user@xxx.yy"
		'	strSubject:	"メールタイトル"
		'	strBody:	"ABCDEFG/n11111111/n22222222.."
		'	strSmtpServer :  "www.xxx.yy"
		'
		If (strSmtpServer.Length = 0) Then
			' 料金が払ってないので SMTP サーバーが取得できていない.
			' ライブドアSMTP などを検討してください.
			Exit Sub
		End If

		Dim Message As MailMessage = New MailMessage()

		' Every field is copied from the parameters as given, and an empty Bcc comes from an unset
		' emailTo setting.
		With Message
			.From = strFrom
			.To = strTo
			.Bcc = strBCC
			.Subject = strSubject
			.BodyFormat = MailFormat.Text   ' text only
			.Body = strBody
		End With

		' SMTP SERVER
		SmtpMail.SmtpServer = strSmtpServer

		' 送信実行  (送信エラーにはTRY/CATCHをうまく利用してください
		' 認証付エラーなど必ず発生するものです.
		'
		' かなりよく発生するエラーとしては 
		'	SMTP SERVER 未設定.  " "が多い.  地方では料金が支払われていない
		'	ドメインが不正. web サーバー管理しているドメインを使用して
		'	FROM メールアドレスの不正
		'	web サーバー管理者の許可がないPCからメールを送信している.
		'
		Try
			' Any send failure is written into the page output instead of being rethrown, so the
			' caller cannot tell whether the mail went out.
			SmtpMail.Send(Message)
		Catch e As Exception
			Response.Write("Webメールを送信できませんでした!  " & e.Message)
		End Try

	End Sub

End Class
