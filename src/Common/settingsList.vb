' Serializable solution-wide settings: a workspace-mode flag with details, large-icon and
' small-icon flags, an encryption flag and a password. The constructor copies them as given, so
' more than one display flag may be True.
Namespace Common
<Serializable()> _
Public Class settingsList
    Public WorkspaceMode As Boolean
    Public WorkspaceModeDetails As Boolean
    Public WorkspaceModeLargeIcons As Boolean
    Public WorkspaceModeSmallIcons As Boolean
    Public Encrypted As Boolean
    Public Password As String

    Public Sub New(ByVal WorkspaceMode As Boolean, ByVal WorkspaceModeDetails As Boolean, ByVal WorkspaceModeLargeIcons As Boolean, ByVal WorkspaceModeSmallIcons As Boolean, ByVal Encrypted As Boolean, ByVal Password As String)
        Me.WorkspaceMode = WorkspaceMode
        Me.WorkspaceModeDetails = WorkspaceModeDetails
        Me.WorkspaceModeLargeIcons = WorkspaceModeLargeIcons
        Me.WorkspaceModeSmallIcons = WorkspaceModeSmallIcons
        Me.Encrypted = Encrypted
        Me.Password = Password
    End Sub
End Class
End Namespace
