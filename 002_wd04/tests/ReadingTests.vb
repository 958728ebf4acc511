''' <summary>
''' Reads the forum's topic and message lists by matching the pages' HTML with regexes, one string
''' array per row, and starts topics and replies for these tests and PostingTests. Each array holds
''' the regex groups in order, so an index is a column.
''' </summary>
Public Class ReadingTests

    ' Subject, author, replies, views and last message of each topic that DisplayPosts lists.
    Friend Shared Function Topics(ByVal intFaqID As Integer) As List(Of String())
        ' Index 0 is the post id, ahead of the columns named above.
        Return Regex.Matches(GetPage("DisplayPosts.aspx?faqid=" & intFaqID), "<td><a href='DisplayThreads\.aspx\?faqid=" & intFaqID & "&postid=(\d+)'>([^<]*)</a></td><td>([^<]*)</td><td>(\d+)</td><td>(\d+)</td><td>([^<]*)</td>").Cast(Of Match)().Select(Function(m) m.Groups.Cast(Of Group)().Skip(1).Select(Function(g) g.Value).ToArray()).ToList()
    End Function

    ' Author, subject and reply link ids of each message that DisplayThreads shows.
    Friend Shared Function Messages(ByVal strHtml As String) As List(Of String())
        ' Indexes 2 to 4 are the FaqID, PostID and ThreadID of the reply link.
        Return Regex.Matches(strHtml, "<td>([^<]*)<br>\s*登録: [^<]+<br>\s*投稿数: \d+</td><td><b>([^<]*)</b> \([^<]+\)<br>\s*[^<]*<br>\s*<a href='AddReply\.aspx\?FaqID=(\d+)&PostID=(\d+)&ThreadID=(\d+)'>").Cast(Of Match)().Select(Function(m) m.Groups.Cast(Of Group)().Skip(1).Select(Function(g) g.Value).ToArray()).ToList()
    End Function

    Friend Shared Function Reply(ByVal strEmail As String, ByVal message As String()) As (Url As String, Html As String)
        ' The ids come from a Messages row, and "pw" is the password that NewUser registers.
        Return Submit(String.Format("AddReply.aspx?FaqID={0}&PostID={1}&ThreadID={2}", message(2), message(3), message(4)), "btnPost", "txtEmail", strEmail, "txtPassword", "pw", "ftbMessage", "返信の本文")
    End Function

    ' A new confirmed user starts the topic "word name" through AddPost.
    Friend Shared Function NewTopic(ByVal intFaqID As Integer, ByVal strWord As String) As (Email As String, Name As String, Subject As String, PostID As String)
        Dim strEmail As String = NewUser(True)
        Dim strName As String = strEmail.Split("@"c)(0)
        Dim strSubject As String = strWord & " " & strName
        PostTopic(intFaqID, strEmail, "pw", strSubject)
        ' The subject ends with the user's GUID-based name, so the first match is this topic's
        ' row.
        Return (strEmail, strName, strSubject, Topics(intFaqID).First(Function(t) t(1) = strSubject)(0))
    End Function

    <Fact>
    Public Sub DisplayPostsListsTopicsLatestActiveFirst()
        Dim first As (Email As String, Name As String, Subject As String, PostID As String) = NewTopic(4, "先")
        PostTopic(4, first.Email, "pw", "後 " & first.Name)
        ' Dates are kept to the second: the reply comes a second after the second topic.
        Threading.Thread.Sleep(1100)
        Reply(first.Email, Messages(GetPage("DisplayThreads.aspx?faqid=4&postid=" & first.PostID))(0))
        Dim rows As List(Of String()) = Topics(4)
        ' The older topic leads once it has a reply: 1 reply and 2 views, one from the page read
        ' for the reply and one from the page the reply landed on.
        Assert.Equal({first.PostID, first.Subject, first.Name, "1", "2"}, rows(0).Take(5))
        Assert.Equal({"後 " & first.Name, first.Name, "0", "0"}, rows(1).Skip(1).Take(4))
        Assert.Matches("^\d{4}/\d\d/\d\d \d+:\d\d:\d\d by " & first.Name & "$", rows(0)(5))
    End Sub

    <Fact>
    Public Sub DisplayThreadsShowsTheMessagesInOrderAndCountsEachVisit()
        Dim topic As (Email As String, Name As String, Subject As String, PostID As String) = NewTopic(5, "読む")
        Dim strPage As String = "DisplayThreads.aspx?faqid=5&postid=" & topic.PostID
        Reply(topic.Email, Messages(GetPage(strPage))(0))
        ' Views are read after the reply, so only the next GET should add one.
        Dim intViews As Integer = CInt(Topics(5).First(Function(t) t(0) = topic.PostID)(4))
        Dim strHtml As String = GetPage(strPage)
        Assert.Contains("<h2>" & topic.Subject & "</h2>", strHtml)
        Assert.Contains(topic.Subject & " の本文 1&lt;2 &amp; 3<br>", strHtml)
        Dim rows As List(Of String()) = Messages(strHtml)
        Assert.Equal({topic.Subject, "RE: " & topic.Subject}, rows.Select(Function(r) r(1)))
        For Each r As String() In rows
            Assert.Equal({topic.Name, "5", topic.PostID}, {r(0), r(2), r(3)})
        Next
        ' Later messages carry higher thread ids.
        Assert.True(CInt(rows(0)(4)) < CInt(rows(1)(4)))
        Assert.Equal(CStr(intViews + 1), Topics(5).First(Function(t) t(0) = topic.PostID)(4))
    End Sub

    <Theory>
    <InlineData("DisplayPosts.aspx")>
    <InlineData("DisplayThreads.aspx?faqid=1&postid=x")>
    Public Sub ABadIdLandsOnDisplayFaqs(ByVal strPage As String)
        ' The request follows redirects, so ResponseUri is the final page.
        Using response As Net.WebResponse = Net.WebRequest.Create(Root & strPage).GetResponse()
            Assert.Equal(Root & "DisplayFaqs.aspx", response.ResponseUri.ToString())
        End Using
    End Sub

End Class
