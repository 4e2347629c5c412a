' Lets the process write to the console of the process that started it, such as a command prompt.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

Public Module ConsoleHelper
    Private Const AttachParentProcess As Integer = -1

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function AttachConsole(dwProcessId As Integer) As Boolean
    End Function

    Public Function TryAttachParentConsole() As Boolean
        Try
            ' Fails when the parent has no console or this process is already attached.
            If Not AttachConsole(AttachParentProcess) Then Return False

            Dim consoleOut = Console.OpenStandardOutput()
            ' Uses UTF-8 without a byte order mark, and AutoFlush shows each write at once.
            Console.SetOut(New StreamWriter(consoleOut, New UTF8Encoding(False)) With {.AutoFlush = True})
            Return True
        Catch
            Return False
        End Try
    End Function
End Module
