' Evaluates VBScript expressions through one shared script control, returning the result as text
' or an empty string on any error.
Imports MSScriptControl

Namespace Common
Public NotInheritable Class Evaluator
    Private Shared mScriptControl As New MSScriptControl.ScriptControlClass

    Shared Sub New()
        mScriptControl.Language = "VBScript"
        mScriptControl.AllowUI = False
    End Sub

    Public Shared Function Evaluate(ByVal s As String) As String
        Dim res As String = ""
        ' Reset discards code and objects added by earlier calls.
        mScriptControl.Reset()
        Try
            res = mScriptControl.Eval(s)
        Catch ex As System.Exception
        End Try
        Return res
    End Function

End Class
End Namespace
