' Stand-in for the Windows Script Host's shortcut interface: the target and Save.
Public Interface IWshShortcut
    Property TargetPath As String
    Sub Save()
End Interface
