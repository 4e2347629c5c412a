''' <summary>
''' The connection string the repositories pass to MySqlConnection, set by the start from
''' AppConfig.BuildConnectionString(). The RPC connection itself is configured by AuthService.
''' </summary>
Public Module AppConst
    Public Property ConnectionString As String = ""
End Module
