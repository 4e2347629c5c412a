''' <summary>
''' Holds one wallpaper task row: the target user, the wallpaper, an optional team, and a due time
''' with an optional end time. It formats both times as yyyy-MM-dd HH:mm text. When EndAt has no
''' value, EndText returns a fixed label instead of a date, which marks the task as open-ended.
''' </summary>
Public NotInheritable Class WallpaperTaskDisplay
        Public Property Id As Long
        Public Property TargetUserId As Long
        Public Property TargetName As String = ""
        Public Property TeamName As String = ""
        Public Property TeamId As Long?
        Public Property WallpaperId As Long
        Public Property WallpaperName As String = ""
        Public Property DueAt As Date
        Public Property EndAt As Date?
        Public Property Status As String = ""

        Public ReadOnly Property DueText As String
            Get
                Return DueAt.ToString("yyyy-MM-dd HH:mm")
            End Get
        End Property

        Public ReadOnly Property EndText As String
            Get
                If Not EndAt.HasValue Then Return "长期"
                Return EndAt.Value.ToString("yyyy-MM-dd HH:mm")
            End Get
        End Property

End Class
