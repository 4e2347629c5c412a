Imports TxnFlow.Data

''' <summary>The program's data layer through the server stand-in, on a temporary table of one session.</summary>
Public Class DataLayerTests

    ''' <summary>
    ''' Opens a new session and creates a temporary table in it. MySQL temporary tables belong to
    ''' one session, so each test gets its own empty probe table with ids starting at 1. The table
    ''' is dropped when the connection closes.
    ''' </summary>
    Private Shared Async Function OpenWithTableAsync() As Task(Of MySqlConnection)
        Dim conn As New MySqlConnection(TestData.Config.BuildConnectionString())
        Await conn.OpenAsync()
        ' The UNIQUE constraint on name is what the duplicate-key test relies on. The nullable
        ' data and at columns let the tests read back a blob and a NULL date.
        Using cmd As New MySqlCommand("CREATE TEMPORARY TABLE probe (id BIGINT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(40) NOT NULL UNIQUE, data LONGBLOB NULL, at DATETIME NULL)", conn)
            Await cmd.ExecuteNonQueryAsync()
        End Using
        ' The caller owns the open connection and must dispose it. Disposing it ends the session,
        ' which also removes the probe table.
        Return conn
    End Function

    <Fact>
    Public Async Function CommandsReadWriteAndReturnIds() As Task
        Using conn = Await OpenWithTableAsync()
            Using insert As New MySqlCommand("INSERT INTO probe (name, at) VALUES (@name, @at)", conn)
                insert.Parameters.AddWithValue("@name", "a@mail.example")
                insert.Parameters.AddWithValue("@at", New DateTime(2026, 1, 2, 3, 4, 5))
                ' ExecuteNonQueryAsync returns the number of affected rows, which is one for a
                ' single-row insert.
                Assert.Equal(1, Await insert.ExecuteNonQueryAsync())
                ' The table is fresh in this session, so the first generated id is 1.
                Assert.Equal(1L, insert.LastInsertedId)
            End Using
            Using both As New MySqlCommand("INSERT INTO probe (name) VALUES ('b'); SELECT LAST_INSERT_ID();", conn)
                Assert.Equal(2L, Convert.ToInt64(Await both.ExecuteScalarAsync()))
            End Using
            Using none As New MySqlCommand("SELECT id FROM probe WHERE name = 'none'", conn)
                ' A query that matches no row makes ExecuteScalarAsync return Nothing rather than
                ' DBNull.
                Assert.Null(Await none.ExecuteScalarAsync())
            End Using
            ' The same @limit parameter is used in both WHERE and LIMIT. With the value 5, both
            ' rows (ids 1 and 2) are returned in id order.
            Using reader As New MySqlCommand("SELECT id, name, at FROM probe WHERE id <= @limit ORDER BY id LIMIT @limit", conn)
                reader.Parameters.AddWithValue("@limit", 5)
                Using rd = Await reader.ExecuteReaderAsync()
                    Assert.True(Await rd.ReadAsync())
                    Assert.Equal("a@mail.example", rd.GetString(rd.GetOrdinal("name")))
                    ' Ordinal 2 is the at column. The first row gives back the exact DateTime that
                    ' was inserted.
                    Assert.Equal(New DateTime(2026, 1, 2, 3, 4, 5), rd.GetDateTime(2))
                    Assert.True(Await rd.ReadAsync())
                    ' Row 'b' was inserted without at, so that column reads as DBNull.
                    Assert.True(rd.IsDBNull(2))
                    Assert.False(Await rd.ReadAsync())
                End Using
            End Using
        End Using
    End Function

    <Fact>
    Public Async Function TransactionRollsBackUnlessCommitted() As Task
        Using conn = Await OpenWithTableAsync()
            ' This transaction is disposed without Commit, so its insert of 'gone' must be rolled
            ' back.
            Using tx = conn.BeginTransaction()
                Using cmd As New MySqlCommand("INSERT INTO probe (name) VALUES ('gone')", conn, tx)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            End Using
            Using tx = conn.BeginTransaction()
                Using cmd As New MySqlCommand("INSERT INTO probe (name) VALUES ('kept')", conn, tx)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
                tx.Commit()
            End Using
            Using cmd As New MySqlCommand("SELECT GROUP_CONCAT(name) FROM probe", conn)
                ' GROUP_CONCAT over every row returns just "kept". This shows the uncommitted row
                ' is gone and exactly one row remains.
                Assert.Equal("kept", Await cmd.ExecuteScalarAsync())
            End Using
        End Using
    End Function

    <Fact>
    Public Async Function DuplicateKeyAndBlobArriveAsTheyAre() As Task
        ' The blob is 100000 bytes whose values cycle from 0 to 250. For example, index 251 gives
        ' 0 again. This makes the content position-dependent and larger than a small packet.
        Dim blob = Enumerable.Range(0, 100000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Using conn = Await OpenWithTableAsync()
            Using cmd As New MySqlCommand("INSERT INTO probe (name, data) VALUES ('x', @data)", conn)
                cmd.Parameters.AddWithValue("@data", blob)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            ' A second insert of name 'x' breaks the UNIQUE constraint on name. MySQL reports
            ' duplicate keys as error number 1062.
            Dim ex = Await Assert.ThrowsAsync(Of MySqlException)(
                Function() New MySqlCommand("INSERT INTO probe (name) VALUES ('x')", conn).ExecuteNonQueryAsync())
            Assert.Equal(1062, ex.Number)
            Using cmd As New MySqlCommand("SELECT data FROM probe WHERE name = 'x'", conn)
                ' The scalar comes back as a string. The test decodes it from Base64 and requires
                ' the same 100000 bytes that were written.
                Assert.Equal(blob, Convert.FromBase64String(CStr(Await cmd.ExecuteScalarAsync())))
            End Using
        End Using
    End Function

    ''' <summary>A UI thread's context: what is posted runs only when the thread pumps it.</summary>
    Private NotInheritable Class UiContext
        Inherits Threading.SynchronizationContext
        ''' <summary>
        ''' Callbacks are only queued here; nothing runs until the owning thread takes them from
        ''' Queue and invokes them.
        ''' </summary>
        Public ReadOnly Queue As New Collections.Concurrent.BlockingCollection(Of Action)()

        Public Overrides Sub Post(d As Threading.SendOrPostCallback, state As Object)
            ' The callback and its state are wrapped into one Action so that the pumping loop can
            ' run it without arguments.
            Queue.Add(Sub() d(state))
        End Sub
    End Class

    <Fact>
    Public Sub CommandOpensItsConnectionOnAUiThread()
        ' The pool thread installs this context as its own, so any continuation the command
        ' captures is posted to Queue. It does not run on another thread.
        Dim ui As New UiContext()
        Dim run = Task.Run(Function()
                               Threading.SynchronizationContext.SetSynchronizationContext(ui)
                               Using conn As New MySqlConnection(TestData.Config.BuildConnectionString()), cmd As New MySqlCommand("SELECT 7", conn)
                                   ' The command is started but not awaited. If its continuation
                                   ' is posted to the context, it only completes once the loop
                                   ' below pumps it.
                                   Dim pending = cmd.ExecuteScalarAsync()
                                   Dim work As Action = Nothing
                                   While Not pending.IsCompleted
                                       ' TryTake waits at most 100 ms, so IsCompleted is checked
                                       ' again regularly even when nothing has been posted.
                                       If ui.Queue.TryTake(work, 100) Then work()
                                   End While
                                   ' The loop only exits once pending has completed, so reading
                                   ' Result does not block.
                                   Return pending.Result
                               End Using
                           End Function)
        ' The 20-second limit makes a command that never completes fail the test instead of
        ' hanging the run.
        Assert.True(run.Wait(TimeSpan.FromSeconds(20)), "the command never returned")
        Assert.Equal(7L, Convert.ToInt64(run.Result))
    End Sub

    ' The older repositories, over the synchronous helpers.
    <Fact>
    Public Async Function ApprovedAdminApplicationLeavesThePendingListAndStaysApprovedOnce() As Task
        Dim user = Await TestData.NewUserAsync()
        ' These repository calls are synchronous and are not awaited, unlike the TestData helpers
        ' around them.
        Dim id = AdminApplicationRepository.CreateAdminApplication(user.UserId, "申请")
        Assert.Contains(AdminApplicationRepository.GetPendingAdminApplications(), Function(a) a.Id = id)
        AdminApplicationRepository.ApproveAdminApplication(id)
        Assert.DoesNotContain(AdminApplicationRepository.GetPendingAdminApplications(), Function(a) a.Id = id)
        ' The expiry is set directly in SQL so the second approval can show whether it rewrites
        ' admin_expires_at.
        Await TestData.ScalarAsync("UPDATE users SET admin_expires_at = '2030-01-01' WHERE id = @p0", user.UserId)
        AdminApplicationRepository.ApproveAdminApplication(id)
        ' The date still reads 2030-01-01 after the second approval, so approving an already
        ' approved application leaves the user's expiry unchanged.
        Assert.Equal(New DateTime(2030, 1, 1), Convert.ToDateTime(Await TestData.ScalarAsync("SELECT admin_expires_at FROM users WHERE id = @p0", user.UserId)))
    End Function
End Class
