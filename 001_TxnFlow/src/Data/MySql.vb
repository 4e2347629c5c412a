' Presents a MySQL-style set of connection, transaction, command and reader classes, but sends
' every operation through WebSocketRpc.Instance instead of talking to a database directly. A
' connection gets its id from the RPC layer on first open. A transaction sends its begin call as
' soon as it is constructed. A command turns its parameters into a dictionary and runs the SQL in
' "reader", "nonquery" or "scalar" mode. Reader results come back as JSON and are held entirely in
' memory by MySqlDataReader, which turns each cell into a .NET value. Open a connection before
' starting a transaction on it, because the transaction takes the connection id that exists at
' that moment.
Imports System.Net.WebSockets
Imports System.Text
Imports System.Text.Json
Imports System.Threading.Tasks
Imports System.Text.Json.Serialization

Namespace Data

Public Class MySqlException
    Inherits Exception

    Public ReadOnly Property Number As Integer

    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Public Class MySqlParameter
    Public Property ParameterName As String
    Public Property Value As Object

    Public Sub New(name As String, value As Object)
        ' Leading '@' characters are stripped, so "@id" and "id" name the same entry, and "@@x"
        ' becomes "x".
        ParameterName = name.TrimStart("@"c)
        Me.Value = value
    End Sub
End Class

Public Class MySqlParameterCollection
    Private ReadOnly _items As New List(Of MySqlParameter)()

    Public Function AddWithValue(name As String, value As Object) As MySqlParameter
        ' Nothing is stored as DBNull.Value, so both arrive at ToDictionary as DBNull and are sent
        ' as null.
        Dim p As New MySqlParameter(name, If(value Is Nothing, DBNull.Value, value))
        _items.Add(p)
        Return p
    End Function

    Friend Function ToDictionary() As Dictionary(Of String, Object)
        ' Keys ignore case and later entries overwrite earlier ones: adding "@Id"=1 and then
        ' "id"=2 leaves one entry under "Id" with value 2.
        Dim dict As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each p In _items
            Dim value As Object = p.Value
            If value Is DBNull.Value Then
                value = Nothing
            ElseIf TypeOf value Is DateTime Then
                ' DateTime values are sent as text to the second, so milliseconds and Kind are
                ' dropped.
                value = DirectCast(value, DateTime).ToString("yyyy-MM-dd HH:mm:ss")
            ElseIf TypeOf value Is Byte() Then
                ' Byte arrays are sent as Base64 behind a fixed prefix, which tells them apart
                ' from ordinary string parameters.
                value = "__TXNBLOB__:" & Convert.ToBase64String(CType(value, Byte()))
            End If
            dict(p.ParameterName) = value
        Next
        Return dict
    End Function
End Class

Public Class MySqlConnection
    Implements IDisposable

    ''' <summary>
    ''' This stays Nothing until OpenAsync succeeds, and Dispose sets it back to Nothing, so a later
    ''' OpenAsync requests a new id.
    ''' </summary>
    Private _connectionId As String
    Private _transaction As MySqlTransaction

    ''' <summary>
    ''' The connection string is ignored, and the id is fetched later by OpenAsync or by a command's
    ''' EnsureOpen.
    ''' </summary>
    Public Sub New(Optional connectionString As String = "")
        ' No opening now
    End Sub

    ''' <summary>
    ''' The transaction is bound to the id held right now, so call OpenAsync first. Each call
    ''' replaces the stored transaction.
    ''' </summary>
    Public Function BeginTransaction() As MySqlTransaction
        _transaction = New MySqlTransaction(Me, _connectionId)
        Return _transaction
    End Function

    Friend ReadOnly Property ConnectionId As String
        Get
            Return _connectionId
        End Get
    End Property


    Public Sub Dispose() Implements IDisposable.Dispose
        If Not String.IsNullOrWhiteSpace(_connectionId) Then
            Try
                ' This blocks on the async close, and any error it raises is swallowed so that
                ' Dispose never throws.
                WebSocketRpc.Instance.CloseConnectionAsync(_connectionId).GetAwaiter().GetResult()
            Catch
            End Try
            _connectionId = Nothing
        End If
    End Sub

    Public Async Function OpenAsync() As Task
        ' Opening is idempotent, so a connection that already has an id is reused.
        If Not String.IsNullOrWhiteSpace(_connectionId) Then Return
        _connectionId = Await WebSocketRpc.Instance.OpenConnectionAsync().ConfigureAwait(False)
    End Function


End Class


