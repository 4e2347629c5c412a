''' <summary>
''' Plain data holders for workflow definitions, step drafts for editing, saved steps, running
''' instances, log entries, table rows and templates. String properties start empty and list
''' properties start as new lists, so a freshly created object has no null members. Read-only
''' properties turn stored status and action codes into Chinese display labels, and any code they do
''' not recognise falls through to a default label.
''' </summary>
Public Class WorkflowInfo
    Public Property Id As Long
    Public Property Name As String = ""
    Public Property TeamId As Long
    Public Property TeamName As String = ""
    Public Property OrgId As Long
    Public Property OrgName As String = ""
    Public Property StepCount As Integer
    Public Property TableColumns As String = ""
    Public Property CreatedByName As String = ""
    Public Property CreatedAt As DateTime

    Public ReadOnly Property DisplayText As String
        Get
            ' The team name is used unless it is blank or whitespace, in which case the
            ' organisation name is used. For example, Name "报销", TeamName " ", OrgName "总部" and
            ' StepCount 3 give "报销（总部，3 步）".
            Return Name & "（" & If(String.IsNullOrWhiteSpace(TeamName), OrgName, TeamName) & "，" & StepCount & " 步）"
        End Get
    End Property
End Class

Public Class WorkflowStepDraft
    Public Property Name As String = ""
    ''' <summary>
    ''' UserIds and TeamIds start as empty lists, so callers can add to them without creating them
    ''' first.
    ''' </summary>
    Public Property UserIds As New List(Of Long)
    Public Property TeamIds As New List(Of Long)
    Public Property CanCreateTable As Boolean
    Public Property CanReviewTable As Boolean
    Public Property CanPrint As Boolean
    Public Property AffectedData As String = "流程表格"
    Public Property AffectedVariables As New List(Of String)
    Public Property TableColumns As String = ""
End Class

Public Class WorkflowStepInfo
    Public Property Id As Long
    Public Property WorkflowId As Long
    Public Property StepOrder As Integer
    Public Property Name As String = ""
    Public Property AssigneeIds As New List(Of Long)
    Public Property AssigneeNames As String = ""
    Public Property TeamIds As New List(Of Long)
    Public Property TeamNames As String = ""
    Public Property CanCreateTable As Boolean
    Public Property CanReviewTable As Boolean
    Public Property CanPrint As Boolean
    Public Property AffectedData As String = "流程表格"
    Public Property AffectedVariables As New List(Of String)
    Public Property TableColumns As String = ""
End Class

Public Class WorkflowInstanceInfo
    Public Property Id As Long
    Public Property WorkflowId As Long
    Public Property WorkflowName As String = ""
    Public Property TeamName As String = ""
    Public Property Title As String = ""
    Public Property Status As String = "running"
    Public Property CurrentStepOrder As Integer
    Public Property CurrentStepName As String = ""
    Public Property CreatedByName As String = ""
    Public Property CreatedAt As DateTime
    ''' <summary>
    ''' This is nullable so that an instance with no completion time can be represented.
    ''' </summary>
    Public Property CompletedAt As DateTime?

    Public ReadOnly Property StatusText As String
        Get
            ' Only "completed" counts as finished, so "running" or any unexpected value shows as
            ' in progress.
            Return If(Status = "completed", "已完成", "进行中")
        End Get
    End Property

    Public ReadOnly Property CurrentStepText As String
        Get
            ' Once the instance is completed, the stored step name is ignored.
            Return If(Status = "completed", "流程完成", CurrentStepName)
        End Get
    End Property
End Class

Public Class WorkflowLogInfo
    Public Property StepName As String = ""
    Public Property UserName As String = ""
    Public Property Action As String = ""
    Public Property Note As String = ""
    Public Property CreatedAt As DateTime

    Public ReadOnly Property ActionText As String
        Get
            ' Only "complete" maps to 完成步骤, and every other action shows the generic 操作记录 label.
            Return If(Action = "complete", "完成步骤", "操作记录")
        End Get
    End Property
End Class

Public Class WorkflowTableRowInfo
    Public Property Id As Long
    Public Property Data As New Dictionary(Of String, String)
    Public Property Status As String = "pending"
    Public Property CreatedByName As String = ""
    Public Property ReviewedByName As String = ""
    Public Property CreatedAt As DateTime

    Public ReadOnly Property StatusText As String
        Get
            ' "pending" has no case of its own and, like any unrecognised status, reaches Case
            ' Else and shows as 待审核.
            Select Case Status
                Case "approved"
                    Return "已通过"
                Case "rejected"
                    Return "已驳回"
                Case Else
                    Return "待审核"
            End Select
        End Get
    End Property
End Class

Public Class TableTemplateRecord
    Public Property Id As Long
    Public Property OrgId As Long
    Public Property Name As String = ""
    Public Property Definition As String = ""

    ''' <summary>
    ''' Returning Name lets list controls that have no display member set show the template name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
