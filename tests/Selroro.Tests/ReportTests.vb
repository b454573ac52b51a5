' The report jobs of crystalReportsFunctions on the report-engine stand-in, each action read from
' a solution line by fileIO.readSolution, as the example runs them.
Public Class ReportTests
    ''' <summary>
    ''' xUnit builds a new ReportTests for each test, so NewFolder runs once per test and each test
    ''' gets its own folder value.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()

    ''' <summary>
    ''' Joins the current values with ";": a discrete value gives its text, a range gives
    ''' "start..end", or "start.." without an upper bound, so A:C and X:Z give "A..C;X..Z". A name
    ''' the report file doesn't define throws, since the fields form a Dictionary.
    ''' </summary>
    Private Function Values(ByVal report As ReportDocument, ByVal name As String) As String
        Return String.Join(";", report.DataDefinition.ParameterFields(name).CurrentValues.Select(Function(value) value.ToString()))
    End Function

    <Fact>
    Public Sub GetCrystalReportAppliesLoginSavedDataAndParameters()
        ' DiscardSavedData=True is expected to turn off EnableSaveDataWithReport; a comma gives
        ' several values, a colon gives a range, and date parameters end up as Date values rather
        ' than text.
        Dim report As ReportDocument = New Solution(folder, "ViewReport[Orders]=" & WriteReport(folder) & "?DiscardSavedData=True&dbserver=newhost&dbdb=newdb&dbuser=newuser&dbpass=newpass&param[Region]=North,South&param[Letters]=A:M&param[Codes]=A:C,X:Z&param[From]=2026-01-01:2026-03-31&param[Count]=2:10&param[At]=2026-01-01 10:30&").Report()

        With report.Database.Tables(0).LogOnInfo.ConnectionInfo
            Assert.Equal("newhost newdb newuser newpass", String.Join(" ", .ServerName, .DatabaseName, .UserID, .Password))
        End With
        ' A table with no stored user or password keeps its connection.
        With report.Database.Tables(1).LogOnInfo.ConnectionInfo
            Assert.Equal("dbhost sales ", String.Join(" ", .ServerName, .DatabaseName, .UserID))
        End With
        ' The report keeps its connection list apart from the tables' logons, so both must get the
        ' new server.
        Assert.Equal("newhost", report.DataSourceConnections(0).ServerName)
        Assert.False(report.ReportOptions.EnableSaveDataWithReport)
        Assert.Equal("North;South", Values(report, "Region"))
        Assert.Equal("A..M", Values(report, "Letters"))
        Assert.Equal("A..C;X..Z", Values(report, "Codes"))
        Dim from As ParameterRangeValue = report.DataDefinition.ParameterFields("From").CurrentValues(0)
        Assert.Equal(#1/1/2026#, from.StartValue)
        Assert.Equal(#3/31/2026#, from.EndValue)
        Assert.Equal("2..10", Values(report, "Count"))
        Assert.Equal(#1/1/2026 10:30#, CType(report.DataDefinition.ParameterFields("At").CurrentValues(0), ParameterDiscreteValue).Value)
    End Sub

    <Fact>
    Public Sub LoginWithOnlyUserAndPasswordKeepsTheReportsServer()
        ' Without dbserver or dbdb, the server and database read from the report file stay; only
        ' the user changes.
        Dim report As ReportDocument = New Solution(folder, "ViewReport[Orders]=" & WriteReport(folder) & "?dbuser=newuser&dbpass=newpass&").Report()
        Assert.Equal("dbhost sales newuser", String.Join(" ", report.DataSourceConnections(0).ServerName, report.DataSourceConnections(0).DatabaseName, report.DataSourceConnections(0).UserID))
    End Sub

    <Fact>
    Public Sub RangeEndingBeforeItsStartHasNoUpperBound()
        ' When a range's end sorts before its start, as in M:A, only the start is kept and
        ' UpperBoundType becomes NoBound, shown as "M.."; A:C in the same list stays whole.
        Dim report As ReportDocument = New Solution(folder, "ViewReport[Orders]=" & WriteReport(folder) & "?param[Letters]=M:A&param[Codes]=A:C,Z:X&param[From]=2026-03-31:2026-01-01&").Report()
        Assert.Equal("M..", Values(report, "Letters"))
        Assert.Equal("A..C;Z..", Values(report, "Codes"))
        Assert.Equal(RangeBoundType.NoBound, CType(report.DataDefinition.ParameterFields("From").CurrentValues(0), ParameterRangeValue).UpperBoundType)
    End Sub

    <Fact>
    Public Sub UnknownParameterStopsTheSetupButTheReportIsReturned()
        Dim report As ReportDocument = Nothing
        ' Nowhere is not defined in the report file, so setup stops there with HandlingWindows
        ' counting 1; Region, given after it, gets no values and joins to "", yet the report is
        ' still returned.
        Assert.Equal(1, HandlingWindows(Sub() report = New Solution(folder, "ViewReport[Orders]=" & WriteReport(folder) & "?param[Nowhere]=1&param[Region]=North&").Report()))
        Assert.NotNull(report)
        Assert.Equal("", Values(report, "Region"))
    End Sub

    <Fact>
    Public Sub GetCrystalReportGivesNothingForAMissingFileOrAnEncryptedReport()
        Dim report As ReportDocument = Nothing
        ' A missing file and the ViewReportEnc key both give Nothing, with HandlingWindows
        ' counting 2 and 1.
        Assert.Equal(2, HandlingWindows(Sub() report = New Solution(folder, "ViewReport[Orders]=" & folder & "\missing.rpt?").Report()))
        Assert.Null(report)
        Assert.Equal(1, HandlingWindows(Sub() report = New Solution(folder, "ViewReportEnc[Orders]=" & WriteReport(folder) & "?").Report()))
        Assert.Null(report)
    End Sub

    ''' <summary>
    ''' Each row pairs a format name with text its output must contain: "%PDF-" for PDF and for the
    ''' Lotus 1-2-3 choice alike, a cell for HTML, commas for CSV, the row 1, North, 10 for Text,
    ''' and the tab-separated Region line for the rest.
    ''' </summary>
    <Theory>
    <InlineData("Adobe Acrobat (PDF)", "%PDF-")>
    <InlineData("Crystal Reports (RPT)", "Region	North")>
    <InlineData("HTML 3.2", "<td>newuser</td>")>
    <InlineData("HTML 4.0", "<td>newuser</td>")>
    <InlineData("Microsoft Excel 97-2000 (XLS)", "Region	North")>
    <InlineData("Microsoft Excel 97-2000 - Data Only (XLS)", "Region	North")>
    <InlineData("Microsoft Excel Workbook Data-Only (XLSX)", "Region	North")>
    <InlineData("Microsoft Word (DOC)", "Region	North")>
    <InlineData("Rich Text Format (RTF)", "Region	North")>
    <InlineData("Separated Values (CSV)", "Region,North")>
    <InlineData("Tab Separated Text (TTX)", "Region	North")>
    <InlineData("Text (TXT)", "1	North	10")>
    <InlineData("Extensible Markup Language (XML)", "Region	North")>
    <InlineData("Lotus 1-2-3", "%PDF-")>
    Public Sub SaveCrystalReportWritesEachFormat(ByVal format As String, ByVal expected As String)
        Dim solution As New Solution(folder, "SaveReport[Orders]=" & WriteReport(folder) & "?dbuser=newuser&dbpass=newpass&saveas=" & folder & "\out\orders.dat&export=" & format & "&param[Region]=North&")
        Assert.True(crystalReportsFunctions.saveCrystalReport(solution.Report(), solution.Actions, 0))
        Assert.Contains(expected, File.ReadAllText(folder & "\out\orders.dat"))
    End Sub

    <Theory>
    <InlineData("Portrait", "Portrait")>
    <InlineData("Landscape", "Landscape")>
    <InlineData("", "DefaultPaperOrientation")>
    Public Sub PrintCrystalReportRecordsPrinterOrientationAndContent(ByVal orientation As String, ByVal expected As String)
        ' SELRORO_PRINT_DIR is process-wide; pointing it into this test's folder puts the print
        ' record where Single() can find it, and Single() demands exactly one record there.
        Environment.SetEnvironmentVariable("SELRORO_PRINT_DIR", folder & "\prints")
        Dim solution As New Solution(folder, "PrintReport[Orders]=" & WriteReport(folder) & "?dbuser=newuser&dbpass=newpass&printername=Office&printorientation=" & orientation & "&")
        Assert.True(crystalReportsFunctions.printCrystalReport(solution.Report(), solution.Actions, 0))
        Dim record As String() = File.ReadAllLines(Directory.GetFiles(folder & "\prints").Single())
        ' An empty orientation is expected to leave PaperOrientation at DefaultPaperOrientation,
        ' the enum's first member and so the field's default; the copy count is 1 and the table
        ' line carries the new user.
        Assert.Equal({"printer	Office", "orientation	" & expected, "copies	1", "table	Orders	dbhost	sales	newuser"}, record.Take(4))
        Assert.Contains("2	South	20", record)
    End Sub

    <Fact>
    Public Sub NoRecordsSuppressesEmailSaveAndPrint()
        ' This report file has a table line but no row lines, so it has no records.
        Dim emptyReport As String = WriteReport(folder, "table|Orders|dbhost|sales|reader|secret")
        Environment.SetEnvironmentVariable("SELRORO_PRINT_DIR", folder & "\prints")
        Dim solution As New Solution(folder,
            "EmailReport[Orders]=" & emptyReport & "?recip=to@example.com&fromaddress=from@example.com&smtpserver=127.0.0.1&smtpport=9&",
            "SaveReport[Orders]=" & emptyReport & "?saveas=" & folder & "\out\orders.pdf&",
            "PrintReport[Orders]=" & emptyReport & "?printername=Office&")
        ' With no records, all three jobs are expected to return True with a count of 0 and write
        ' nothing, so neither the PDF nor even the print folder exists afterwards.
        Assert.Equal(0, HandlingWindows(Sub()
                                            Assert.True(crystalReportsFunctions.emailCrystalReport(solution.Report(0), solution.Actions, 0))
                                            Assert.True(crystalReportsFunctions.saveCrystalReport(solution.Report(1), solution.Actions, 1))
                                            Assert.True(crystalReportsFunctions.printCrystalReport(solution.Report(2), solution.Actions, 2))
                                        End Sub))
        Assert.False(File.Exists(folder & "\out\orders.pdf"))
        Assert.False(Directory.Exists(folder & "\prints"))
    End Sub

    <Fact>
    Public Sub EncryptedReportFilesAreNotExportedAsRpt()
        ' ChangeExtension only builds the .ert path; File.Move then renames the written orders.rpt
        ' to it.
        Dim ertReport As String = Path.ChangeExtension(WriteReport(folder), ".ert")
        File.Move(Path.Combine(folder, "orders.rpt"), ertReport)
        Dim solution As New Solution(folder,
            "SaveReport[Orders]=" & ertReport & "?saveas=" & folder & "\out\orders.rpt&export=Crystal Reports (RPT)&",
            "EmailReport[Orders]=" & ertReport & "?export=Crystal Reports (RPT)&")
        Dim saved, mailed As Object
        Assert.Equal(2, HandlingWindows(Sub()
                                            saved = crystalReportsFunctions.saveCrystalReport(solution.Report(0), solution.Actions, 0)
                                            mailed = crystalReportsFunctions.emailCrystalReport(solution.Report(1), solution.Actions, 1)
                                        End Sub))
        ' Saving and mailing an .ert report as RPT are both expected to return False and write no
        ' file.
        Assert.False(saved)
        Assert.False(mailed)
        Assert.False(File.Exists(folder & "\out\orders.rpt"))
    End Sub

    <Fact>
    Public Sub CleanCrystalReportClosesTheReport()
        Dim report As ReportDocument = New Solution(folder, "ViewReport[Orders]=" & WriteReport(folder) & "?").Report()
        crystalReportsFunctions.cleanCrystalReport(report)
        ' Close clears the loaded file name, and Content then throws InvalidOperationException, so
        ' a throwing PrintToPrinter shows that the report was closed.
        Assert.Throws(Of InvalidOperationException)(Sub() report.PrintToPrinter(1, True, 0, 0))
    End Sub

    <Fact>
    Public Sub ReplaceCharactersInFileEditsAnExportedFile()
        Dim solution As New Solution(folder, "SaveReport[Orders]=" & WriteReport(folder) & "?saveas=" & folder & "\out\orders.csv&export=Separated Values (CSV)&")
        crystalReportsFunctions.saveCrystalReport(solution.Report(), solution.Actions, 0)
        crystalReportsFunctions.replaceCharactersInFile(folder & "\out\orders.csv", ",", "")
        ' Content puts rows after the table and parameter lines, so the last CSV line is the row
        ' 2,South,20, which becomes 2South20 once the commas are removed.
        Assert.Equal("2South20", File.ReadAllLines(folder & "\out\orders.csv").Last())
    End Sub
End Class
