' Turns starting at Windows sign-in on or off for the current user through a value named TxnFlow
' under the per-user Run key. IsEnabled only checks that the value exists, and SetEnabled writes
' or deletes it.
Imports Microsoft.Win32

Public Module AutoStart
    Private Const RunKeyPath As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const ValueName As String = "TxnFlow"

    Public Function IsEnabled() As Boolean
        Try
            Using runKey = Registry.CurrentUser.OpenSubKey(RunKeyPath, False)
                If runKey Is Nothing Then Return False
                Return runKey.GetValue(ValueName) IsNot Nothing
            End Using
        Catch
            ' Any failure to read the registry is reported as disabled.
            Return False
        End Try
    End Function

    Public Sub SetEnabled(enabled As Boolean)
        ' CreateSubKey opens the key for writing and creates it if it is missing, so enabling
        ' works even when the Run key is absent.
        Using runKey = Registry.CurrentUser.CreateSubKey(RunKeyPath, True)
            If enabled Then
                ' If a launcher is configured, register it through cmd.exe.
                ' Otherwise fall back to the executable directly.
                Dim launcher = Environment.GetEnvironmentVariable("TXNFLOW_LAUNCHER")
                If String.IsNullOrWhiteSpace(launcher) Then
                    ' The quotes keep a path with spaces as one program path, so the argument
                    ' after it is passed separately.
                    runKey.SetValue(ValueName, """" & Application.ExecutablePath & """ --minimized")
                Else
                    runKey.SetValue(ValueName, "cmd.exe /c """ & launcher & """ --minimized")
                End If
            Else
                ' Passing False means no exception is raised when the value is already absent.
                runKey.DeleteValue(ValueName, False)
            End If
        End Using
    End Sub

End Module
