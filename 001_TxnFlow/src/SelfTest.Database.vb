' Opens MySQL connections from the self-test configuration's connection string and runs single SQL
' statements, each on its own connection.
Option Strict On
Option Explicit On

#Disable Warning IDE1006 ' Naming Styles

Imports TxnFlow.Data

Partial Public NotInheritable Class SelfTest

#Region "数据库辅助"

    ''' <summary>
    ''' The connection comes back already open, and the caller owns it and must dispose it.
    ''' </summary>
    Private Async Function OpenAsync() As Task(Of MySqlConnection)
        Dim connection As New MySqlConnection(_config.BuildConnectionString())
        Await connection.OpenAsync()
        Return connection
    End Function

    Private Async Function ExecuteAsync(sql As String) As Task
        Using connection = Await OpenAsync()
            Using command As New MySqlCommand(sql, connection)
                Await command.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

#End Region

End Class
