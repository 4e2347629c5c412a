Namespace Data

''' <summary>
''' The synchronous helpers the older repositories call. Each command runs on the connection it
''' owns (MySqlCommand(sql)) over the same WebSocket RPC as the rest of the program, and is
''' disposed once it has run.
''' </summary>
Public Module SqlHelper
    Private _lastInsertId As Long

    ''' <summary>Connects to the server; a failure throws when required, else gives False.</summary>
    Public Function CheckDatabase(required As Boolean) As Boolean
        Try
            Task.Run(Function() WebSocketRpc.Instance.EnsureConnectedAsync()).GetAwaiter().GetResult()
            Return True
        Catch When Not required
            Return False
        End Try
    End Function

    Public Sub AddParam(cmd As MySqlCommand, name As String, value As Object)
        cmd.Parameters.AddWithValue(name, value)
    End Sub

    Public Function SqlOperate(cmd As MySqlCommand) As DataTable
        Dim table As New DataTable()
        Using cmd
            Using rd = Task.Run(Function() cmd.ExecuteReaderAsync()).GetAwaiter().GetResult()
                For i = 0 To rd.FieldCount - 1
                    table.Columns.Add(rd.GetName(i), GetType(Object))
                Next
                While rd.Read()
                    Dim values(rd.FieldCount - 1) As Object
                    For i = 0 To rd.FieldCount - 1
                        values(i) = rd.GetValue(i)
                    Next
                    table.Rows.Add(values)
                End While
            End Using
        End Using
        Return table
    End Function

    Public Sub SqlExecute(cmd As MySqlCommand)
        Using cmd
            Task.Run(Function() cmd.ExecuteNonQueryAsync()).GetAwaiter().GetResult()
            _lastInsertId = cmd.LastInsertedId
        End Using
    End Sub

    ''' <summary>The id that the last SqlExecute inserted.</summary>
    Public Function GetLastInsertId() As Long
        Return _lastInsertId
    End Function
End Module

End Namespace
