Imports System
Imports System.Configuration
Imports System.Data

Imports System.Data.OleDb
Imports System.Web

Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Lets an approved user post a reply to a forum thread, then sends them back to the thread
''' listing. On first load, Page_Load reads FaqID, PostID and ThreadID from the query string and
''' stores them in ViewState. It also builds the navigation links and fills in the quoted reply and
''' its subject. On postback it restores the three IDs from ViewState so the button handlers can use
''' them. btnPost_Click checks the email and password, inserts the reply row, updates the post, FAQ
''' and user counters, mails a notification and redirects. Each data helper opens its own OleDb
''' connection from the connection string that Page_Load reads, so Page_Load must run before any of
''' them.
''' </summary>
Public Class AddReply
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents hlnkForums As HyperLink
    Protected WithEvents hlnkThreads As HyperLink
    Protected WithEvents hlnkReplies As HyperLink
    Protected WithEvents lblCurrentLink As Label
    Protected WithEvents lblReplyMessage As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Code Added"

    Protected WithEvents btnRegister As System.Web.UI.WebControls.Button
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RegularExpressionValidator1 As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ftbMessage As FreeTextBoxControls.FreeTextBox
    Protected WithEvents RequiredFieldValidator4 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents btnPost As System.Web.UI.WebControls.Button
    Protected WithEvents lblPostedBy As System.Web.UI.WebControls.Label
    Protected WithEvents lblSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblBody As System.Web.UI.WebControls.Label

    'VARIABLES
    Private mintFaqID, mintPostID, mintThreadID As Integer
    ''' <summary>
    ''' Read from app settings on every Page_Load; each data helper opens a fresh connection with
    ''' it.
    ''' </summary>
    Private mstrConString As String
    ''' <summary>
    ''' Placed directly before "DisplayThreads.aspx" in the notification link, so the setting needs
    ''' a trailing slash for the link to be well formed.
    ''' </summary>
    Private mstrDomainName As String

    'added for display date time correctly
    Private mintTimeZoneOffset As Integer = 0

#End Region

