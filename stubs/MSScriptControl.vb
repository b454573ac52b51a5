' Stand-in for the COM script control MSScriptControl.ScriptControlClass, which Common.Evaluator
' uses. It is a small replacement: Eval hands the expression on to System.Data.DataTable.Compute
' (arithmetic, comparisons, string concatenation); an expression Compute can't read throws.
Namespace MSScriptControl
    Public Class ScriptControlClass
        Public Language As String
        Public AllowUI As Boolean
        Private mTable As New System.Data.DataTable

        Public Sub Reset()
            mTable = New System.Data.DataTable
        End Sub

        Public Function Eval(ByVal Expression As String) As Object
            Return mTable.Compute(Expression, "")
        End Function
    End Class
End Namespace
