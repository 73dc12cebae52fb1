Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports FolderPermissions
Imports Xunit

''' <summary>
''' Each test starts with a fresh installation built by the constructor: a data folder holding two
''' files, a desktop shortcut, and three task files in the Tasks folder that TaskService reads. The
''' test then runs Installer1.Uninstall with an empty state and checks what was removed, and Dispose
''' clears whatever is left. Answer must be called before Uninstall, because Uninstall waits on a
''' message box that the thread started by Answer clicks.
''' </summary>
Public Class UninstallTests
    Implements IDisposable

    Private ReadOnly dataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\AdMaster"
    ''' <summary>
    ''' Same path as TaskService.RootFolder, so files here are the tasks DeleteTask removes.
    ''' </summary>
    Private ReadOnly tasksFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Tasks")
    Private ReadOnly shortcut As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & "\AdMaster.lnk"
    ''' <summary>
    ''' The third name is never written to the task list, so it shows that Uninstall leaves unlisted
    ''' tasks alone.
    ''' </summary>
    Private ReadOnly taskNames As String() = {"AdMaster Task 1", "AdMaster Task 2", "Unrelated task"}

    Public Sub New()
        Directory.CreateDirectory(dataFolder)
        Directory.CreateDirectory(tasksFolder)
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        File.WriteAllText(dataFolder & "\db.mdb", "")
        File.WriteAllText(dataFolder & "\log.txt", "")
        File.WriteAllText(shortcut, "")
        For Each task In taskNames
            File.WriteAllText(Path.Combine(tasksFolder, task), "")
        Next
    End Sub

    <Fact>
    Public Sub Uninstall_DeletesListedTasksShortcutAndDataFolder()
        ' "No such task" makes DeleteTask throw FileNotFoundException, yet the second real task is
        ' expected gone, so Uninstall must continue past it.
        File.WriteAllLines(dataFolder & "\UnistallData.txt", {taskNames(0), "No such task", taskNames(1)})
        Answer("Yes")

        Call New Installer1().Uninstall(New Hashtable())

        Assert.False(File.Exists(Path.Combine(tasksFolder, taskNames(0))))
        Assert.False(File.Exists(Path.Combine(tasksFolder, taskNames(1))))
        Assert.True(File.Exists(Path.Combine(tasksFolder, taskNames(2))))
        Assert.False(File.Exists(shortcut))
        Assert.False(Directory.Exists(dataFolder))
    End Sub

    <Fact>
    Public Sub Uninstall_WithoutTaskList_KeepsTasksAndRemovesDataFolder()
        Answer("Yes")
        Call New Installer1().Uninstall(New Hashtable())

        For Each task In taskNames
            Assert.True(File.Exists(Path.Combine(tasksFolder, task)))
        Next
        Assert.False(Directory.Exists(dataFolder))
    End Sub

    <Fact>
    Public Sub Uninstall_AnsweredNo_KeepsDataFolder()
        Answer("No")

        Call New Installer1().Uninstall(New Hashtable())

        Assert.False(File.Exists(shortcut))
        ' Answering No still removes the shortcut but keeps the data files.
        Assert.True(File.Exists(dataFolder & "\db.mdb"))
    End Sub

    ' Clicks the button of the message box that Uninstall shows next.
    Private Shared Sub Answer(button As String)
        Dim answering As New Thread(
            Sub()
                ' Being a background thread, it stops polling when the process exits even if no
                ' box ever opens.
                Do While Application.OpenForms.Count = 0
                    Thread.Sleep(100)
                Loop
                Dim box As Form = Application.OpenForms(0)
                ' Ampersand accelerator marks are stripped before matching the text, and Invoke
                ' runs the click on the thread that owns the box.
                box.Invoke(Sub() box.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = button).PerformClick())
            End Sub)
        answering.IsBackground = True
        answering.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each task In taskNames
            File.Delete(Path.Combine(tasksFolder, task))
        Next
        File.Delete(shortcut)
        ' Guarded because most tests already delete this folder, while File.Delete does not throw
        ' on missing files.
        If Directory.Exists(dataFolder) Then Directory.Delete(dataFolder, True)
    End Sub
End Class
