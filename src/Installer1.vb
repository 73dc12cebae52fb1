Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports System.Threading
Imports System.Collections
Imports System.Security.Permissions
Imports System.Security.AccessControl
Imports System.Security.Principal

<RunInstallerAttribute(True)>
Public Class Installer1
    Inherits System.Configuration.Install.Installer
    ''' <summary>
    ''' Selects the language of the uninstall prompt in Uninstall; only "SR" and "EN" have a message
    ''' text.
    ''' </summary>
    Public Const sLanguage = "EN"
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Installer overrides Dispose to clean up the 
    'component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base installer is disposed even if disposing the
        ' component container throws.
        Try
            If disposing AndAlso Not (components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer.
    Private components As System.ComponentModel.IContainer

    'NOTE:  The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    <SecurityPermission(SecurityAction.Demand)> _
    Public Overrides Sub Install(ByVal stateSaver As IDictionary)
        MyBase.Install(stateSaver)

    End Sub
    <SecurityPermission(SecurityAction.Demand)> _
    Public Overrides Sub Commit(ByVal savedState As IDictionary)
        ' The base commit runs first, so the permission change below happens only after the
        ' standard commit work has finished.
        MyBase.Commit(savedState)

        Try
            ' Building the Everyone group from its well-known SID and translating it to an account
            ' name gives the group's local name on any Windows display language.
            Dim everyone As IdentityReference = New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)
            Dim ntaccount As NTAccount = TryCast(everyone.Translate(GetType(NTAccount)), NTAccount)
            Dim group As String = ntaccount.ToString()
            Dim directoryPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\AdMaster"

            Dim dir As New DirectoryInfo(directoryPath)
            Dim dirAcl As DirectorySecurity = New DirectorySecurity()
            ' InheritOnly with container and object inheritance makes the full-control rule apply
            ' to files and subfolders created inside the folder, not to the folder entry itself.
            dirAcl.AddAccessRule(New FileSystemAccessRule(group, FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow))
            ' The security object is new, so the access list written here holds only the single
            ' rule added above.
            dir.SetAccessControl(dirAcl)
        Catch ex As Exception
            ' Any failure is shown to the user and swallowed, so the commit step still completes.
            MsgBox(ex.Message)
        End Try
    End Sub
    <SecurityPermission(SecurityAction.Demand)> _
    Public Overrides Sub Rollback(ByVal savedState As IDictionary)
        MyBase.Rollback(savedState)


    End Sub
    <SecurityPermission(SecurityAction.Demand)> _
    Public Overrides Sub Uninstall(ByVal savedState As IDictionary)
        MyBase.Uninstall(savedState)

        Try
            Using ts As New Microsoft.Win32.TaskScheduler.TaskService
                Dim strFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\AdMaster\UnistallData.txt"
                If IO.File.Exists(strFile) Then
                    Dim sr As New StreamReader(strFile)
                    ' Each line of the file is treated as the name of a task in the scheduler's
                    ' root folder.
                    Do While (sr.Peek() <> -1)
                        Dim sLine As String = sr.ReadLine()
                        ' Each deletion is guarded on its own, so a missing or already removed
                        ' task does not stop the remaining tasks from being deleted.
                        Try
                            ts.RootFolder.DeleteTask(sLine)
                        Catch ex As Exception

                        End Try
                    Loop
                    ' The reader is closed before the data file is deleted below; an open handle
                    ' could block that deletion.
                    sr.Close()
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "")
        End Try

        Try
            ' The task list is deleted only after it has been read, because the loop above depends
            ' on it.
            File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\AdMaster\UnistallData.txt")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Try
            File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & "\AdMaster.lnk")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


        Dim strMessage As String = ""
        Select Case sLanguage
            Case "SR"
                strMessage = "Da li želiš da obrišeš sve podatke koje je AdMaster čuvao na računaru?"
            Case "EN"
                strMessage = "Do you want to delete all AdMaster data files stored on this computer?"
        End Select
        ' Any answer other than Yes ends the uninstall here and leaves the database and the data
        ' folder in place.
        If MsgBox(strMessage, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "") <> MsgBoxResult.Yes Then Exit Sub

        Try
            File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\AdMaster\db.mdb")
            ' The recursive delete removes the whole data folder, including any files left after
            ' the database itself was deleted.
            Directory.Delete(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\AdMaster", True)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
