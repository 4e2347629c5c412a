Imports System.Threading

''' <summary>
''' The start. --selftest runs the built-in self-test on the console and exits with its result;
''' otherwise the first-run setup or the login (skipped by a saved automatic login) and then the
''' main window, shown again after each 切换用户. --minimized starts in the tray.
''' </summary>
Public Module Program

    <STAThread>
    Public Function Main(args As String()) As Integer
        Dim isSelfTest = args.Contains("--selftest")
        If isSelfTest Then
            ConsoleHelper.TryAttachParentConsole()
        Else
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
        End If

        Dim config As AppConfig
        Try
            config = AppConfig.Load()
        Catch ex As Exception
            If isSelfTest Then
                Console.Error.WriteLine(ex.Message)
            Else
                MessageBox.Show(ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return 2
        End Try
        AppConst.ConnectionString = config.BuildConnectionString()
        If isSelfTest Then Return SelfTest.ExecuteAsync(config).GetAwaiter().GetResult()

        Dim createdNew As Boolean
        Using showEvent As New EventWaitHandle(False, EventResetMode.AutoReset, "TxnFlow.ShowMainWindow", createdNew)
            ' A copy is already running: it shows its window, and this one ends.
            If Not createdNew Then
                showEvent.Set()
                Return 0
            End If
            AddHandler Application.ThreadException, Sub(sender, e) ReportError(e.Exception)
            AddHandler AppDomain.CurrentDomain.UnhandledException, Sub(sender, e) Logging.WriteError("未处理的异常", TryCast(e.ExceptionObject, Exception))
            Logging.Info("TxnFlow 启动")

            Dim auth As New AuthService(config)
            Dim minimized = args.Contains("--minimized") OrElse config.Ui.StartMinimized
            Dim session = AutoLogin(auth)
            Do
                If session Is Nothing Then session = ShowLogin(auth)
                If session Is Nothing Then Return 0
                CheckAuth.AdminID = session.UserId
                Using mainForm As New MainForm(config, auth, session, minimized, showEvent)
                    Application.Run(mainForm)
                    If Not mainForm.LogoutRequested Then Return 0
                End Using
                ' 切换用户 ends the saved automatic login as well.
                Dim saved = LocalLoginStore.Load()
                If saved IsNot Nothing Then
                    Try
                        Task.Run(Function() auth.RevokeAutoLoginTokenAsync(saved.Token)).GetAwaiter().GetResult()
                    Catch ex As Exception
                        Logging.WriteError("注销自动登录令牌失败", ex)
                    End Try
                End If
                LocalLoginStore.Clear()
                session = Nothing
                minimized = False
            Loop
        End Using
    End Function

    ''' <summary>The saved login's session, or Nothing; a refused token is forgotten.</summary>
    Private Function AutoLogin(auth As AuthService) As UserSession
        Dim saved = LocalLoginStore.Load()
        If saved Is Nothing Then Return Nothing
        Try
            Dim session = Task.Run(Function() auth.LoginWithTokenAsync(saved.Username, saved.Token)).GetAwaiter().GetResult()
            If session Is Nothing Then LocalLoginStore.Clear()
            Return session
        Catch ex As Exception
            Logging.WriteError("自动登录失败", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>SetupForm while there are no users, else LoginForm; Nothing when the user quits.</summary>
    Private Function ShowLogin(auth As AuthService) As UserSession
        Dim hasUsers As Boolean
        Try
            hasUsers = Task.Run(Function() auth.HasUsersAsync()).GetAwaiter().GetResult()
        Catch ex As Exception
            ReportError(ex)
            Return Nothing
        End Try
        If Not hasUsers Then
            Using setup As New SetupForm(auth)
                Return If(setup.ShowDialog() = DialogResult.OK, SetupForm.LastSession, Nothing)
            End Using
        End If
        Using login As New LoginForm(auth)
            Return If(login.ShowDialog() = DialogResult.OK, LoginForm.LastSession, Nothing)
        End Using
    End Function

    Private Sub ReportError(ex As Exception)
        Logging.WriteError("未处理的异常", ex)
        MessageBox.Show(ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

End Module
