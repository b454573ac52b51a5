' Serializable record pairing an action number with a database name, user and password; the
' constructor copies its four arguments into the public fields without checks.
Namespace Common
<Serializable()> _
Public Class MultiDbAuthentication
    Public actionID As Integer
    Public DatabaseName As String
    Public DatabaseUser As String
    Public DatabasePass As String

    Public Sub New(ByVal actionID As Integer, ByVal DatabaseName As String, ByVal DatabaseUser As String, ByVal DatabasePass As String)
        Me.actionID = actionID
        Me.DatabaseName = DatabaseName
        Me.DatabaseUser = DatabaseUser
        Me.DatabasePass = DatabasePass
    End Sub
End Class
End Namespace
