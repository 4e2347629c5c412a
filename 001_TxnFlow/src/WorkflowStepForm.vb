' Builds a fixed-size modal dialog entirely in code to edit one workflow step: its name, operator
' users and teams, three permission flags, and a subset of variables. The constructor creates
' every control as a local variable and pre-checks list items from the Id and string lists it is
' given. The OK click handler is a lambda that captures those locals along with `members` and
' `teams`; it validates the input and copies the values into the public properties. The handler
' maps checked positions in the user and team lists back to `members` and `teams` by index, so
' both lists must keep the order in which they were passed. Callers read the properties after
' `ShowDialog` returns OK.
Imports TxnFlow.Resources

''' <summary>
''' Modal editor for one workflow step. Results are written to the public properties only when OK
''' passes validation; after Cancel they keep their defaults. AffectedData has no control and keeps
''' the value passed in.
''' </summary>
Public Class WorkflowStepForm
    Inherits DpiForm

    ''' <summary>步骤名称（供调用方读取）</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property StepName As String = ""
    ''' <summary>已选操作人 Id（供调用方读取）</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property SelectedUserIds As New List(Of Long)
    ''' <summary>已选操作团队 Id（供调用方读取）</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property SelectedTeamIds As New List(Of Long)
    ''' <summary>是否可新建表格（供调用方读取）</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property CanCreateTable As Boolean
    ''' <summary>是否可审核表格（供调用方读取）</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property CanReviewTable As Boolean
    ''' <summary>是否可打印表格（供调用方读取）</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property CanPrint As Boolean

    ''' <summary>操作影响数据（表格/变量）</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property AffectedData As String = "流程表格"

    ''' <summary>影响的变量Id列表</summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property AffectedVariables As New List(Of String)

    ''' <summary>
    ''' `members` is iterated without a Nothing check, so it must not be Nothing; every other list
    ''' parameter may be Nothing, which leaves its list unchecked or empty.
    ''' </summary>
    Public Sub New(title As String, members As List(Of UserInfo),
                   Optional selected As List(Of Long) = Nothing,
                   Optional initialName As String = "",
                   Optional canCreate As Boolean = False,
                   Optional canReview As Boolean = False,
                   Optional canPrint As Boolean = False,
                   Optional teams As List(Of TeamInfo) = Nothing,
                   Optional affectedData As String = "流程表格",
                   Optional variables As List(Of String) = Nothing,
                   Optional selectedVariables As List(Of String) = Nothing,
                   Optional selectedTeams As List(Of Long) = Nothing)
        Me.Text = title
        Me.Font = UiTheme.BaseFont
        ' `Me.` is required here because the parameter `affectedData` shadows the property of the
        ' same name (VB names are case-insensitive); the value is stored as given, and no later
        ' code changes it.
        Me.AffectedData = affectedData
        StartPosition = FormStartPosition.CenterParent
        ' All controls use absolute pixel positions laid out for this 460×760 client area, so
        ' resizing it means moving the controls below.
        ClientSize = New Size(460, 760)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.White

        ' 步骤名称
        Dim lblName As New Label With {.Text = "步骤名称", .AutoSize = True, .Location = New Point(20, 18)}
        Controls.Add(lblName)
        Dim txtStep As New TextBox With {
            .Location = New Point(20, 40),
            .Width = 410,
            .Text = initialName
        }
        Controls.Add(txtStep)

        ' 操作人员（可多选）
        Dim lblPerson As New Label With {
            .Text = "可操作人员（可多选）",
            .AutoSize = True,
            .Location = New Point(20, 74)
        }
        Controls.Add(lblPerson)
        Dim clbUsers As New CheckedListBox With {
            .Location = New Point(20, 96),
            .Size = New Size(410, 190),
            .CheckOnClick = True
        }
        For Each m In members
            ' `Add` returns the new item's index, which equals the position of `m` in `members`;
            ' the OK handler depends on this to turn checked indices back into Ids.
            Dim idx = clbUsers.Items.Add($"{m.DisplayName}（{m.Username}）")
            ' 选中基于 Id 集合，而非标识文本比对，避免重名的误勾选
            If selected IsNot Nothing AndAlso selected.Contains(m.Id) Then
                clbUsers.SetItemChecked(idx, True)
            End If
        Next
        Controls.Add(clbUsers)

        ' 操作团队（可多选）
        Dim lblTeam As New Label With {
            .Text = "可操作团队（可多选，与人员二选一或同时指定）",
            .AutoSize = True,
            .Location = New Point(20, 300)
        }
        Controls.Add(lblTeam)
        Dim clbTeams As New CheckedListBox With {
            .Location = New Point(20, 322),
            .Size = New Size(410, 100),
            .CheckOnClick = True
        }
        If teams IsNot Nothing Then
            For Each t In teams
                Dim idx = clbTeams.Items.Add(t.Name)
                ' `selectedTeams` is consulted only when `teams` is supplied; without `teams`, the
                ' team list stays empty.
                If selectedTeams IsNot Nothing AndAlso selectedTeams.Contains(t.Id) Then
                    clbTeams.SetItemChecked(idx, True)
                End If
            Next
        End If
        Controls.Add(clbTeams)

        ' 可新建表格
        Dim chkCanCreate As New CheckBox With {
            .Text = "可新建表格",
            .Checked = canCreate,
            .AutoSize = True,
            .Location = New Point(20, 438)
        }

        ' 可审核表格
        Dim chkCanReview As New CheckBox With {
            .Text = "可审核表格",
            .Checked = canReview,
            .AutoSize = True,
            .Location = New Point(150, 438)
        }

        ' 可打印表格
        Dim chkCanPrint As New CheckBox With {
            .Text = "可打印表格",
            .Checked = canPrint,
            .AutoSize = True,
            .Location = New Point(280, 438)
        }

        Controls.Add(chkCanCreate)
        Controls.Add(chkCanReview)
        Controls.Add(chkCanPrint)

        ' 影响变量（可多选）
        Dim lblVars As New Label With {
            .Text = "影响变量（可多选，不选表示全部）",
            .AutoSize = True,
            .Location = New Point(20, 500)
        }
        Controls.Add(lblVars)

        Dim clbVars As New CheckedListBox With {
            .Location = New Point(20, 522),
            .Size = New Size(410, 110),
            .CheckOnClick = True
        }

        If variables IsNot Nothing Then
            For Each v In variables
                Dim idx = clbVars.Items.Add(v)
                ' `Replace` changes every occurrence of the prefix. For example, item `表前:X` is
                ' also checked when the selection holds `表外:X`. An item without that prefix gives
                ' `altV` equal to `v`, so only the exact match counts.
                Dim altV = v.Replace("表前:", "表外:")
                If selectedVariables IsNot Nothing Then
                    If selectedVariables.Contains(v) OrElse selectedVariables.Contains(altV) Then
                        clbVars.SetItemChecked(idx, True)
                    End If
                End If
            Next
        End If

        Controls.Add(clbVars)

        ' 按钮
        Dim btnOK As New Button With {
            .Text = "确定",
            .Location = New Point(260, 660),
            .Width = 80
        }
        ' Cancel has a `DialogResult`, so it closes the form without any handler. OK has none, so
        ' the form stays open until the handler below sets `Me.DialogResult`.
        Dim btnCancel As New Button With {
            .Text = "取消",
            .DialogResult = DialogResult.Cancel,
            .Location = New Point(350, 660),
            .Width = 80
        }
        Controls.Add(btnOK)
        Controls.Add(btnCancel)
        ' Pressing Enter raises the OK click and therefore runs the same validation; pressing
        ' Escape acts as Cancel.
        AcceptButton = btnOK
        CancelButton = btnCancel

        AddHandler btnOK.Click, Sub(s, e)
                                    ' Each failed check returns before any property is written, so
                                    ' the dialog stays open and the earlier results are untouched.
                                    If String.IsNullOrWhiteSpace(txtStep.Text) Then
                                        MessageBox.Show(Me, "请填写步骤名称。", "流程", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                        Return
                                    End If
                                    ' At least one person or one team is enough; a step with only
                                    ' teams and no users passes.
                                    If clbUsers.CheckedItems.Count = 0 AndAlso clbTeams.CheckedItems.Count = 0 Then
                                        MessageBox.Show(Me, "每个步骤至少指定一个操作人。", "流程", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                        Return
                                    End If

                                    StepName = txtStep.Text.Trim()
                                    CanCreateTable = chkCanCreate.Checked
                                    CanReviewTable = chkCanReview.Checked
                                    ' `Me.` is needed because, inside this lambda, `CanPrint`
                                    ' alone would resolve to the constructor parameter `canPrint`,
                                    ' not to the property.
                                    Me.CanPrint = chkCanPrint.Checked

                                    ' 读取影响变量
                                    AffectedVariables.Clear()
                                    ' The stored strings are the item texts exactly as listed in
                                    ' `variables`, never the alternate prefix spelling. If nothing
                                    ' is checked, the list ends up empty.
                                    For Each item In clbVars.CheckedItems
                                        AffectedVariables.Add(Convert.ToString(item))
                                    Next

                                    ' 读取选中的团队Id
                                    SelectedTeamIds.Clear()
                                    ' `CheckedIndices` lists positions in ascending order, and
                                    ' each position indexes straight into `teams`. The lists are
                                    ' cleared and refilled in place, so a caller holding a
                                    ' reference to the same list instance sees the new contents.
                                    If teams IsNot Nothing Then
                                        For Each i In clbTeams.CheckedIndices
                                            SelectedTeamIds.Add(teams(i).Id)
                                        Next
                                    End If

                                    ' 读取选中人员的Id（通过索引），Id 稳定，规避重名误判
                                    SelectedUserIds.Clear()
                                    ' Same index-to-Id mapping as for teams, using `members`.
                                    ' `SelectedUserIds` is cleared first so repeated runs don't
                                    ' accumulate Ids.
                                    For i = 0 To clbUsers.CheckedIndices.Count - 1
                                        ' 用 Id 作为选中标识，重名也不误勾
                                        SelectedUserIds.Add(members(clbUsers.CheckedIndices(i)).Id)
                                    Next
                                    ' Setting `DialogResult` on a modal form closes it, and
                                    ' `ShowDialog` returns OK only along this path.
                                    Me.DialogResult = DialogResult.OK
                                End Sub
    End Sub

End Class
