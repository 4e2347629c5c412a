Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ''' <summary>
    ''' Makes sure the system organisation exists with its extension, approval and team_limit
    ''' function teams and the TestSuper account, as first-run setup creates them. Whatever is
    ''' missing is created with superUserId as its creator, and the new teams get it as a member.
    ''' </summary>
    Public Async Function EnsureSystemSetupAsync(superUserId As Long) As Task
        ' Runs before the connection and transaction open, so anything it checks or throws happens
        ' before any setup row is written, and it is not part of the transaction below.
        Await EnsureSuperAdminAsync(superUserId).ConfigureAwait(False)
        Using conn = Await OpenAsync().ConfigureAwait(False)
            ' Every setup write below shares this transaction, which is committed only at the end;
            ' a throw at any step leaves none of the organization, team, membership or user rows
            ' in place.
            Using trx = conn.BeginTransaction()
                Dim orgId As Long
                Using cmd As New MySqlCommand("SELECT id FROM organizations WHERE is_system = 1 AND deleted_at IS NULL LIMIT 1", conn, trx)
                    Dim found = Await cmd.ExecuteScalarAsync().ConfigureAwait(False)
                    ' orgId stays 0 when no live system organization is found, and the check below
                    ' treats 0 as missing. LIMIT 1 without ORDER BY keeps one row if several
                    ' match.
                    If found IsNot Nothing AndAlso found IsNot DBNull.Value Then orgId = Convert.ToInt64(found)
                End Using
                If orgId = 0 Then
                    Using cmd As New MySqlCommand(
                        "INSERT INTO organizations (name, admin_user_id, created_by, max_teams, is_system, expires_at) VALUES ('TnxFlow系统管理组织', @user, @user, 0, 1, NULL)", conn, trx)
                        cmd.Parameters.AddWithValue("@user", superUserId)
                        Await cmd.ExecuteNonQueryAsync().ConfigureAwait(False)
                        orgId = cmd.LastInsertedId
                    End Using
                End If

                ' Each tuple is (team name, function_type). Only function_type decides whether a
                ' team exists, so a renamed team still counts, while a soft-deleted one is
                ' replaced by a new team.
                For Each functionTeam In {("组织延期团队", "extension"), ("创建组织审批团队", "approval"), ("团队数量管理团队", "team_limit")}
                    Using cmd As New MySqlCommand("SELECT COUNT(*) FROM teams WHERE org_id = @org AND function_type = @type AND deleted_at IS NULL", conn, trx)
                        cmd.Parameters.AddWithValue("@org", orgId)
                        cmd.Parameters.AddWithValue("@type", functionTeam.Item2)
                        If Convert.ToInt32(Await cmd.ExecuteScalarAsync().ConfigureAwait(False)) > 0 Then Continue For
                    End Using
                    Using cmd As New MySqlCommand("INSERT INTO teams (name, created_by, org_id, function_type) VALUES (@name, @user, @org, @type)", conn, trx)
                        cmd.Parameters.AddWithValue("@name", functionTeam.Item1)
                        cmd.Parameters.AddWithValue("@user", superUserId)
                        cmd.Parameters.AddWithValue("@org", orgId)
                        cmd.Parameters.AddWithValue("@type", functionTeam.Item2)
                        Await cmd.ExecuteNonQueryAsync().ConfigureAwait(False)
                        ' Only a team created in this run gets superUserId as a member; an
                        ' existing function team is left as it is. INSERT IGNORE skips a
                        ' membership row that already exists.
                        Using member As New MySqlCommand("INSERT IGNORE INTO team_members (team_id, user_id) VALUES (@team, @user)", conn, trx)
                            member.Parameters.AddWithValue("@team", cmd.LastInsertedId)
                            member.Parameters.AddWithValue("@user", superUserId)
                            Await member.ExecuteNonQueryAsync().ConfigureAwait(False)
                        End Using
                    End Using
                Next

                ' Any user named TestSuper counts, whatever its is_test_account flag, whereas
                ' SetTestSuperActiveAsync only acts on a TestSuper row with the flag set.
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM users WHERE username = 'TestSuper'", conn, trx)
                    If Convert.ToInt32(Await cmd.ExecuteScalarAsync().ConfigureAwait(False)) = 0 Then
                        Using insert As New MySqlCommand(
                            "INSERT INTO users (username, email, display_name, password_hash, created_by, is_admin, is_super_admin, is_test_account, is_active, is_self_registered) VALUES ('TestSuper', 'test_super@txnflow.local', '测试超级管理员', @hash, @user, 1, 1, 1, 1, 0)", conn, trx)
                            ' The hash is built from a random GUID whose text is kept nowhere, so
                            ' no password for the new account is handed out.
                            insert.Parameters.AddWithValue("@hash", PasswordHasher.Hash(Guid.NewGuid().ToString("N")))
                            insert.Parameters.AddWithValue("@user", superUserId)
                            Await insert.ExecuteNonQueryAsync().ConfigureAwait(False)
                            ' Runs only when TestSuper is created in this call. The SELECT has no
                            ' deleted_at filter, so every team row of the organization gets the
                            ' account, soft-deleted ones included.
                            Using member As New MySqlCommand("INSERT IGNORE INTO team_members (team_id, user_id) SELECT id, @user FROM teams WHERE org_id = @org", conn, trx)
                                member.Parameters.AddWithValue("@user", insert.LastInsertedId)
                                member.Parameters.AddWithValue("@org", orgId)
                                Await member.ExecuteNonQueryAsync().ConfigureAwait(False)
                            End Using
                        End Using
                    End If
                End Using
                trx.Commit()
            End Using
        End Using
    End Function

    Public Function AcceptTeamInviteAsync(userId As Long, requestId As Long) As Task
        ' ownerId is the caller, so only the invited user can accept. The member is added inside
        ' the transaction before the request is marked approved, so a failing add leaves the
        ' invitation pending.
        Return CloseTeamRequestAsync(requestId, "admin_invite", userId, "approved", userId,
                                     Function(conn, tx, req) AddMemberAsync(conn, tx, req.TeamId, userId))
    End Function

    Public Function RejectTeamInviteAsync(userId As Long, requestId As Long) As Task
        ' No step runs, so rejecting only changes the invitation's status.
        Return CloseTeamRequestAsync(requestId, "admin_invite", userId, "rejected", userId, Nothing)
    End Function

    Public Async Function RejectJoinRequestAsync(adminUserId As Long, requestId As Long) As Task
        ' The write check runs on its own, before the transaction opens. The team-owner check has
        ' to wait for the loaded request, because the team id only becomes known then.
        Await EnsureAdminWritableAsync(adminUserId)
        ' ownerId is Nothing, so a join request from any user matches, provided the owner check in
        ' the step does not throw.
        Await CloseTeamRequestAsync(requestId, "user_request", Nothing, "rejected", adminUserId,
                                    Function(conn, tx, req) EnsureTeamOwnerAsync(adminUserId, req.TeamId))
    End Function

    Public Function CancelTeamRequestAsync(userId As Long, requestId As Long) As Task
        ' The user may cancel only a pending join request they made themselves; nothing else is
        ' changed.
        Return CloseTeamRequestAsync(requestId, "user_request", userId, "cancelled", userId, Nothing)
    End Function

    ''' <summary>
    ''' Answers one pending request in a transaction: the request must still be pending in the given
    ''' direction (and belong to ownerId when given); step runs on it before it is marked, and a
    ''' failure anywhere leaves everything as it was.
    ''' </summary>
    Private Async Function CloseTeamRequestAsync(requestId As Long, direction As String, ownerId As Long?, status As String, responderId As Long,
                                                 [step] As Func(Of MySqlConnection, MySqlTransaction, TeamRequestInfo, Task)) As Task
        Using conn = Await OpenAsync()
            Using tx = conn.BeginTransaction()
                Dim req = Await GetPendingRequestAsync(conn, tx, requestId, direction, ownerId)
                ' One message covers every way the lookup can come back empty.
                If req Is Nothing Then Throw New AuthException("申请不存在或已处理。")
                If [step] IsNot Nothing Then Await [step](conn, tx, req)
                ' Marking comes after the step, so a request is never marked when its step threw.
                Await MarkRequestAsync(conn, tx, requestId, status, responderId)
                tx.Commit()
            End Using
        End Using
    End Function

End Class
