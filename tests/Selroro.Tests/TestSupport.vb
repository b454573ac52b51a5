' Helpers shared by the tests: a scratch folder, a report file in the report-engine stand-in's
' form, a solution read through fileIO.readSolution as the program reads it, and a closer for
' the windows that MsgBox and PasswordDialog open (they wait for a click under Xvfb).
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestSupport
    Public Const OrdersReport As String =
        "table|Orders|dbhost|sales|reader|secret" & vbLf &
        "table|Lookup|dbhost|sales||" & vbLf &
        "parameter|Region|StringParameter" & vbLf &
        "parameter|Letters|StringParameter" & vbLf &
        "parameter|Codes|StringParameter" & vbLf &
        "parameter|From|DateParameter" & vbLf &
        "parameter|Count|NumberParameter" & vbLf &
        "parameter|At|DateTimeParameter" & vbLf &
        "row|1|North|10" & vbLf &
        "row|2|South|20"

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "selroro-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public Function WriteReport(ByVal folder As String, Optional ByVal content As String = OrdersReport) As String
        Dim reportPath As String = Path.Combine(folder, "orders.rpt")
        File.WriteAllText(reportPath, content)
        Return reportPath
    End Function

    ' A solution file of the given lines, read back as the program reads it.
    Public Class Solution
        Public Actions, Parameters, Settings, Auth As Array

        Public Sub New(ByVal folder As String, ByVal ParamArray lines As String())
            Dim solutionPath As String = Path.Combine(folder, "solution.txt")
            File.WriteAllText(solutionPath, String.Join(vbCrLf, lines) & vbCrLf)
            fileIO.readSolution(solutionPath, Actions, Parameters, Settings, Auth)
        End Sub

        Public Function Report(Optional ByVal index As Integer = 0) As ReportDocument
            Return crystalReportsFunctions.getCrystalReport(Actions, Parameters, Auth, index)
        End Function
    End Class

    ' Runs work while a timer on this thread handles each window it opens (by default closing
    ' it) and returns the number of windows seen.
    Public Function HandlingWindows(ByVal work As Action, Optional ByVal handle As Action(Of Form) = Nothing) As Integer
        Dim seen As New HashSet(Of Form)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each window As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                           If seen.Add(window) Then
                                               If handle Is Nothing Then window.Close() Else handle(window)
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            work()
        End Using
        Return seen.Count
    End Function
End Module