#Region "Page Load"


    'IF PAGE IS NOT LOADED PREVIOUSLY (IsPostBack = 0): 1) SHOW REPLY LINKS, FAQ TYPE, POSTED BY AND REPLY MESSAGE IN REPLY 2) SHOW SUBJECT IF REPLIED BEFORE
    'IF PAGE IS RELOADED (IsPostBack = 1): REMAINS CURRENT LINK AND RELATED FAQ TYPE AND REPLY MESSAGE IN REPLY
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'INIT PROPERTIES
        mstrConString = ConfigurationSettings.AppSettings("conStringFaq")
        ' Integer.Parse below throws when the timeZoneOffset setting is missing or not a whole
        ' number, so the page cannot load without it.
        mstrDomainName = ConfigurationSettings.AppSettings("domainName")

        'added for display date time correctly
        mintTimeZoneOffset = Integer.Parse(ConfigurationSettings.AppSettings("timeZoneOffset"))

        ' Fields start empty on every request, so the first load takes the IDs from the query
        ' string and keeps them in ViewState, and postbacks read them back in the Else branch.
        If Not IsPostBack Then
            'CHECK WHERE THE USER COMES FROM
            Try
                ' Int32.Parse throws on a missing or non-numeric value, so any bad ID sends the
                ' user to DisplayFaqs.aspx instead of showing the form.
                mintFaqID = Int32.Parse(Request.QueryString("FaqID"))
                mintPostID = Int32.Parse(Request.QueryString("PostID"))
                mintThreadID = Int32.Parse(Request.QueryString("ThreadID"))
            Catch
                Response.Redirect("DisplayFaqs.aspx")
            End Try

            'FIRST CACHE FAQID, POSTID AND THREADID FOR 2ND PAGE LOAD
            ViewState("FaqID") = mintFaqID '---- NEED
            ViewState("PostID") = mintPostID '---- NEED
            ViewState("ThreadID") = mintThreadID '---- NEED

            'MAKE REPLY HLINKS BASED ON FAQID
            hlnkThreads.NavigateUrl = String.Format("DisplayPosts.aspx?faqid={0}", mintFaqID)
            ' GetFaqName returns Nothing when the FaqID has no row, and String.Format then leaves
            ' the parentheses empty.
            hlnkThreads.Text = String.Format("スレッド({0})", GetFaqName(mintFaqID))
            hlnkReplies.NavigateUrl = String.Format("DisplayThreads.aspx?faqid={0}&postid={1}", mintFaqID, mintPostID)

            'CHECK IF THIS THREAD IS REPLIED BEFORE AND SHOW REPLY INFO
            Dim drReader As OleDbDataReader, strQuery As String
            ' Joins the thread to its author so the quoted reply can show the screen name.
            strQuery = "SELECT t.Subject, t.Body, t.ThreadDate, u.ScreenName FROM tblThreads As t INNER JOIN tblUsers As u ON t.UserID = u.UserID WHERE t.ThreadID = @ThreadID"
            drReader = FindReplyThreadByThreadID(strQuery, mintThreadID)
            ' If no thread matches, the labels and subject box keep their markup defaults, and the
            ' reader is still closed below.
            If drReader.Read Then
                ' {1:g} formats the date with the current culture's general short date and time
                ' pattern.
                lblPostedBy.Text = String.Format("{0} on {1:g}", Server.HtmlEncode(drReader("ScreenName")), drReader("ThreadDate"))
                lblSubject.Text = Server.HtmlEncode(drReader("Subject"))
                lblBody.Text = Server.HtmlEncode(drReader("Body"))

                'PREFIX "RE: " IF ORIGINAL SUBJECT IS NOT ALREADY PREFIXED WITH "RE: "
                Dim strOriginalSubject As String
                strOriginalSubject = drReader("Subject")
                ' The check is case-sensitive and looks for "RE:" with no space. So "Setup"
                ' becomes "RE: Setup" and "RE: Setup" stays as it is, but "Re: Setup" becomes "RE:
                ' Re: Setup".
                If strOriginalSubject.StartsWith("RE:") Then
                    txtSubject.Text = strOriginalSubject
                Else
                    txtSubject.Text = "RE: " & strOriginalSubject
                End If

            End If
            ' The reader was opened with CloseConnection, so this also closes the connection
            ' opened in FindReplyThreadByThreadID.
            drReader.Close()
        Else
            'RE-CACHE FAQID, POSTID AND THREADID FOR CURRENT LINK AND RELATED FAQ TYPE
            mintFaqID = ViewState("FaqID")
            mintPostID = ViewState("PostID")
            mintThreadID = ViewState("ThreadID")
        End If
    End Sub


#End Region

