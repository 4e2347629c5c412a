' Implements functional team creation, system team event logging and self-renaming for users.
' CreateFunctionalTeamAsync checks permissions and system setup, validates the name and function
' type, finds the system organization, then inserts the team, logs its creation and adds the
' creator as a member, all on one connection. WriteSystemTeamEventAsync runs on a connection the
' caller has already opened. It looks up a live team by function type and records an org event for
' that team. RenameSelfAsync sets a trimmed, length-capped display name for an active user.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    '======================================================================
    ' 功能团队管理
    '  - createFunctionalTeam(superUserId, name, functionType)
    '  默认写入系统管理组织 (org_id = 系统管理组织, 不写 parent_team_id)。
    '======================================================================

    Public Async Function CreateFunctionalTeamAsync(superUserId As Long, name As String, functionType As String) As Task(Of Long)
        ' Permission and setup checks run before any input validation, so an unauthorized caller
        ' gets the permission error even when the name is empty.
        Await EnsureSuperAdminAsync(superUserId).ConfigureAwait(False)
        Await EnsureSystemSetupAsync(superUserId).ConfigureAwait(False)

        ' A null name becomes empty, so null and whitespace-only names both fail the length check.
        name = If(name, "").Trim()
        If name.Length = 0 Then Throw New AuthException("团队名称不能为空。")

        Dim allowedTypes As String() = {"extension", "approval", "team_limit", "account", "org_lifecycle", "org_create"}
        ' A null or empty type defaults to "extension". The array lookup is an exact match, so
        ' "Extension" is rejected.
        functionType = If(NullIfEmpty(functionType), "extension")
        If Not allowedTypes.Contains(functionType) Then Throw New AuthException("无效的功能。")

        Using conn = Await OpenAsync().ConfigureAwait(False)
            Try
                Dim systemOrgId As Long
                ' Uses the first non-deleted organization flagged is_system. If there is none,
                ' nothing is inserted.
                Using resolveCmd As New MySqlCommand(
                    "SELECT id FROM organizations WHERE is_system = 1 AND deleted_at IS NULL LIMIT 1", conn)
                    Dim orgResult = Await resolveCmd.ExecuteScalarAsync().ConfigureAwait(False)
                    If orgResult Is Nothing OrElse orgResult Is DBNull.Value Then
                        Throw New AuthException("系统管理组织不存在。")
                    End If
                    systemOrgId = Convert.ToInt64(orgResult)
                End Using

                Dim teamId As Long
                Using cmd As New MySqlCommand(
                    "INSERT INTO teams (name, created_by, org_id, function_type) " &
                    "VALUES (@name, @admin, @org, @type)", conn)
                    cmd.Parameters.AddWithValue("@name", name)
                    cmd.Parameters.AddWithValue("@admin", superUserId)
                    cmd.Parameters.AddWithValue("@org", systemOrgId)
                    cmd.Parameters.AddWithValue("@type", If(NullIfEmpty(functionType), "extension"))
                    Await cmd.ExecuteNonQueryAsync().ConfigureAwait(False)
                    ' The new team's auto-increment id is reused as the log reference and the
                    ' membership key.
                    teamId = cmd.LastInsertedId

                    Await WriteOrgLogAsync(conn, systemOrgId, teamId, superUserId, "team_create",
                        $"创建功能团队：{name}", Nothing).ConfigureAwait(False)

                    ' INSERT IGNORE keeps an existing membership row for the creator from raising
                    ' an error.
                    Using memberCmd As New MySqlCommand(
                        "INSERT IGNORE INTO team_members (team_id, user_id) VALUES (@team, @user)", conn)
                        memberCmd.Parameters.AddWithValue("@team", teamId)
                        memberCmd.Parameters.AddWithValue("@user", superUserId)
                        Await memberCmd.ExecuteNonQueryAsync().ConfigureAwait(False)
                    End Using
                    Return teamId
                End Using
            Catch ex As MySqlException When ex.Number = 1062
                Throw New AuthException("团队名称已存在。")
            End Try
        End Using
    End Function

    ''' <summary>
    ''' The caller owns the connection, and this method neither opens nor closes it.
    ''' </summary>
    Private Async Function WriteSystemTeamEventAsync(conn As MySqlConnection,
                                                     functionType As String,
                                                     eventType As String,
                                                     refId As Long,
                                                     title As String,
                                                     content As String,
                                                     createdBy As Long) As Task
        Dim teamId As Long = 0
        Dim orgId As Long = 0
        ' Takes the first non-deleted team with the given function type. The join only requires
        ' that the team's organization row exists.
        Using cmd As New MySqlCommand(
            "SELECT t.id, t.org_id FROM teams t " &
            "JOIN organizations o ON o.id = t.org_id " &
            "WHERE t.function_type = @type AND t.deleted_at IS NULL LIMIT 1", conn)
            cmd.Parameters.AddWithValue("@type", functionType)
            Using reader = Await cmd.ExecuteReaderAsync().ConfigureAwait(False)
                ' With no matching team, the method returns without writing an event, and the
                ' caller is not told.
                If Not Await reader.ReadAsync().ConfigureAwait(False) Then Return
                teamId = Convert.ToInt64(reader.GetValue(0))
                orgId = Convert.ToInt64(reader.GetValue(1))
            End Using
        End Using
        ' The reader has already been disposed here, which matters because a MySQL connection
        ' cannot run a second command while a reader is still open.
        Using evCmd As New MySqlCommand(
            "INSERT INTO org_events (org_id, team_id, event_type, ref_id, title, content, created_by) " &
            "VALUES (@org, @team, @type, @ref, @title, @content, @user)", conn)
            evCmd.Parameters.AddWithValue("@org", orgId)
            evCmd.Parameters.AddWithValue("@team", teamId)
            evCmd.Parameters.AddWithValue("@type", eventType)
            evCmd.Parameters.AddWithValue("@ref", refId)
            evCmd.Parameters.AddWithValue("@title", title)
            evCmd.Parameters.AddWithValue("@content", content)
            evCmd.Parameters.AddWithValue("@user", createdBy)
            Await evCmd.ExecuteNonQueryAsync().ConfigureAwait(False)
        End Using
    End Function

    Public Async Function RenameSelfAsync(userId As Long, newDisplayName As String) As Task
        newDisplayName = If(newDisplayName, "").Trim()
        If newDisplayName.Length = 0 Then Throw New AuthException("姓名不能为空。")
        ' Over-long names are cut instead of rejected; a 60-character name keeps its first 50
        ' characters.
        If newDisplayName.Length > 50 Then newDisplayName = newDisplayName.Substring(0, 50)

        Using conn = Await OpenAsync().ConfigureAwait(False)
            Using cmd As New MySqlCommand(
                "UPDATE users SET display_name = @name WHERE id = @id AND is_active = 1", conn)
                cmd.Parameters.AddWithValue("@name", newDisplayName)
                cmd.Parameters.AddWithValue("@id", userId)
                Dim affected = Await cmd.ExecuteNonQueryAsync().ConfigureAwait(False)
                ' Zero affected rows covers both a missing user id and a user whose is_active is
                ' not 1, so both get the same error.
                If affected = 0 Then Throw New AuthException("账号不存在或已停用。")
            End Using
        End Using
    End Function

End Class
