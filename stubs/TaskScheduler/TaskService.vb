' Stand-in for the Windows Task Scheduler, which is not on this machine: each task is a file named after it in a Tasks folder under the common application data folder.
Imports System.IO

Public Class TaskService
    Implements IDisposable

    Public ReadOnly Property RootFolder As New TaskFolder(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Tasks"))

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class TaskFolder
    Private ReadOnly folderPath As String

    Friend Sub New(folderPath As String)
        Me.folderPath = folderPath
    End Sub

    Public Sub DeleteTask(name As String)
        Dim taskFile As String = Path.Combine(folderPath, name)
        If Not File.Exists(taskFile) Then Throw New FileNotFoundException("The task does not exist.", name)
        File.Delete(taskFile)
    End Sub
End Class
