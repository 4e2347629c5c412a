Imports System.IO

''' <summary>The wallpaper centre's jobs: my wallpapers, wallpaper tasks, and the desktop set when one falls due.</summary>
Public Class WallpaperTests

    ''' <summary>A team member with a wallpaper the team's administrator can give them.</summary>
    Private Shared Async Function MemberWithWallpaperAsync() As Task(Of (Admin As UserSession, TeamId As Long, Member As UserSession, WallId As Long))
        Dim member = Await TestData.NewUserAsync()
        Dim t = Await TestData.NewTeamAsync(member)
        ' The member uploads a three-byte image, and that exact content is later compared with the
        ' file written to disk.
        Await WallpaperRepository.UploadAsync(member.UserId, "海边.jpg", {1, 2, 3}, "image/jpeg")
        ' Index 0 is the newest upload, and it is the only wallpaper this member has.
        Return (t.Admin, t.TeamId, member, (Await WallpaperRepository.ListAsync(member.UserId))(0).Id)
    End Function

    ''' <summary>ApplyLatestAsync with this machine's switch set as given, restored afterwards.</summary>
    Private Shared Async Function ApplyAsync(userId As Long, enabled As Boolean) As Task(Of Boolean)
        ' The switch is saved per machine, so it is restored in Finally to keep a failed assertion
        ' from leaving it changed for later tests.
        Dim saved = WallpaperSettings.Load()
        WallpaperSettings.Save(New WallpaperSettings() With {.Enabled = enabled})
        Try
            Return Await WallpaperService.ApplyLatestAsync(userId)
        Finally
            WallpaperSettings.Save(saved)
        End Try
    End Function

    <Fact>
    Public Async Function UploadKeepsTheNewestTwoAndOnlyTheOwnerDeletes() As Task
        Dim user = Await TestData.NewUserAsync()
        For i = 1 To 3
            ' Each upload's content is one byte equal to its index, which tells the stored images
            ' apart.
            Await WallpaperRepository.UploadAsync(user.UserId, $"壁纸{i}.jpg", {CByte(i)}, "image/jpeg")
        Next
        Dim walls = Await WallpaperRepository.ListAsync(user.UserId)
        ' After three uploads only the newest two remain, listed newest first.
        Assert.Equal({"壁纸3.jpg", "壁纸2.jpg"}, walls.Select(Function(w) w.Name))
        Assert.Equal({CByte(3)}, Await WallpaperRepository.GetDataAsync(walls(0).Id))
        ' Empty image data is refused with InvalidOperationException.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() WallpaperRepository.UploadAsync(user.UserId, "空.jpg", {}, "image/jpeg"))

        ' A different user deleting this wallpaper raises no error and removes nothing, as the
        ' final list shows.
        Await WallpaperRepository.DeleteAsync((Await TestData.NewUserAsync()).UserId, walls(0).Id)
        Await WallpaperRepository.DeleteAsync(user.UserId, walls(1).Id)
        Assert.Equal({walls(0).Id}, (Await WallpaperRepository.ListAsync(user.UserId)).Select(Function(w) w.Id))
    End Function

    <Fact>
    Public Async Function ADueTaskSetsTheMembersDesktopOnlyWithTheSwitchOn() As Task
        Dim m = Await MemberWithWallpaperAsync()
        ' With the member in the creator position the call fails, while the same call with the
        ' admin there succeeds.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(
            Function() WallpaperRepository.CreateTaskAsync(Nothing, m.TeamId, m.Member.UserId, m.Member.UserId, m.WallId, DateTime.Now, Nothing))
        Await WallpaperRepository.CreateTaskAsync(Nothing, m.TeamId, m.Admin.UserId, m.Member.UserId, m.WallId, DateTime.Now.AddHours(1), Nothing)
        ' The task falls due in an hour, so nothing is applied yet.
        Assert.False(Await ApplyAsync(m.Member.UserId, True))

        Await WallpaperRepository.CreateTaskAsync(Nothing, m.TeamId, m.Admin.UserId, m.Member.UserId, m.WallId, DateTime.Now.AddMinutes(-1), Nothing)
        ' With the switch off, a due task is not applied and stays in the due list.
        Assert.False(Await ApplyAsync(m.Member.UserId, False))
        Dim due = Assert.Single(Await WallpaperRepository.ListDueAsync(m.Member.UserId))
        Dim record = Environment.GetEnvironmentVariable("TXNFLOW_WALLPAPER_RECORD")
        ' The image is expected under wallpapers in the base directory, named by user id and task
        ' id.
        Dim written = Path.Combine(AppContext.BaseDirectory, "wallpapers", $"wallpaper_{m.Member.UserId}_{due.Id}.jpg")
        ' Both files are deleted first so that the assertions can only see what this ApplyAsync
        ' call writes.
        File.Delete(record)
        File.Delete(written)
        Assert.True(Await ApplyAsync(m.Member.UserId, True))
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, File.ReadAllBytes(written))
        ' The record file holds the path of the image that was set as the desktop.
        Assert.Equal(written, File.ReadAllText(record).TrimEnd())
        ' The same image again: the desktop is set, but nothing changed.
        Assert.False(Await ApplyAsync(m.Member.UserId, True))
    End Function

    <Fact>
    Public Async Function TheCreatorModifiesAndDeletesATask() As Task
        Dim m = Await MemberWithWallpaperAsync()
        Await WallpaperRepository.CreateTaskAsync(Nothing, m.TeamId, m.Admin.UserId, m.Member.UserId, m.WallId, DateTime.Now.AddHours(1), Nothing)
        ' WallpaperTaskStore.ListAsync lists tasks by their creator, the admin.
        Dim item = Assert.Single(Await WallpaperTaskStore.ListAsync(m.Admin.UserId))
        ' A task without an end date shows 长期 as its end text and is active.
        Assert.Equal((m.Member.DisplayName, "海边.jpg", "长期", "active"), (item.TargetName, item.WallpaperName, item.EndText, item.Status))

        Dim other = (Await TestData.NewOrganizationAsync()).Admin
        Dim dueAt = DateTime.Today.AddDays(1).AddHours(9)
        ' An admin of another organisation cannot update the task.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() WallpaperTaskStore.UpdateAsync(other.UserId, item.Id, m.TeamId, m.Member.UserId, m.WallId, dueAt, Nothing))
        ' An end equal to the due time is refused, so the end must come after the due time.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() WallpaperTaskStore.UpdateAsync(m.Admin.UserId, item.Id, m.TeamId, m.Member.UserId, m.WallId, dueAt, dueAt))
        Await WallpaperTaskStore.UpdateAsync(m.Admin.UserId, item.Id, m.TeamId, m.Member.UserId, m.WallId, dueAt, dueAt.AddDays(1))
        item = Assert.Single(Await WallpaperTaskStore.ListAsync(m.Admin.UserId))
        Assert.Equal((dueAt, CType(dueAt.AddDays(1), Date?)), (item.DueAt, item.EndAt))

        ' A delete by someone other than the creator raises no error and leaves the task in place.
        Await WallpaperTaskStore.DeleteAsync(other.UserId, item.Id)
        Assert.Single(Await WallpaperTaskStore.ListAsync(m.Admin.UserId))
        Await WallpaperTaskStore.DeleteAsync(m.Admin.UserId, item.Id)
        Assert.Empty(Await WallpaperTaskStore.ListAsync(m.Admin.UserId))
    End Function

    <Fact>
    Public Async Function EndedTasksExpireAndGoTwoWeeksLater() As Task
        Dim m = Await MemberWithWallpaperAsync()
        Dim now = DateTime.Now
        ' Every task is dated relative to one captured now, so the day offsets stay exact across
        ' the three calls.
        Dim create = Function(dueDays As Integer, endAt As Date?) WallpaperRepository.CreateTaskAsync(Nothing, m.TeamId, m.Admin.UserId, m.Member.UserId, m.WallId, now.AddDays(dueDays), endAt)
        Await create(-2, now.AddHours(-1))  ' ended an hour ago: expired, kept
        Await create(-40, now.AddDays(-15)) ' ended over two weeks ago: deleted
        Await create(-1, Nothing)           ' no end: stays active
        ' CleanupAsync marks ended tasks expired and deletes those that ended more than two weeks
        ' ago, so the task that ended 15 days ago disappears.
        Await WallpaperRepository.CleanupAsync()
        Dim tasks = Await WallpaperTaskStore.ListAsync(m.Admin.UserId)
        ' The list shows the active task before the expired one.
        Assert.Equal({"active", "expired"}, tasks.Select(Function(t) t.Status))
        ' Only the task without an end is due, because the expired task is not offered even though
        ' its due date has passed.
        Assert.Equal(tasks(0).Id, Assert.Single(Await WallpaperRepository.ListDueAsync(m.Member.UserId)).Id)
    End Function
End Class
