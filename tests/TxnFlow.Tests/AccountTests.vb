''' <summary>Registration and recovery by e-mail code, with the codes the server stand-in mails.</summary>
Public Class AccountTests

    <Fact>
    Public Async Function RegistrationNeedsTheMailedCode() As Task
        Await TestData.SuperAsync()
        Dim name = TestData.Unique("reg")
        Dim email = name & "@qq.com"
        ' An address that differs only in its domain is refused with AuthException, while the one
        ' used below is accepted.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.SendRegistrationCodeAsync(name & "@mail.example"))
        Await TestData.Auth.SendRegistrationCodeAsync(email)
        Dim code = TestData.MailedCode(email)
        ' The wrong code is chosen so it always differs from the mailed one: 000001 when the real
        ' code happens to be 000000, otherwise 000000.
        Dim wrong = If(code = "000000", "000001", "000000")
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.RegisterAsync(email, wrong, name, "注册用户", TestData.Password))
        Await TestData.Auth.RegisterAsync(email, code, name, "注册用户", TestData.Password)
        Dim session = Await TestData.Auth.LoginAsync(name, TestData.Password)
        ' An account made through registration is flagged as self-registered and starts with no
        ' teams.
        Assert.True(session.IsSelfRegistered)
        Assert.Empty(session.Teams)
    End Function

    <Fact>
    Public Async Function ForgottenUsernameAndPasswordGoByMail() As Task
        Await TestData.SuperAsync()
        Dim name = TestData.Unique("rec")
        Dim email = name & "@qq.com"
        Await TestData.Auth.SendRegistrationCodeAsync(email)
        Await TestData.Auth.RegisterAsync(email, TestData.MailedCode(email), name, "找回用户", TestData.Password)

        Await TestData.Auth.SendUsernameReminderAsync(email)
        ' The reminder text is checked by reading the file named by TXNFLOW_OUTBOX. An address
        ' with no account raises AuthException.
        Assert.Contains("您的用户名是：" & name, IO.File.ReadAllText(Environment.GetEnvironmentVariable("TXNFLOW_OUTBOX")))
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.SendUsernameReminderAsync("nobody@qq.com"))

        Await TestData.Auth.SendPasswordResetCodeAsync(email)
        ' A made-up code is refused. The mailed code then resets the password, after which the old
        ' password no longer logs in and the new one does.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.ResetPasswordByEmailAsync(email, "12345x", "New@12345"))
        Await TestData.Auth.ResetPasswordByEmailAsync(email, TestData.MailedCode(email), "New@12345")
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.LoginAsync(name, TestData.Password))
        Assert.Equal(name, (Await TestData.Auth.LoginAsync(name, "New@12345")).Username)
    End Function
End Class
