' Describes a table layout (title, optional subtitle, footer, sized columns, row, header and font
' sizes) and builds it from a stored string. Parse accepts either JSON as written by ToJson or a
' plain comma-separated list of column names, and always returns at least one column.
Imports System.Text.Json

Public Class TableTemplateColumn
    Public Property Name As String = ""
    Public Property Width As Integer = 120
End Class

Public Class TableTemplateInfo
    Public Property Name As String = "流程表格"
    Public Property ShowSubtitle As Boolean = True
    Public Property Subtitle As String = ""
    Public Property Footer As String = ""
    Public Property Columns As New List(Of TableTemplateColumn)
    Public Property RowHeight As Integer = 30
    Public Property HeaderHeight As Integer = 36
    Public Property FontSize As Single = 10.0F
    Public Property NameFontSize As Single = 14.0F
    Public Property SubtitleFontSize As Single = 10.0F
    Public Property FooterFontSize As Single = 10.0F
    ''' <summary>单位名称</summary>
    Public Property OrgName As String = ""

    Public Shared Function Parse(raw As String) As TableTemplateInfo
        Dim info As New TableTemplateInfo()

        If String.IsNullOrWhiteSpace(raw) Then
            info.Columns.Add(New TableTemplateColumn() With {.Name = "项目"})
            info.Columns.Add(New TableTemplateColumn() With {.Name = "内容"})
            Return info
        End If

        ' JSON is tried only when the text starts with a brace. A parse error or a template with
        ' no columns falls through to the comma path, so broken JSON yields columns cut from its
        ' comma-separated fragments.
        If raw.TrimStart().StartsWith("{") Then
            Try
                Dim parsed = JsonSerializer.Deserialize(Of TableTemplateInfo)(raw)
                If parsed IsNot Nothing AndAlso parsed.Columns.Count > 0 Then
                    ' Heights below 16 are reset to the defaults, so a RowHeight of 10 becomes 30.
                    ' Other fields are kept as deserialized.
                    If parsed.RowHeight < 16 Then parsed.RowHeight = 30
                    If parsed.HeaderHeight < 16 Then parsed.HeaderHeight = 36
                    Return parsed
                End If
            Catch
            End Try
        End If

        ' For example, "A, ,B" gives columns A and B, each 120 wide, because blank pieces are
        ' skipped.
        Dim fields = raw.Split(","c)
        For Each f In fields
            Dim t = f.Trim()
            If t.Length > 0 Then
                info.Columns.Add(New TableTemplateColumn() With {.Name = t})
            End If
        Next
        ' Input made only of commas and spaces reaches here with no columns, so one default column
        ' is added.
        If info.Columns.Count = 0 Then
            info.Columns.Add(New TableTemplateColumn() With {.Name = "项目"})
        End If
        Return info
    End Function

    Public Function ToJson() As String
        Return JsonSerializer.Serialize(Me)
    End Function

    Public Function ColumnNames() As List(Of String)
        Return Columns.Select(Function(c) c.Name).ToList()
    End Function
End Class
