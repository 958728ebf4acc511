Imports System.Net

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The running site as site.sh starts it, its mail log and its database.
Public Module Site

    ''' <summary>
    ''' The address where the tests expect the site to be running.
    ''' </summary>
    Public Const Root As String = "http://127.0.0.1:8080/"
    ''' <summary>
    ''' Four levels above the test output folder; the database and the mail log are both found under
    ''' it.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../..")

    Public Function GetPage(ByVal strPath As String) As String
        ' UTF-8 decoding keeps the pages' Japanese text intact.
        Using client As New WebClient With {.Encoding = Text.Encoding.UTF8}
            Return client.DownloadString(Root & strPath)
        End Using
    End Function

    ' Fills in a page's form and presses a button, as a browser does; returns where it landed.
    Public Function Submit(ByVal strPath As String, ByVal strButton As String, ParamArray fields() As String) As (Url As String, Html As String)
        Dim form As New List(Of String)
        ' The regex requires the attributes in the order name, id, value.
        For Each m As Match In Regex.Matches(GetPage(strPath), "<input type=""hidden"" name=""(\w+)"" id=""\w+"" value=""([^""]*)""")
            form.Add(m.Groups(1).Value & "=" & Uri.EscapeDataString(m.Groups(2).Value))
        Next
        ' The button's name with any value tells ASP.NET which button was pressed.
        form.Add(strButton & "=x")
        ' Fields come in name and value pairs; an odd count overruns the array.
        For i As Integer = 0 To fields.Length - 1 Step 2
            form.Add(fields(i) & "=" & Uri.EscapeDataString(fields(i + 1)))
        Next
        Dim request As HttpWebRequest = CType(WebRequest.Create(Root & strPath), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        ' Values are escaped first, so "1<2 & 3" goes as 1%3C2%20%26%203 and cannot split the
        ' body.
        Dim body As Byte() = Text.Encoding.UTF8.GetBytes(String.Join("&", form))
        request.GetRequestStream().Write(body, 0, body.Length)
        Using response As WebResponse = request.GetResponse(), reader As New IO.StreamReader(response.GetResponseStream())
            Return (response.ResponseUri.ToString(), reader.ReadToEnd())
        End Using
    End Function

    ' A value from the site's database; @p0, @p1 ... stand for the values given.
    Public Function Scalar(ByVal strQuery As String, ParamArray values() As Object) As Object
        Using connection As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Folder & "/src/App_Data/faq.db")
            Dim command As New Mono.Data.Sqlite.SqliteCommand(strQuery, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            connection.Open()
            ' ExecuteScalar returns the first column of the first row, or Nothing with no row;
            ' SQLite counts come back as Long.
            Return command.ExecuteScalar()
        End Using
    End Function

    ' The link in the last registration mail sent to an address.
    Public Function MailedLink(ByVal strEmail As String) As String
        ' The log is split into mails, and the last one addressed to this address is kept, so a
        ' newer mail takes precedence over older ones.
        Dim mail As String = IO.File.ReadAllText(Folder & "/run/mail.log").Split({"MESSAGE FOLLOWS"}, StringSplitOptions.None).Last(Function(m) m.Contains("To: <" & strEmail & ">"))
        ' Value is empty when the mail holds no such link.
        Return Regex.Match(mail, "http://\S+ConfirmUser\.aspx\?UserID=\d+&Key=\w+").Value
    End Function

    Public Function Register(ByVal strHandleName As String, ByVal strEmail As String) As String
        Return Submit("AddUser.aspx", "btnRegister", "txtHandleName", strHandleName, "txtEmail", strEmail, "txtUserName", "名前", "txtPassword", "pw").Html
    End Function

    ' A new user, registered through AddUser and, when asked, confirmed by the mailed link; returns the address.
    Public Function NewUser(ByVal blnConfirm As Boolean) As String
        ' "u" plus 10 hex characters of a new GUID makes each call's name and address fresh.
        Dim strName As String = "u" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Register(strName, strName & "@example.com")
        ' Root is cut off because GetPage adds it again.
        If blnConfirm Then GetPage(MailedLink(strName & "@example.com").Substring(Root.Length))
        Return strName & "@example.com"
    End Function

    Public Function PostTopic(ByVal intFaqID As Integer, ByVal strEmail As String, ByVal strPassword As String, ByVal strSubject As String) As (Url As String, Html As String)
        Return Submit("AddPost.aspx?faqid=" & intFaqID, "btnPost", "txtEmail", strEmail, "txtPassword", strPassword, "txtSubject", strSubject, "ftbMessage", strSubject & " の本文 1<2 & 3")
    End Function

End Module
