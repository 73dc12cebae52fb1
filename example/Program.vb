' Mono's installutil /u never calls Installer1.Uninstall; this does the host's uninstall step: Uninstall with an empty saved state, as InstallUtil /u does.
Module Program
    Sub Main()
        Using installer As New FolderPermissions.Installer1()
            installer.Uninstall(New Hashtable())
        End Using
    End Sub
End Module
