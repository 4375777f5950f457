' Stand-in for the TaskScheduler package's Microsoft.Win32.TaskScheduler (TaskService, Task,
' TaskFolder), which reaches the Windows Task Scheduler through COM and fails under Mono. Only the
' members Loginscript's RemoveScheduledTask calls, with the real package's signatures.
' The scheduler's store is Windows' own: each task is a file under %windir%\system32\Tasks, a task
' path "\Folder\Name" (or "Name") naming the file Tasks/Folder/Name. As on Windows, names ignore
' case.
Imports System.IO

Namespace Microsoft.Win32.TaskScheduler

    ''' <summary>The connection to the task store: %windir%\system32\Tasks.</summary>
    Public NotInheritable Class TaskService
        Inherits System.ComponentModel.Component

        Private ReadOnly _root As TaskFolder

        Public Sub New()
            Dim windir As String = Environment.GetEnvironmentVariable("windir")
            If String.IsNullOrEmpty(windir) Then windir = Environment.GetEnvironmentVariable("WINDIR")
            If String.IsNullOrEmpty(windir) Then
                Throw New InvalidOperationException("The Task Scheduler store cannot be found: windir is not set.")
            End If
            _root = New TaskFolder(Path.Combine(windir.Replace("\"c, "/"c), "system32", "Tasks"))
        End Sub

        Public ReadOnly Property RootFolder As TaskFolder
            Get
                Return _root
            End Get
        End Property

        ''' <summary>The task at taskPath, or Nothing when there is none.</summary>
        Public Function GetTask(taskPath As String) As Task
            Dim file As String = _root.Find(taskPath)
            If file Is Nothing Then Return Nothing
            Return New Task(file)
        End Function

    End Class

    ''' <summary>One registered task: its file in the store.</summary>
    Public Class Task
        Implements IDisposable

        Private ReadOnly _file As String

        Friend Sub New(file As String)
            _file = file
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    ''' <summary>A folder of the store.</summary>
    Public NotInheritable Class TaskFolder
        Implements IDisposable

        Private ReadOnly _dir As String

        Friend Sub New(dir As String)
            _dir = dir
        End Sub

        ''' <summary>Removes the task name (or a path below this folder).</summary>
        Public Sub DeleteTask(name As String, Optional exceptionOnNotExists As Boolean = True)
            Dim file As String = Find(name)
            If file Is Nothing Then
                If exceptionOnNotExists Then
                    Throw New FileNotFoundException("The system cannot find the file specified. (Task '" & name & "')", name)
                End If
                Return
            End If
            System.IO.File.Delete(file)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>The file of the task at taskPath below this folder, matching each part's name
        ''' in any case; Nothing when absent.</summary>
        Friend Function Find(taskPath As String) As String
            If String.IsNullOrEmpty(taskPath) Then Return Nothing
            Dim parts() As String = taskPath.Split(New Char() {"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 0 Then Return Nothing
            Dim current As String = _dir
            For i As Integer = 0 To parts.Length - 1
                If Not Directory.Exists(current) Then Return Nothing
                Dim last As Boolean = (i = parts.Length - 1)
                Dim found As String = Nothing
                Dim entries() As String = If(last, Directory.GetFiles(current), Directory.GetDirectories(current))
                For Each entry As String In entries
                    If String.Equals(Path.GetFileName(entry), parts(i), StringComparison.OrdinalIgnoreCase) Then
                        found = entry
                        If Path.GetFileName(entry) = parts(i) Then Exit For
                    End If
                Next
                If found Is Nothing Then Return Nothing
                current = found
            Next
            Return current
        End Function

    End Class

End Namespace
