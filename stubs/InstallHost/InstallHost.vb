' Stand-in for the setup host's uninstall step (Mono's installutil runs Install again for /u):
' creates FSXSave_Installer as the host does and calls Install, or Uninstall when given /u,
' with a new state dictionary.
Module InstallHost
    Sub Main(ByVal args() As String)
        Dim host As New Global.Installer.FSXSave_Installer
        If args.Contains("/u") Then
            host.Uninstall(New Hashtable)
        Else
            host.Install(New Hashtable)
        End If
    End Sub
End Module
