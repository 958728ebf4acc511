''' <summary>
''' Posts topics and replies through AddPost and AddReply on the running site, then reads the
''' results back from DisplayFaqs, DisplayPosts, DisplayThreads and the database. Category gives the
''' DisplayFaqs row of one category: group 1 is its first count, group 2 its second, and group 3 its
''' last cell.
''' </summary>
Public Class PostingTests

    Private Shared Function Category(ByVal intFaqID As Integer) As Match
        Return Regex.Match(GetPage("DisplayFaqs.aspx"), "faqid=" & intFaqID & """>[^<]+</a></td><td>(\d+)</td><td>(\d+)</td><td>([^<]*)</td>")
    End Function

    <Fact>
    Public Sub AConfirmedUserStartsATopic()
        Dim strEmail As String = NewUser(True)
        Dim strName As String = strEmail.Split("@"c)(0)
        Dim intTopics As Integer = CInt(Category(1).Groups(1).Value)
        ' Url is where the post landed after any redirect.
        Dim result As (Url As String, Html As String) = PostTopic(1, strEmail, "pw", "新規 " & strName)
        Assert.Equal(Root & "DisplayPosts.aspx?faqid=1", result.Url)
        ' Past the id and subject come author, replies and views, so a new topic reads its author,
        ' 0, 0.
        Assert.Equal({strName, "0", "0"}, ReadingTests.Topics(1).First(Function(t) t(1) = "新規 " & strName).Skip(2).Take(3))
        Dim faq As Match = Category(1)
        Assert.Equal(CStr(intTopics + 1), faq.Groups(1).Value)
        Assert.EndsWith(" by " & strName, faq.Groups(3).Value)
    End Sub

    <Fact>
    Public Sub AReplyShowsWithReAndMovesTheCounts()
        Dim topic As (Email As String, Name As String, Subject As String, PostID As String) = ReadingTests.NewTopic(3, "質問")
        Dim message As String() = ReadingTests.Messages(GetPage("DisplayThreads.aspx?faqid=3&postid=" & topic.PostID))(0)
        ' message(4) is the thread id from the first message's reply link.
        Dim strForm As String = GetPage(String.Format("AddReply.aspx?FaqID=3&PostID={0}&ThreadID={1}", topic.PostID, message(4)))
        Assert.Contains("value=""RE: " & topic.Subject & """", strForm)
        ' The body "1<2 & 3" must come back HTML-encoded.
        Assert.Contains("<span id=""lblBody"">" & topic.Subject & " の本文 1&lt;2 &amp; 3</span>", strForm)
        Dim intReplies As Integer = CInt(Category(3).Groups(2).Value)
        Dim result As (Url As String, Html As String) = ReadingTests.Reply(topic.Email, message)
        Assert.Equal(Root & "DisplayThreads.aspx?faqid=3&postid=" & topic.PostID, result.Url)
        Assert.Equal("RE: " & topic.Subject, ReadingTests.Messages(result.Html)(1)(1))
        Assert.Equal("1", ReadingTests.Topics(3).First(Function(t) t(0) = topic.PostID)(3))
        Assert.Equal(CStr(intReplies + 1), Category(3).Groups(2).Value)
        ' The user's count of 2 is the topic plus the reply.
        Assert.Equal(2L, Scalar("SELECT TotalPosts FROM tblUsers WHERE ScreenName = @p0", topic.Name))
    End Sub

    <Theory>
    <InlineData(False, "pw", "メールアドレス未登録または未承認です！", "メールアドレスが未登録または未承認です！")>
    <InlineData(True, "wrong", "パスワードが不一致です！", "パスワードが不一致です！")>
    Public Sub AnUnconfirmedAddressOrAWrongPasswordAddsNothing(ByVal blnConfirm As Boolean, ByVal strPassword As String, ByVal strPostMessage As String, ByVal strReplyMessage As String)
        Dim strEmail As String = NewUser(blnConfirm)
        Dim threads As Object = Scalar("SELECT Count(*) FROM tblThreads")
        Assert.Contains(strPostMessage, PostTopic(2, strEmail, strPassword, "拒否").Html)
        ' Ids 1 and 1 point the reply at an existing thread, so a refusal here, like the topic's,
        ' must leave tblThreads' count unchanged.
        Assert.Contains(strReplyMessage, Submit("AddReply.aspx?FaqID=2&PostID=1&ThreadID=1", "btnPost", "txtEmail", strEmail, "txtPassword", strPassword, "txtSubject", "拒否", "ftbMessage", "拒否").Html)
        Assert.Equal(threads, Scalar("SELECT Count(*) FROM tblThreads"))
    End Sub

End Class
