' Gathers self-test results for an AppConfig, tallying passes and failures and keeping every
' reported line both on the console and in an in-memory buffer.
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports Microsoft.Win32

Partial Public NotInheritable Class SelfTest
    Private ReadOnly _config As AppConfig
    Private ReadOnly _lines As New System.Text.StringBuilder()
    Private ReadOnly _logPath As String
    Private ReadOnly _userIds As New List(Of Long)
    Private _teamId As Long
    Private _team2Id As Long
    Private _adminId As Long
    Private _orgId As Long
    Private ReadOnly _teamIds As New List(Of Long)
    Private ReadOnly _orgIds As New List(Of Long)

    Private Sub New(config As AppConfig)
        _config = config
        ' The file name is stamped to the second under a logs folder beside the executable, so
        ' runs started in different seconds get separate files.
        _logPath = System.IO.Path.Combine(AppContext.BaseDirectory, "logs",
                                          $"selftest-{DateTime.Now:yyyyMMdd-HHmmss}.log")
    End Sub

    ''' <summary>
    ''' Each call builds a fresh instance, so counters, buffered lines and collected ids never carry
    ''' over between runs.
    ''' </summary>
    Public Shared Function ExecuteAsync(config As AppConfig) As Task(Of Integer)
        Return New SelfTest(config).RunAsync()
    End Function

#Region "Helpers"
    Private _pass, _fail As Integer

    Private Function Check(name As String, ok As Boolean, detail As String) As Boolean
        If ok Then _pass += 1 Else _fail += 1
        ' A blank or whitespace-only detail adds no arrow, leaving just the tag and name.
        Dim detailSuffix As String = If(String.IsNullOrWhiteSpace(detail), "", "  ->  " & detail)
        Say($"[{If(ok, "PASS", "FAIL")}] {name}{detailSuffix}")
        ' Returns the outcome unchanged so callers can skip dependent steps after a failure.
        Return ok
    End Function

    Private Sub Say(text As String)
        _lines.AppendLine(text)
        ' The line is buffered first, so a console write that throws is ignored without losing it.
        Try
            Console.WriteLine(text)
        Catch
        End Try
    End Sub

#End Region

End Class
