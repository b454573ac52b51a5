' Runs a solution file: reads it with fileIO.readSolution, then loads each action's report with
' getCrystalReport and delivers it as the action's Action says, one line per action.
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim actions As Array = Nothing, parameters As Array = Nothing, settings As Array = Nothing, auth As Array = Nothing
        fileIO.readSolution(args(0), actions, parameters, settings, auth)
        Dim failures As Integer = 0
        For i As Integer = 0 To actions.GetUpperBound(0)
            Dim report As ReportDocument = crystalReportsFunctions.getCrystalReport(actions, parameters, auth, i)
            Dim result As Object = False
            If Not report Is Nothing Then
                Select Case actions(i).Action
                    Case "E-mail"
                        result = crystalReportsFunctions.emailCrystalReport(report, actions, i)
                    Case "Save"
                        result = crystalReportsFunctions.saveCrystalReport(report, actions, i)
                    Case "Print"
                        result = crystalReportsFunctions.printCrystalReport(report, actions, i)
                End Select
            End If
            If Not result Then failures += 1
            Console.WriteLine("{0} {1}: {2}", actions(i).Action, actions(i).DisplayName, If(result, "done", "failed"))
        Next
        Return failures
    End Function
End Module
