Imports System.IO
Imports System.Text.Json
Imports TxnFlow.Resources

Public Class CoreTests

    <Fact>
    Public Sub PayloadOpensOnlyWithItsTokenAndUnaltered()
        Dim sealedText = ResourceCodec.Encrypt("{""sql"":""SELECT 1""}", "token-1")
        Assert.Equal("{""sql"":""SELECT 1""}", ResourceCodec.Decrypt(sealedText, "token-1"))
        ' Decrypting with a different token throws, so the same token is needed to read the
        ' payload back.
        Assert.ThrowsAny(Of Exception)(Function() ResourceCodec.Decrypt(sealedText, "token-2"))
        ' One flipped byte of the ciphertext fails the tag.
        Dim frame = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(sealedText)
        ' The sealed text is a JSON object whose d field holds Base64 data. Its first byte is
        ' flipped and the frame is serialized again.
        Dim data = Convert.FromBase64String(frame("d"))
        data(0) = data(0) Xor CByte(1)
        frame("d") = Convert.ToBase64String(data)
        Assert.ThrowsAny(Of Exception)(Function() ResourceCodec.Decrypt(JsonSerializer.Serialize(frame), "token-1"))
        ' A frame holding only an e field raises InvalidDataException specifically, not just any
        ' exception.
        Assert.Throws(Of InvalidDataException)(Function() ResourceCodec.Decrypt("{""e"":""v0""}", "token-1"))
    End Sub

    <Fact>
    Public Sub PasswordHashVerifiesOnlyTheRightPassword()
        Dim stored = PasswordHasher.Hash("Secret@1")
        Assert.True(PasswordHasher.Verify("Secret@1", stored))
        Assert.False(PasswordHasher.Verify("Secret@2", stored))
        ' Hashing the same password twice yields different strings, so a password can be checked
        ' only through Verify, not by comparing stored values.
        Assert.NotEqual(stored, PasswordHasher.Hash("Secret@1"))
        ' Malformed stored values make Verify return False instead of throwing.
        Assert.False(PasswordHasher.Verify("Secret@1", "500$AAAA$AAAA"))
        Assert.False(PasswordHasher.Verify("Secret@1", "not a hash"))
    End Sub

    <Fact>
    Public Sub ConfigAppliesOverridesAndFallbacksAndFailsWithoutItsFile()
        Dim path = IO.Path.Combine(AppContext.BaseDirectory, "appsettings.json")
        Dim original = File.ReadAllText(path)
        Dim saved = {"TXNFLOW_WS_TOKEN", "TXNFLOW_DB_PORT", "TXNFLOW_DB_HOST"}.ToDictionary(Function(n) n, Function(n) Environment.GetEnvironmentVariable(n))
        Try
            ' The file contains a // comment and a trailing comma, so a successful load shows the
            ' reader accepts both.
            File.WriteAllText(path, "{ // comment
                ""Server"": { ""Token"": ""file-token"", ""HeartbeatSeconds"": 0 },
                ""Database"": { ""Host"": "" "", ""Port"": 0 },
                ""Reminder"": { ""CheckIntervalSeconds"": 5, ""SnoozeMinutes"": 0 },
                ""Ui"": null, }")
            Environment.SetEnvironmentVariable("TXNFLOW_WS_TOKEN", "env-token")
            Environment.SetEnvironmentVariable("TXNFLOW_DB_PORT", "abc")
            Environment.SetEnvironmentVariable("TXNFLOW_DB_HOST", Nothing)
            ' The expected values show the rules: the environment token replaces the file's,
            ' HeartbeatSeconds 0 becomes 15, port 0 with an unparsable TXNFLOW_DB_PORT becomes
            ' 3306, a blank host with no TXNFLOW_DB_HOST still yields a non-blank host,
            ' CheckIntervalSeconds 5 becomes 10, SnoozeMinutes 0 becomes 1, and a null Ui section
            ' gets defaults.
            Dim config = AppConfig.Load()
            Assert.Equal("env-token", config.Server.Token)
            Assert.Equal(15, config.Server.HeartbeatSeconds)
            Assert.Equal(3306, config.Database.Port)
            Assert.False(String.IsNullOrWhiteSpace(config.Database.Host))
            Assert.Equal(10, config.Reminder.CheckIntervalSeconds)
            Assert.Equal(1, config.Reminder.SnoozeMinutes)
            Assert.True(config.Ui.CloseToTray)

            ' A file holding JSON null raises InvalidDataException, and a missing file raises
            ' FileNotFoundException.
            File.WriteAllText(path, "null")
            Assert.Throws(Of InvalidDataException)(Function() AppConfig.Load())
            File.Delete(path)
            Assert.Throws(Of FileNotFoundException)(Function() AppConfig.Load())
        Finally
            ' Restores the file and all three environment variables. Setting a variable to Nothing
            ' removes it, so ones that were unset before end up unset again.
            File.WriteAllText(path, original)
            For Each pair In saved
                Environment.SetEnvironmentVariable(pair.Key, pair.Value)
            Next
        End Try
    End Sub
End Class
