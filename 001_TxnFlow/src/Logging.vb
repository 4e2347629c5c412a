' Appends timestamped, level-tagged lines to a daily file in a "logs" folder under the application
' directory. `Info`, `Warn` and `WriteError` all go through `Write`. If the primary write fails,
' `Write` retries in a folder under local application data, and a second failure is dropped. File
' appends run under one shared lock.
Imports System.IO
Imports System.Text

Public Module Logging
    ''' <summary>
    ''' Serializes appends from all threads, for both the primary and the fallback path.
    ''' </summary>
    Private ReadOnly SyncRoot As New Object()

    Public ReadOnly Property LogDirectory As String
        Get
            Return Path.Combine(AppContext.BaseDirectory, "logs")
        End Get
    End Property

    ''' <summary>
    ''' Errors are swallowed here. A folder that cannot be created shows up as a failed append in
    ''' `Write`, which then tries the fallback.
    ''' </summary>
    Public Sub EnsureDirectory()
        Try
            Directory.CreateDirectory(LogDirectory)
        Catch
        End Try
    End Sub

    Public Sub Info(message As String)
        Write("INFO", message, Nothing)
    End Sub

    Public Sub Warn(message As String)
        Write("WARN", message, Nothing)
    End Sub

    Public Sub WriteError(context As String, ex As Exception)
        Write("ERROR", context, ex)
    End Sub

    Private Sub Write(level As String, message As String, ex As Exception)
        Dim builder As New StringBuilder()
        ' Gives lines such as "…12:30:05.123 [WARN] message". When there is an exception, its full
        ' text follows on the next lines.
        builder.Append(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
        builder.Append(" [").Append(level).Append("] ").Append(message)
        If ex IsNot Nothing Then
            builder.AppendLine()
            builder.Append(ex.ToString())
        End If
        builder.AppendLine()
        Dim text As String = builder.ToString()

        Try
            EnsureDirectory()
            ' The file name takes its date from the local clock, so each calendar day gets its own
            ' file.
            Dim logPath As String = Path.Combine(LogDirectory, $"txnflow-{DateTime.Now:yyyy-MM-dd}.log")
            SyncRootLocked(Sub() File.AppendAllText(logPath, text, Encoding.UTF8))
        Catch
            ' Logging must never throw to the caller, so a failure here is ignored and the message
            ' is lost.
            Try
                Dim fallbackDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TxnFlow", "logs")
                Directory.CreateDirectory(fallbackDir)
                Dim fallbackPath As String = Path.Combine(fallbackDir, $"txnflow-{DateTime.Now:yyyy-MM-dd}.log")
                SyncRootLocked(Sub() File.AppendAllText(fallbackPath, text, Encoding.UTF8))
            Catch
            End Try
        End Try
    End Sub

    Private Sub SyncRootLocked(action As Action)
        SyncLock SyncRoot
            action.Invoke()
        End SyncLock
    End Sub
End Module
