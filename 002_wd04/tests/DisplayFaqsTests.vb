''' <summary>
''' Checks DisplayFaqs' category rows against the seeded order, and checks each row's two counts
''' against tblFaqs for that row's id.
''' </summary>
Public Class DisplayFaqsTests

    <Fact>
    Public Sub ListsTheSeededCategoriesInSortOrderWithTheirLinksAndCounts()
        Dim rows As MatchCollection = Regex.Matches(GetPage(""), "<td><a href=""DisplayPosts\.aspx\?faqid=(\d+)"">([^<]+)</a></td><td>(\d+)</td><td>(\d+)</td>")
        Assert.Equal({"2 テーブル", "4 クエリ", "1 フォーム", "5 レポート", "3 VBA"}, rows.Cast(Of Match)().Select(Function(m) m.Groups(1).Value & " " & m.Groups(2).Value))
        For Each m As Match In rows
            ' SQLite's || joins the two stored counts with a space, just as the two cells are
            ' joined here.
            Assert.Equal(Scalar("SELECT TotalPosts || ' ' || TotalThreads FROM tblFaqs WHERE FaqID = @p0", m.Groups(1).Value), m.Groups(3).Value & " " & m.Groups(4).Value)
        Next
    End Sub

End Class
