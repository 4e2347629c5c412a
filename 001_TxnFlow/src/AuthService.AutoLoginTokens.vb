' Removes a stored auto-login token by its hash, so only the SHA-256 digest of the token reaches
' the database. A blank or null token returns before any connection is opened.
Imports System.Collections.Concurrent
Imports System.Net.WebSockets
Imports System.Text.Json
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService
    Public Async Function RevokeAutoLoginTokenAsync(token As String) As Task
        If String.IsNullOrWhiteSpace(token) Then Return

        ' The digest becomes 64 lowercase hex characters with the dashes removed, so it matches
        ' only rows whose token_hash is stored in that same form.
        Dim hash = BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(token))).Replace("-", "").ToLowerInvariant()
        Using connection = Await OpenAsync()
            Using cmd As New MySqlCommand("DELETE FROM auth_tokens WHERE token_hash = @hash", connection, Nothing)
                cmd.Parameters.AddWithValue("@hash", hash)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

End Class
