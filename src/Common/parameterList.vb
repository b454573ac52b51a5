' Serializable record of one report parameter tagged with an action number: name, prompt, type
' name, a multiple-values flag and the value as a single string, which the constructor stores
' without parsing or checking.
Namespace Common
<Serializable()> _
Public Class parameterList
    Public actionID As Integer
    Public ParameterName As String
    Public ParameterPrompt As String
    Public ParameterType As String
    Public ParameterMultiple As Boolean
    Public Value As String

    Public Sub New(ByVal actionID As Integer, ByVal ParameterName As String, ByVal ParameterPrompt As String, ByVal ParameterType As String, ByVal ParameterMultiple As Boolean, ByVal Value As String)
        Me.actionID = actionID
        Me.ParameterName = ParameterName
        Me.ParameterPrompt = ParameterPrompt
        Me.ParameterType = ParameterType
        Me.ParameterMultiple = ParameterMultiple
        Me.Value = Value
    End Sub
End Class
End Namespace
