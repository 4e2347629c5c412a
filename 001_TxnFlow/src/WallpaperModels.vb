' Holds wallpaper metadata with display-ready size and creation text, plus a scheduled wallpaper
' assignment for a target user with a due time and optional end.
Option Strict On
Option Explicit On
Option Infer Off

Public NotInheritable Class WallpaperInfo
    Public Property Id As Long
    Public Property Name As String = ""
    Public Property SizeBytes As Integer
    Public Property CreatedAt As Date

    Public ReadOnly Property SizeText As String
        Get
            ' Converting to Double before dividing keeps the fraction, so F0 rounds instead of
            ' truncating; for example, 1800 bytes gives 1.76, which shows as "2 KB".
            Return $"{CDbl(SizeBytes) / 1024.0:F0} KB"
        End Get
    End Property

    Public ReadOnly Property CreatedText As String
        Get
            Return CreatedAt.ToString("yyyy-MM-dd HH:mm")
        End Get
    End Property
End Class

Public NotInheritable Class WallpaperTaskInfo
    Public Property Id As Long
    Public Property TargetUserId As Long
    Public Property WallpaperId As Long
    Public Property DueAt As Date
    Public Property EndAt As Date?
End Class
