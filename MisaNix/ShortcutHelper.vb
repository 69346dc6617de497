''' <summary>
''' Resolves a shortcut file to its target path through the late-bound WScript.Shell COM object,
''' releasing both objects on success; any failure returns an empty string.
''' </summary>
Friend Class ShortcutHelper

    Friend Shared Function GetShortcutTarget(shortcutPath As String) As String
        Try
            Dim shell As Object = CreateObject("WScript.Shell")
            Dim shortcut As Object = shell.CreateShortcut(shortcutPath)
            Dim targetPath As String = shortcut.TargetPath
            ModelMakerEngine.DummyMarshal.ReleaseCOMObject(shortcut)
            ModelMakerEngine.DummyMarshal.ReleaseCOMObject(shell)
            Return targetPath
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

End Class
