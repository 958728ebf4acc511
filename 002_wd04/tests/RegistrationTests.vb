''' <summary>
''' Registers users through AddUser and checks the rows written to tblUsers and the link sent by
''' mail. The theory covers a reused handle name and a reused address, and each must leave the user
''' count unchanged.
''' </summary>
Public Class RegistrationTests

    <Fact>
    Public Sub RegisteringMailsALinkThatApprovesTheNewUser()
        Dim strName As String = "u" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Assert.Contains("ユーザー情報をデータベースに登録しました！", Register(strName, strName & "@example.com"))
        Dim strUserID As String = CStr(Scalar("SELECT UserID FROM tblUsers WHERE ScreenName = @p0 AND Approved = 0", strName))
        ' The stored password must differ from the one typed.
        Assert.NotEqual("pw", Scalar("SELECT Password FROM tblUsers WHERE UserID = @p0", strUserID))
        ' The user number alone, without the mailed key, approves nobody.
        Assert.Contains("ユーザー登録を確認できませんでした！", GetPage("ConfirmUser.aspx?UserID=" & strUserID))
        Assert.False(CBool(Scalar("SELECT Approved FROM tblUsers WHERE UserID = @p0", strUserID)))
        ' The key is only found in the mail log, and the link must carry it after the user number.
        Dim strLink As String = MailedLink(strName & "@example.com")
        Assert.StartsWith(Root & "ConfirmUser.aspx?UserID=" & strUserID & "&Key=", strLink)
        Assert.Contains("ユーザー登録完了しました！", GetPage(strLink.Substring(Root.Length)))
        Assert.True(CBool(Scalar("SELECT Approved FROM tblUsers WHERE UserID = @p0", strUserID)))
    End Sub

    <Theory>
    <InlineData(True, False)>
    <InlineData(False, True)>
    Public Sub RegisteringATakenHandleNameOrAddressAddsNobody(ByVal blnSameName As Boolean, ByVal blnSameEmail As Boolean)
        Dim strEmail As String = NewUser(False)
        Dim strOther As String = "v" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim users As Object = Scalar("SELECT Count(*) FROM tblUsers")
        ' One case reuses the name with a new address, the other a new name with the reused
        ' address.
        Dim strHtml As String = Register(If(blnSameName, strEmail.Split("@"c)(0), strOther), If(blnSameEmail, strEmail, strOther & "@example.com"))
        Assert.Contains("ハンドル名｜メールアドレスがすでに登録されています！", strHtml)
        Assert.Equal(users, Scalar("SELECT Count(*) FROM tblUsers"))
    End Sub

End Class
