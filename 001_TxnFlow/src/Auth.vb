Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

'''<summary>UI preferences, kept as plain JSON, since they are not a secret.</summary>
Public NotInheritable Class UiSettings
    Public Property StartMinimized As Boolean = False
    Public Property CloseToTray As Boolean = True
End Class
Module StringExtensions
    '<summary>Returns the fallback when the value is blank, else the value itself.</summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function IfBlank(value As String, fallback As String) As String
        ' A whitespace-only value also counts as blank.
        Return If(String.IsNullOrWhiteSpace(value), fallback, value)
    End Function
End Module
'''<summary>Login/authorization error — message is safe to show to the end user.</summary>
Public Class AuthException : Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

'''<summary>Password is stored as PBKDF2-SHA256 hash (never plaintext).
'''Format: iterations$saltBase64$hashBase64</summary>
Public NotInheritable Class PasswordHasher
    Private Const Iterations As Integer = 120000

    Public Shared Function Hash(password As String) As String
        ' A fresh random salt per call means the same password yields a different string each
        ' time.
        Dim salt(15) As Byte
        Using rng = RandomNumberGenerator.Create()
            rng.GetBytes(salt)
        End Using
        Dim digest = New Rfc2898DeriveBytes(password, salt, Iterations, HashAlgorithmName.SHA256).GetBytes(32)
        ' Example: "120000$" + 24 Base64 chars (16-byte salt) + "$" + 44 chars (32-byte digest).
        ' Base64 never contains "$", so Verify's split gives exactly 3 parts.
        Return $"{Iterations}${Convert.ToBase64String(salt)}${Convert.ToBase64String(digest)}"
    End Function

    Public Shared Function Verify(password As String, stored As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(stored) Then Return False
            Dim parts = stored.Split("$"c)
            If parts.Length <> 3 Then Return False
            Dim iter As Integer
            ' Records with fewer than 1000 iterations or a non-numeric count are rejected
            ' outright.
            If Not Integer.TryParse(parts(0), iter) OrElse iter < 1000 Then Return False
            Dim salt = Convert.FromBase64String(parts(1))
            Dim expected = Convert.FromBase64String(parts(2))
            ' Uses the stored iteration count and hash length instead of the constant, so hashes
            ' made with a different Iterations value still verify.
            Dim actual = New Rfc2898DeriveBytes(password, salt, iter, HashAlgorithmName.SHA256).GetBytes(expected.Length)
            ' The XOR loop takes time independent of where the bytes differ; different lengths
            ' return False.
            If actual.Length <> expected.Length Then Return False
            Dim diff = 0
            For i = 0 To actual.Length - 1
                diff = diff Or (CInt(actual(i)) Xor CInt(expected(i)))
            Next
            Return diff = 0
        Catch
            ' Bad Base64 or any other parse error counts as a mismatch, so Verify never throws.
            Return False
        End Try
    End Function
End Class

'''<summary>Locally-persisted "Remember me" knowledge. Stores only the username plus an
'''<b>opaque session token</b> — never a password or password-equivalent.</summary>
Public NotInheritable Class SavedLogin
    Public Property Username As String = ""
    Public Property Token As String = ""
End Class

'''<summary>File-backed (%LocalAppData%\TxnFlow\login.json) persistence for "Remember me".
'''Failures are swallowed deliberately: a persistence error must never block an
'''otherwise-valid login. Never throws.</summary>
Public NotInheritable Class LocalLoginStore
    Private Const FileName As String = "login.json"

    Public Shared ReadOnly Property FilePath As String
        Get
            ' ResolveDirectory runs on every access, so the directory is re-created if it was
            ' deleted.
            Return Path.Combine(ResolveDirectory(), FileName)
        End Get
    End Property

    '%LocalAppData%\TxnFlow when resolvable and creatable;
    'AppContext.BaseDirectory is the last-resort fallback.
    Private Shared Function ResolveDirectory() As String
        Dim localAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        If String.IsNullOrWhiteSpace(localAppData) Then Return AppContext.BaseDirectory
        Dim dir As String = Path.Combine(localAppData, "TxnFlow")
        Try
            Directory.CreateDirectory(dir)
            Return dir
        Catch
            Return AppContext.BaseDirectory
        End Try
    End Function

    Public Shared Function Load() As SavedLogin
        Try
            Dim loginPath = FilePath
            ' Callers must handle Nothing whenever there is no usable record.
            If Not File.Exists(loginPath) Then Return Nothing
            Dim json As String = File.ReadAllText(loginPath)
            Dim saved As SavedLogin = JsonSerializer.Deserialize(Of SavedLogin)(
                json,
                New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True})
            'Tolerant: a corrupt/empty file just means "no remembered login".
            If saved Is Nothing OrElse String.IsNullOrWhiteSpace(saved.Username) OrElse
                String.IsNullOrWhiteSpace(saved.Token) Then Return Nothing
            Return saved
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Sub Save(username As String, token As String)
        Try
            Dim record As SavedLogin = New SavedLogin() With {.Username = username, .Token = token}
            Dim json As String = JsonSerializer.Serialize(record)
            File.WriteAllText(FilePath, json, Encoding.UTF8)
        Catch
            'Non-fatal by design.
        End Try
    End Sub

    Public Shared Sub Clear()
        Try
            Dim loginPath As String = FilePath
            If File.Exists(loginPath) Then File.Delete(loginPath)
        Catch
            'Non-fatal by design.
        End Try
    End Sub
End Class
