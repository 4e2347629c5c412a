Imports System.IO
Imports System.Text.RegularExpressions
Imports TxnFlow.Data

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program's own services against the test database and server stand-in that ./run.sh test
''' starts, and the accounts the tests build on.
''' </summary>
Public Module TestData
    Public Const Password As String = "Test@12345"
    Public ReadOnly Config As AppConfig = AppConfig.Load()
    Public ReadOnly Auth As New AuthService(Config)
    Private _counter As Integer

    ''' <summary>A name no other test uses.</summary>
    Public Function Unique(prefix As String) As String
        Return $"{prefix}{DateTime.Now:HHmmss}{Threading.Interlocked.Increment(_counter)}"
    End Function

    ''' <summary>The super administrator, made by first-run setup while the database has no users.</summary>
    Public Async Function SuperAsync() As Task(Of UserSession)
        If Not Await Auth.HasUsersAsync() Then Return Await Auth.CreateFirstAdminAsync("root", "超级管理员", Password)
        Return Await Auth.LoginAsync("root", Password)
    End Function

    ''' <summary>A new account created by creator (the super administrator when Nothing), logged in.</summary>
    Public Async Function NewUserAsync(Optional creator As UserSession = Nothing, Optional isAdmin As Boolean = False) As Task(Of UserSession)
        creator = If(creator, Await SuperAsync())
        Dim name = Unique("u")
        Await Auth.CreateUserAsync(creator.UserId, name, "用户" & name, Password, isAdmin)
        Return Await Auth.LoginAsync(name, Password)
    End Function

    ''' <summary>A new organisation with a new administrator; the session is the administrator's.</summary>
    Public Async Function NewOrganizationAsync() As Task(Of (Admin As UserSession, OrgId As Long))
        Dim super = Await SuperAsync()
        Dim admin = Await NewUserAsync(super, True)
        Dim orgId = Await Auth.CreateOrganizationAsync(super.UserId, Unique("组织"), admin.UserId)
        Return (Await Auth.LoginAsync(admin.Username, Password), orgId)
    End Function

    ''' <summary>A team of a new organisation; the members join it by a request the administrator approves.</summary>
    Public Async Function NewTeamAsync(ParamArray members As UserSession()) As Task(Of (Admin As UserSession, TeamId As Long))
        Dim org = Await NewOrganizationAsync()
        Dim teamId = Await Auth.CreateTeamAsync(org.Admin.UserId, Unique("团队"))
        For Each member In members
            Await Auth.ApproveJoinRequestAsync(org.Admin.UserId, Await Auth.RequestJoinTeamAsync(member.UserId, teamId))
        Next
        Return (Await Auth.GetSessionAsync(org.Admin.UserId), teamId)
    End Function

    Public Function RepoFor(session As UserSession) As TaskRepository
        Return New TaskRepository(Config, session)
    End Function

    Public Async Function ScalarAsync(sql As String, ParamArray values As Object()) As Task(Of Object)
        Using conn As New MySqlConnection(), cmd As New MySqlCommand(sql, conn)
            Await conn.OpenAsync()
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return Await cmd.ExecuteScalarAsync()
        End Using
    End Function

    ''' <summary>The last code the server stand-in mailed to email (read from its outbox file).</summary>
    Public Function MailedCode(email As String) As String
        Dim outbox = File.ReadAllText(Environment.GetEnvironmentVariable("TXNFLOW_OUTBOX"))
        Return Regex.Matches(outbox, "To: " & Regex.Escape(email) & "\nSubject: [^\n]*\n\n[^\n]*?(\d{6})").Cast(Of Match)().Last().Groups(1).Value
    End Function
End Module
