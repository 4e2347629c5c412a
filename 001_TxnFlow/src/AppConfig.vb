' Loads application settings from appsettings.json beside the executable into a tree of settings
' objects, then fills gaps and applies overrides. Load deserializes with lenient JSON options and
' calls Normalize. Normalize replaces null sections, combines TXNFLOW_ environment variables with
' the file values through IfBlank, and clamps or defaults the numeric and required fields.
' Property initializers on the settings classes supply values for keys the file omits. Normalize
' covers keys that are present but empty, zero or null.
Imports System.IO
Imports System.Text.Json

Public NotInheritable Class AppConfig
    Public Property Server As ServerSettings = New ServerSettings()
    Public Property Database As DatabaseSettings = New DatabaseSettings()
    Public Property Reminder As ReminderSettings = New ReminderSettings()
    Public Property Ui As UiSettings = New UiSettings()
    Public Property Update As UpdateSettings = New UpdateSettings()

    Public Shared Function Load() As AppConfig
        Dim configPath = Path.Combine(AppContext.BaseDirectory, "appsettings.json")
        If Not File.Exists(configPath) Then
            ' A missing file is fatal instead of falling back to defaults, and the exception
            ' carries the full path.
            Throw New FileNotFoundException($"找不到配置文件：{configPath}", configPath)
        End If

        Dim options As New JsonSerializerOptions With {
            .PropertyNameCaseInsensitive = True,
            .ReadCommentHandling = JsonCommentHandling.Skip,
            .AllowTrailingCommas = True
        }

        Dim json = File.ReadAllText(configPath)
        ' Deserialize returns Nothing when the file holds the JSON literal null, and the check
        ' below turns that into an error. Malformed JSON throws from Deserialize itself.
        Dim config = JsonSerializer.Deserialize(Of AppConfig)(json, options)
        If config Is Nothing Then
            Throw New InvalidDataException("配置文件内容为空或格式不正确。")
        End If

        config.Normalize()
        Return config
    End Function

    Private Sub Normalize()
        ' A section written as null in the file would otherwise stay Nothing and fail on every
        ' access below.
        If Server Is Nothing Then Server = New ServerSettings()
        If Database Is Nothing Then Database = New DatabaseSettings()
        If Reminder Is Nothing Then Reminder = New ReminderSettings()
        If Ui Is Nothing Then Ui = New UiSettings()
        If Update Is Nothing Then Update = New UpdateSettings()

        ' Each overridable value is passed to IfBlank, with the environment variable as the
        ' receiver and the current file value as the argument.
        Server.WebSocketUrl = Environment.GetEnvironmentVariable("TXNFLOW_WS_URL").IfBlank(Server.WebSocketUrl)
        Server.Token = Environment.GetEnvironmentVariable("TXNFLOW_WS_TOKEN").IfBlank(Server.Token)
        If Server.HeartbeatSeconds <= 0 Then Server.HeartbeatSeconds = 15

        Database.Host = Environment.GetEnvironmentVariable("TXNFLOW_DB_HOST").IfBlank(Database.Host)
        Database.Name = Environment.GetEnvironmentVariable("TXNFLOW_DB_NAME").IfBlank(Database.Name)
        Database.User = Environment.GetEnvironmentVariable("TXNFLOW_DB_USER").IfBlank(Database.User)
        Database.Password = Environment.GetEnvironmentVariable("TXNFLOW_DB_PASSWORD").IfBlank(Database.Password)
        Dim parsedPort As Integer
        ' The port is overridden only when the variable parses as a positive integer. For example,
        ' "5306" replaces the port, while "abc", "0" or an unset variable keep the file value.
        If Integer.TryParse(Environment.GetEnvironmentVariable("TXNFLOW_DB_PORT"), parsedPort) AndAlso parsedPort > 0 Then
            Database.Port = parsedPort
        End If
        If Database.Port <= 0 Then Database.Port = 3306
        If String.IsNullOrWhiteSpace(Database.Host) Then Database.Host = "172.30.3.254"
        If String.IsNullOrWhiteSpace(Database.Name) Then Database.Name = "txn_progress"
        If Database.ConnectTimeoutSeconds <= 0 Then Database.ConnectTimeoutSeconds = 6

        ' These are lower bounds, not defaults. A CheckIntervalSeconds of 5 becomes 10 and a
        ' negative snooze becomes 1, while larger values pass unchanged.
        Reminder.CheckIntervalSeconds = Math.Max(10, Reminder.CheckIntervalSeconds)
        Reminder.OverdueRepeatMinutes = Math.Max(1, Reminder.OverdueRepeatMinutes)
        Reminder.SnoozeMinutes = Math.Max(1, Reminder.SnoozeMinutes)

        Update.ManifestUrl = Environment.GetEnvironmentVariable("TXNFLOW_UPDATE_URL").IfBlank(Update.ManifestUrl)
        If String.IsNullOrWhiteSpace(Update.ManifestUrl) Then
            Update.ManifestUrl = "https://updates.example/txnflow/update.json"
        End If
    End Sub

    ''' <summary>
    ''' Returns the WebSocket URL as it stands after Normalize, the same value ConnectionSummary
    ''' exposes.
    ''' </summary>
    Public Function BuildConnectionString() As String
        Return Server.WebSocketUrl
    End Function

    Public ReadOnly Property ConnectionSummary As String
        Get
            Return Server.WebSocketUrl
        End Get
    End Property
End Class

Public NotInheritable Class ServerSettings
    Public Property WebSocketUrl As String = "wss://updates.example/txnflow/ws"
    Public Property Token As String = ""
    Public Property HeartbeatSeconds As Integer = 15
End Class

''' <summary>
''' Normalize never touches SslMode, so its file value or the initializer default is used as is.
''' </summary>
Public NotInheritable Class DatabaseSettings
    Public Property Host As String = "172.30.3.254"
    Public Property Port As Integer = 3306
    Public Property Name As String = "txn_progress"
    Public Property User As String = "txn_app"
    Public Property Password As String = ""
    Public Property ConnectTimeoutSeconds As Integer = 6
    Public Property SslMode As String = "Preferred"
End Class

Public NotInheritable Class ReminderSettings
    Public Property CheckIntervalSeconds As Integer = 30
    Public Property OverdueRepeatMinutes As Integer = 10
    Public Property SnoozeMinutes As Integer = 10
End Class

Public NotInheritable Class UpdateSettings
    Public Property Enabled As Boolean = True
    Public Property ManifestUrl As String = "https://updates.example/txnflow/update.json"
End Class
