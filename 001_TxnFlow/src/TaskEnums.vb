''' <summary>
''' Holds the string codes stored for task statuses and scopes, plus helpers that turn a code into
''' Chinese display text and check that a status is one of the three known codes.
''' </summary>
Public Module TaskStatuses
    Public Const Todo As String = "todo"
    Public Const Doing As String = "doing"
    Public Const Done As String = "done"

    Public Function TextOf(ByVal status As String) As String
        Select Case status
            Case Todo : Return "待处理"
            Case Doing : Return "进行中"
            Case Done : Return "已完成"
            ' An unrecognised status code is shown as the raw code itself rather than failing.
            Case Else : Return status
        End Select
    End Function

    Public Function IsValid(ByVal status As String) As Boolean
        Return status = Todo OrElse status = Doing OrElse status = Done
    End Function
End Module

Public Module TaskScopes
    Public Const Personal As String = "personal"
    Public Const Team As String = "team"
    Public Const Organization As String = "organization"
    Public Const Role As String = "role"

    Public Function TextOf(ByVal scope As String) As String
        If scope = Team Then Return "团队"
        If scope = Organization Then Return "组织"
        If scope = Role Then Return "角色"
        ' Personal and every unrecognised scope fall through to the personal label, unlike status
        ' text, which echoes unknown codes.
        Return "个人"
    End Function
End Module