Public Class MySqlTransaction
    Implements IDisposable

    Private ReadOnly _connectionId As String
    Private _completed As Boolean

    Public Sub New(connection As MySqlConnection, connectionId As String)
        _connectionId = connectionId
        ' Constructing the object already begins the transaction on the server side, blocking
        ' until that call returns. The connection argument is not stored.
        WebSocketRpc.Instance.BeginAsync(_connectionId).GetAwaiter().GetResult()
    End Sub

    Public Sub Commit()
        If _completed Then Return
        ' If the commit throws, _completed stays False, so a later Dispose still tries a rollback.
        WebSocketRpc.Instance.CommitAsync(_connectionId).GetAwaiter().GetResult()
        _completed = True
    End Sub

    Public Sub Rollback()
        If _completed Then Return
        Try
            ' Rollback errors are swallowed, and the transaction is marked completed either way.
            WebSocketRpc.Instance.RollbackAsync(_connectionId).GetAwaiter().GetResult()
        Catch
        End Try
        _completed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _completed Then
            ' Disposing without a successful Commit rolls the work back.
            Rollback()
        End If
    End Sub
End Class


Public Class MySqlCommand
    Implements IDisposable

    Private ReadOnly _sql As String
    Private ReadOnly _connection As MySqlConnection
    Private ReadOnly _transaction As MySqlTransaction
    Private ReadOnly _ownsConnection As Boolean


    ''' <summary>
    ''' The parameters are serialized again on every Execute call, so changing them between
    ''' executions takes effect.
    ''' </summary>
    Public Property Parameters As New MySqlParameterCollection()
    Public Property CommandTimeout As Integer = 30
    Public Property LastInsertedId As Long

    Public Sub New(sql As String, connection As MySqlConnection, Optional transaction As MySqlTransaction = Nothing)
        _sql = sql
        _connection = connection
        _transaction = transaction
    End Sub

    ''' <summary>
    ''' The older repositories' form: the command has a connection of its own, opened on first use
    ''' and closed by Dispose.
    ''' </summary>
    Public Sub New(sql As String)
        Me.New(sql, New MySqlConnection())
        ' This marks the connection as owned, so Dispose closes the connection this constructor
        ' created.
        _ownsConnection = True
    End Sub

    ''' <summary>
    ''' Opens the connection lazily and returns the id that every RPC call needs.
    ''' </summary>
    Private Function EnsureOpen() As String
        If String.IsNullOrWhiteSpace(_connection.ConnectionId) Then
            _connection.OpenAsync().GetAwaiter().GetResult()
        End If
        Return _connection.ConnectionId
    End Function


    Public Sub Dispose() Implements IDisposable.Dispose
        If _ownsConnection Then _connection.Dispose()
    End Sub

    Public Async Function ExecuteReaderAsync() As Task(Of MySqlDataReader)
        Dim connId = EnsureOpen()
        ' Reader mode returns every row in one response, and all of them are copied into memory
        ' before the reader is returned.
        Dim result = Await WebSocketRpc.Instance.ExecuteAsync(connId, _sql, Parameters.ToDictionary(), "reader")

        Dim fields As New List(Of String)()
        Dim rows As New List(Of JsonElement)()

        ' A missing "fields" or "rows" property leaves that list empty, which gives a reader with
        ' no rows.
        If result.TryGetProperty("fields", Nothing) Then
            For Each f In result.GetProperty("fields").EnumerateArray()
                fields.Add(f.GetString())
            Next
        End If
        If result.TryGetProperty("rows", Nothing) Then
            For Each row In result.GetProperty("rows").EnumerateArray()
                ' Clone keeps each row valid independently of the JsonDocument that produced the
                ' result.
                rows.Add(row.Clone())
            Next
        End If

        Return New MySqlDataReader(fields, rows)
    End Function

    Public Async Function ExecuteNonQueryAsync() As Task(Of Integer)
        Dim connId = EnsureOpen()
        Dim result = Await WebSocketRpc.Instance.ExecuteAsync(connId, _sql, Parameters.ToDictionary(), "nonquery")
        Dim affected As Integer = 0
        ' Stays 0 unless affectedRows is a JSON number. GetInt32 throws if the count exceeds the
        ' Int32 range.
        If result.TryGetProperty("affectedRows", Nothing) AndAlso result.GetProperty("affectedRows").ValueKind = JsonValueKind.Number Then
            affected = result.GetProperty("affectedRows").GetInt32()
        End If
        If result.TryGetProperty("insertId", Nothing) AndAlso result.GetProperty("insertId").ValueKind = JsonValueKind.Number Then
            ' LastInsertedId changes only when insertId is numeric, so otherwise it keeps the
            ' value from an earlier execution.
            LastInsertedId = result.GetProperty("insertId").GetInt64()
        End If
        Return affected
    End Function


    Public Async Function ExecuteScalarAsync() As Task(Of Object)
        Dim connId = EnsureOpen()
        Dim result = Await WebSocketRpc.Instance.ExecuteAsync(connId, _sql, Parameters.ToDictionary(), "scalar")
        If result.TryGetProperty("insertId", Nothing) AndAlso result.GetProperty("insertId").ValueKind = JsonValueKind.Number Then
            LastInsertedId = result.GetProperty("insertId").GetInt64()
        End If
        ' A missing "scalar" property gives Nothing, while a JSON null gives DBNull.Value through
        ' ConvertElement.
        If result.TryGetProperty("scalar", Nothing) Then
            Return MySqlDataReader.ConvertElement(result.GetProperty("scalar"))
        Else
            Return Nothing
        End If
    End Function

End Class


Public Class MySqlDataReader
    Implements IDisposable

    Private ReadOnly _fields As List(Of String)
    Private ReadOnly _rows As List(Of JsonElement)
    ''' <summary>
    ''' The cursor starts before the first row, so Read must return True before any getter is
    ''' called.
    ''' </summary>
    Private _index As Integer = -1


    Public Sub New(fields As List(Of String), rows As List(Of JsonElement))
        _fields = fields
        _rows = rows
    End Sub

    Public ReadOnly Property FieldCount As Integer
        Get
            Return _fields.Count
        End Get
    End Property

    Public ReadOnly Property HasRows As Boolean
        Get
            Return _rows.Count > 0
        End Get
    End Property

    Public Function GetName(i As Integer) As String
        Return _fields(i)
    End Function

    Public Function GetOrdinal(name As String) As Integer
        For i = 0 To _fields.Count - 1
            If String.Equals(_fields(i), name, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        ' Names are matched ignoring case, and the first match wins. An unknown name throws.
        Throw New IndexOutOfRangeException($"字段不存在：{name}")
    End Function

    Public Function ReadAsync() As Task(Of Boolean)
        ' Rows are already in memory, so the async form just wraps the synchronous Read.
        Return Task.FromResult(Read())
    End Function


    Public Function Read() As Boolean
        ' With 2 rows, the first Read moves to index 0, the second to 1, and the third returns
        ' False without moving.
        If _index + 1 >= _rows.Count Then Return False
        _index += 1
        Return True
    End Function

    Public Function GetValue(i As Integer) As Object
        ' Each row is a JSON array indexed by column ordinal, and the cell is converted on every
        ' call.
        Return ConvertElement(_rows(_index)(i))
    End Function

    Public Function IsDBNull(i As Integer) As Boolean
        Return GetValue(i) Is DBNull.Value
    End Function

    Public Function GetString(i As Integer) As String
        ' Convert.ToString turns DBNull into an empty string, while the numeric and date getters
        ' throw on DBNull.
        Return Convert.ToString(GetValue(i))
    End Function

    Public Function GetInt32(i As Integer) As Integer
        Return Convert.ToInt32(GetValue(i))
    End Function

    Public Function GetInt64(i As Integer) As Long
        Return Convert.ToInt64(GetValue(i))
    End Function

    Public Function GetDateTime(i As Integer) As DateTime
        ' String cells are parsed with the current culture.
        Return Convert.ToDateTime(GetValue(i))
    End Function


    Friend Shared Function ConvertElement(element As JsonElement) As Object
        ' Numbers come back as Long when they fit, then as Decimal, then as Double. For example,
        ' 42 gives Long 42, and 1.5 or 12345678901234567890 gives Decimal. Objects and arrays come
        ' back as raw JSON text.
        Select Case element.ValueKind
            Case JsonValueKind.Undefined, JsonValueKind.Null
                Return DBNull.Value
            Case JsonValueKind.True
                Return True
            Case JsonValueKind.False
                Return False
            Case JsonValueKind.Number
                Dim longValue As Long
                If element.TryGetInt64(longValue) Then Return longValue
                Dim decimalValue As Decimal
                If element.TryGetDecimal(decimalValue) Then Return decimalValue
                Return element.GetDouble()
            Case JsonValueKind.String
                Return element.GetString()
            Case Else
                Return element.GetRawText()
        End Select
    End Function


    ''' <summary>
    ''' There is nothing to release, because all rows are plain in-memory values.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class


End Namespace
