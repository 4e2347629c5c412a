''' <summary>用户管理 and 管理员管理: the account jobs through AuthService as UserAdminForm, AdminManageForm and their dialogs call it.</summary>
Public Class UserTests

    <Fact>
    Public Async Function AdminManagesOnlyTheUsersItCreated() As Task
        Dim super = Await TestData.SuperAsync()
        ' NewUserAsync with isAdmin True gives an ordinary admin created by the super admin.
        Dim admin = (Await TestData.NewUserAsync(super, True)).UserId
        Dim name = TestData.Unique("u")
        Dim id = Await TestData.Auth.CreateUserAsync(admin, name, "新用户", TestData.Password, False)
        ' SingleOrDefault yields Nothing once the user is gone from the admin's list, and the
        ' check after the delete relies on that.
        Dim listed = Async Function() (Await TestData.Auth.ListUsersAsync(admin)).SingleOrDefault(Function(u) u.Id = id)
        ' Users created by an admin are listed with IsTeamOnly set.
        Assert.True((Await listed()).IsTeamOnly)

        Await TestData.Auth.ResetPasswordAsync(admin, id, "New@12345")
        Await TestData.Auth.RenameUserAsync(admin, id, "改过名")
        Assert.Equal("改过名", (Await listed()).DisplayName)
        Await TestData.Auth.SetUserActiveAsync(admin, id, False)
        Assert.False((Await listed()).IsActive)
        ' A deactivated account cannot log in even with the correct reset password, and
        ' reactivating it lets the same login succeed.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.LoginAsync(name, "New@12345"))
        Await TestData.Auth.SetUserActiveAsync(admin, id, True)
        Assert.Equal(id, (Await TestData.Auth.LoginAsync(name, "New@12345")).UserId)
        Await TestData.Auth.DeleteUserAsync(admin, id)
        Assert.Null(Await listed())

        ' This user is created by the super admin, so the admin can neither see, rename nor delete
        ' it.
        Dim foreign = Await TestData.Auth.CreateUserAsync(super.UserId, TestData.Unique("u"), "别人的", TestData.Password, False)
        Assert.DoesNotContain(foreign, (Await TestData.Auth.ListUsersAsync(admin)).Select(Function(u) u.Id))
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.RenameUserAsync(admin, foreign, "不行"))
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.DeleteUserAsync(admin, foreign))
        ' The super admin cannot delete their own account.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.DeleteUserAsync(super.UserId, super.UserId))
    End Function

    <Fact>
    Public Async Function SuperAdminSetsAdminExpiryRightsAndRecoversTheAccount() As Task
        Dim super = Await TestData.SuperAsync()
        Dim name = TestData.Unique("adm")
        ' An expiry already in the past is refused when the admin is created.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.CreateAdminAsync(super.UserId, name, "管理员", TestData.Password, DateTime.Now.AddDays(-1)))
        Dim id = Await TestData.Auth.CreateAdminAsync(super.UserId, name, "管理员", TestData.Password, DateTime.Now.AddDays(30))
        Dim listed = Async Function() (Await TestData.Auth.ListAdminsAsync(super.UserId)).SingleOrDefault(Function(u) u.Id = id)
        Assert.True((Await listed()).AdminExpiresAt > DateTime.Now.AddDays(29))
        ' An ordinary admin may not list admins.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.ListAdminsAsync(id))

        ' Expired: the admin is read-only until the expiry is cleared by a forced recovery.
        Await TestData.Auth.SetAdminExpiryAsync(super.UserId, id, DateTime.Now.AddMinutes(-1))
        ' An expired admin can still log in, but the session is read-only and writes such as
        ' creating users fail.
        Assert.True((Await TestData.Auth.LoginAsync(name, TestData.Password)).IsReadOnly)
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.CreateUserAsync(id, TestData.Unique("u"), "过期建的", TestData.Password, False))
        ' ForceRecoverAccountAsync returns the display name of the recovered account.
        Assert.Equal("管理员", Await TestData.Auth.ForceRecoverAccountAsync(super.UserId, name, "New@12345", True))
        Dim recovered = Await TestData.Auth.LoginAsync(name, "New@12345")
        Assert.False(recovered.IsReadOnly)
        ' The root account cannot be force-recovered.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.ForceRecoverAccountAsync(super.UserId, "root", "New@12345", True))

        Await TestData.Auth.SetAdminPermissionByUsernameAsync(super.UserId, name, False)
        ' Revoking admin permission drops the account from ListAdminsAsync, and granting it again
        ' brings the account back.
        Assert.Null(Await listed())
        Await TestData.Auth.SetAdminPermissionByUsernameAsync(super.UserId, name, True)
        Assert.NotNull(Await listed())
        ' Root's admin permission cannot be revoked.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.SetAdminPermissionByUsernameAsync(super.UserId, "root", False))
    End Function
End Class