#Region "Session Functions"

    'LINK TO REGISTER PAGE
    Private Sub btnRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegister.Click
        Dim strPage As String
        strPage = "AddUser.aspx"
        Response.Redirect(strPage)
    End Sub

    'POST REPLY IF AUTHORIZED: UPDATE TOTALTHREADS(POST).TOTALREPLIES(THREAD).LASTTHREADID(POST).USER.LASTLOGIN.LASTACTIVITY.TOTALPOSTS(USER)
    Private Sub btnPost_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPost.Click
        ' Stops when any of the page's validators fails, before the database is touched.
        If Not Page.IsValid Then Exit Sub
        Dim strEmail As String, strPassword As String, strPasswordInDB As String
        Dim intUserID As Integer
        Dim strSubject As String, strBody As String
        Dim dtmThreadDate, dtmLastLogin, dtmLastActivity As DateTime
        Dim intThreadID As Integer
        Dim strFromAddr As String, strToAddr As String, strSubject2 As String, strBody2 As String, strSmtpServer As String

        strEmail = txtEmail.Text.Trim()
        strPassword = txtPassword.Text.Trim()

        'CHECK IF AUTHORIZED USER: IF EMAIL SUBMITTED IS NOT IN DB OR PASSWORD DOESN'T MATCH, NOT POST REPLY AND DISPLAY ERROR MESSAGE
        strPasswordInDB = String.Empty
        ' GetPasswordByEmail returns Nothing when no approved user has this email. In VB, Nothing
        ' compares equal to String.Empty, so that case lands in the first branch.
        strPasswordInDB = GetPasswordByEmail(strEmail)
        If strPasswordInDB = String.Empty Then
            lblMessage.Text = "メールアドレスが未登録または未承認です！"
            Exit Sub
        ElseIf Not VerifyPassword(strPassword, strPasswordInDB) Then
            lblMessage.Text = "パスワードが不一致です！"
            Exit Sub
        Else
            lblMessage.Text = String.Empty
        End If

        ' Runs only after the checks above, so a row with this email exists; the new thread row
        ' needs its user ID.
        intUserID = GetUserIDByEmail(strEmail)
        strSubject = txtSubject.Text
        strBody = ftbMessage.Text
        'added for display date time correctly
        dtmThreadDate = DateTime.Now.AddHours(mintTimeZoneOffset)
        ' The insert must come first, because its returned identity becomes the parent post's
        ' LastThreadID in the next call. Each update commits on its own connection, so an
        ' exception part-way leaves the earlier writes in place.
        intThreadID = AddThreadRec(mintPostID, intUserID, strSubject, strBody, dtmThreadDate)
        UpdatePostsTotalReplies(intThreadID, dtmThreadDate, mintPostID)
        UpdateFaqsTotalThreads(mintFaqID)
        'added for display date time correctly
        dtmLastLogin = DateTime.Now.AddHours(mintTimeZoneOffset)
        dtmLastActivity = DateTime.Now.AddHours(mintTimeZoneOffset)
        UpdateUsersTotalPosts(dtmLastLogin, dtmLastActivity, intUserID)

        'SEND EMAIL NOTIFICATION
        strFromAddr = ConfigurationSettings.AppSettings("emailFrom")
        strToAddr = ConfigurationSettings.AppSettings("emailTo")
        strSubject2 = "Access FAQ Reply Notification"
        strSmtpServer = ConfigurationSettings.AppSettings("emailServer")

        ' The body has three lines: a fixed notice, a fixed marker line, and a link built from
        ' domainName plus the thread page for this FAQ and post.
        strBody2 = "新しい返答が投稿されました！" & vbNewLine
        strBody2 = strBody2 & "↓↓↓" & vbNewLine
        strBody2 = strBody2 & String.Format("{0}DisplayThreads.aspx?faqid={1}&postid={2}", mstrDomainName, mintFaqID, mintPostID)

        ' Sent after all the database writes, so a mail failure happens after the reply is saved.
        ' An empty emailServer setting skips sending.
        SendMail(strFromAddr, strToAddr, strSubject2, strBody2, strSmtpServer)

        Dim strPage As String
        strPage = String.Format("DisplayThreads.aspx?faqid={0}&postid={1}", mintFaqID, mintPostID)
        ' Returns the user to the reply list for the same FAQ and post.
        Response.Redirect(strPage)
    End Sub

    'BACK TO DISPLAY POST PAGE AFTER POST IF NOT DO NOT POST ANYTHING AS CANCEL
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Dim strPage As String
        ' Relies on mintFaqID as restored from ViewState in Page_Load; nothing is written to the
        ' database.
        strPage = String.Format("DisplayPosts.aspx?faqid={0}", mintFaqID.ToString())
        Response.Redirect(strPage)
    End Sub

    ''' <summary>
    ''' Adds one to the FAQ's thread counter. Returns the rows affected, which is 0 when the FaqID
    ''' does not exist; btnPost_Click ignores the result.
    ''' </summary>
    Public Function UpdateFaqsTotalThreads(ByVal intFaqID As Integer) As Integer
        Dim strUpdate As String
        Dim cmdFaqs As OleDbCommand, cn As OleDbConnection
        Dim intRowsAffected As Integer

        strUpdate = "UPDATE tblFaqs SET [TotalThreads] = [TotalThreads]+1 " & _
                "WHERE FaqID = @FaqID"
        cn = New OleDbConnection(mstrConString)
        cmdFaqs = New OleDbCommand(strUpdate, cn)
        cmdFaqs.Parameters.Add("@FaqID", intFaqID)
        cn.Open()
        intRowsAffected = cmdFaqs.ExecuteNonQuery()
        cn.Close()
        Return intRowsAffected
    End Function

    ''' <summary>
    ''' Records the new reply as the post's latest and adds one to its reply count. OleDb binds
    ''' parameters by position, so the Add calls must match the placeholder order in the SQL:
    ''' LastThreadID, ThreadDate, PostID.
    ''' </summary>
    Public Function UpdatePostsTotalReplies(ByVal intThreadID As Integer, ByVal dtmThreadDate As DateTime, ByVal intPostID As Integer) As Integer
        Dim strUpdate As String
        Dim cn As OleDbConnection, cmdPosts As OleDbCommand
        Dim intRowsAffected As Integer

        strUpdate = "UPDATE tblPosts SET LastThreadID = @LastThreadID, ThreadDate = @ThreadDate, " & _
                "[TotalReplies] = [TotalReplies]+1 WHERE PostID = @PostID"
        cn = New OleDbConnection(mstrConString)
        cmdPosts = New OleDbCommand(strUpdate, cn)
        cmdPosts.Parameters.Add("@LastThreadID", intThreadID)
        ' The date is sent as text in the current culture's format, not as a DateTime value.
        cmdPosts.Parameters.Add("@ThreadDate", dtmThreadDate.ToString())
        cmdPosts.Parameters.Add("@PostID", intPostID)
        cn.Open()
        intRowsAffected = cmdPosts.ExecuteNonQuery()
        cn.Close()
        Return intRowsAffected
    End Function

    Public Function UpdateUsersTotalPosts(ByVal dtmLastLogin As DateTime, ByVal dtmLastActivity As DateTime, ByVal intUserID As Integer) As Integer
        Dim strUpdate As String
        Dim cn As OleDbConnection, cmdUsers As OleDbCommand
        Dim intRowsAffected As Integer

        ' Each reply counts as one more post for the user and refreshes both timestamps. The Add
        ' calls below follow the placeholder order.
        strUpdate = "UPDATE tblUsers SET [TotalPosts] = [TotalPosts]+1, LastLogin = @LastLogin, LastActivity = @LastActivity " & _
                "WHERE [UserID] = @UserID"
        cn = New OleDbConnection(mstrConString)
        cmdUsers = New OleDbCommand(strUpdate, cn)
        cmdUsers.Parameters.Add("@LastLogin", dtmLastLogin.ToString())
        cmdUsers.Parameters.Add("@LastActivity", dtmLastActivity.ToString())
        cmdUsers.Parameters.Add("@UserID", intUserID)
        cn.Open()
        intRowsAffected = cmdUsers.ExecuteNonQuery()
        cn.Close()
        Return intRowsAffected
    End Function

    'ADD THREADS (REPLY)
    Public Function AddThreadRec(ByVal intPostID As Integer, ByVal intUserID As Integer, ByVal strSubject As String, ByVal strBody As String, ByVal dtmThreadDate As DateTime) As Integer
        Dim strInsert As String, strGetID As String
        Dim cn As OleDbConnection, cmdThreads As OleDbCommand, cmdGetID As OleDbCommand
        Dim intRowsAffected, intThreadID As Integer

        ' Parameters are added in the same order as the VALUES list because OleDb binds them by
        ' position.
        strInsert = "INSERT INTO tblThreads ( [PostID], [UserID], [Subject], [Body], [ThreadDate] )" & _
                " VALUES (@PostID, @UserID, @Subject, @Body, @ThreadDate)"

        ' @@IDENTITY gives the last identity value generated on this connection, so it must run on
        ' the same open connection right after the insert, before cn.Close.
        strGetID = "SELECT @@IDENTITY AS LastID;"

        cn = New OleDbConnection(mstrConString)
        cmdThreads = New OleDbCommand(strInsert, cn)
        cmdGetID = New OleDbCommand(strGetID, cn)

        cmdThreads.Parameters.Add("@PostID", intPostID)
        cmdThreads.Parameters.Add("@UserID", intUserID)
        cmdThreads.Parameters.Add("@Subject", strSubject)
        cmdThreads.Parameters.Add("@Body", strBody)
        cmdThreads.Parameters.Add("@ThreadDate", dtmThreadDate.ToString())

        cn.Open()
        intRowsAffected = cmdThreads.ExecuteNonQuery()
        ' The scalar is converted implicitly to Integer and returned as the new ThreadID.
        intThreadID = cmdGetID.ExecuteScalar()
        cn.Close()
        Return intThreadID
    End Function

    'AUTHORISE USER IF THERE IS AN APPROVED RECORD OF THE EMAIL AND PASSWORD SUBMITTED
    Public Function GetPasswordByEmail(ByVal strEmail As String) As String
        'Searches for an approved user record of the email provided and returns
        'the result as a string containing the user password or a blank string
        Dim strSelect As String, cmdUser As OleDbCommand, cn As OleDbConnection, strResult As String

        ' Only approved users match. Returns the stored password, or Nothing when no row matches,
        ' which the caller treats as unknown or unapproved.
        strSelect = "SELECT [Password] FROM tblUsers WHERE ([Email] = @Email AND [Approved] = True)"
        cn = New OleDbConnection(mstrConString)
        cmdUser = New OleDbCommand(strSelect, cn)
        cmdUser.Parameters.Add("@Email", strEmail)
        cn.Open()
        strResult = cmdUser.ExecuteScalar()
        cn.Close()
        Return strResult
    End Function

    Public Function GetUserIDByEmail(ByVal strEmail As String) As Integer
        Dim strSelect As String, cmdUser As OleDbCommand, cn As OleDbConnection, intResult As Integer

        ' There is no Approved filter here; btnPost_Click calls this only after GetPasswordByEmail
        ' has found an approved row for the same email.
        strSelect = "SELECT [UserID] FROM tblUsers WHERE [Email] = @Email"
        cn = New OleDbConnection(mstrConString)
        cmdUser = New OleDbCommand(strSelect, cn)
        cmdUser.Parameters.Add("@Email", strEmail)
        cn.Open()
        ' Int32.Parse throws if no row matches, because ExecuteScalar then returns Nothing.
        intResult = Int32.Parse(cmdUser.ExecuteScalar())
        cn.Close()
        Return intResult
    End Function

    ''' <summary>
    ''' Returns an open reader. The connection stays open until the caller closes the reader, which
    ''' CloseConnection ties to the connection.
    ''' </summary>
    Public Function FindReplyThreadByThreadID(ByVal strQuery As String, ByVal intThreadID As Integer) As OleDbDataReader
        Dim cmdReplyThread As OleDbCommand
        Dim cn As New OleDbConnection(mstrConString)
        cmdReplyThread = New OleDbCommand(strQuery, cn)
        cmdReplyThread.Parameters.Add("@ThreadID", intThreadID)
        cn.Open()
        Return cmdReplyThread.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    Public Function GetFaqName(ByVal intFaqID As Integer) As String
        'Returns the name of the faq type given its ID
        Dim strSelect As String, cmdFaq As OleDbCommand, cn As OleDbConnection, strResult As String

        strSelect = "SELECT [Name] FROM tblFaqs WHERE [FaqID] = @FaqID"
        cn = New OleDbConnection(mstrConString)
        cmdFaq = New OleDbCommand(strSelect, cn)
        cmdFaq.Parameters.Add("@FaqID", intFaqID)
        cn.Open()
        ' Nothing when the FaqID has no row; Page_Load shows that as an empty name.
        strResult = cmdFaq.ExecuteScalar()
        cn.Close()
        Return strResult
    End Function

    Public Sub SendMail(ByVal strFrom As String, ByVal strTo As String, ByVal strSubject As String, ByVal strBody As String, ByVal strSmtpServer As String)
        Dim objMail As MailMessage

        ' An empty server setting turns notifications off before any message is built.
        If strSmtpServer.Length = 0 Then Exit Sub

        objMail = New MailMessage
        With objMail
            .From = strFrom
            .To = strTo
            .Subject = strSubject
            .BodyFormat = MailFormat.Text
            .Body = strBody
        End With

        ' SmtpMail.SmtpServer is shared across the application, so it is set right before each
        ' send.
        SmtpMail.SmtpServer = strSmtpServer
        SmtpMail.Send(objMail)
    End Sub

#End Region
End Class
