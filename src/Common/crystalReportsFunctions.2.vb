' Loads a Crystal Reports report for one action record and then delivers it by email, by saving to
' disk or by printing. getCrystalReport picks the action at iRecordNumber from ActiveActionList,
' optionally decrypts the report file, loads it, applies database logons and parameter values from
' lists matched on the action's ID, and hands back the ReportDocument. emailCrystalReport,
' saveCrystalReport and printCrystalReport take that document, set export or print options (export
' options are read from the formats config file through fileIO), run the output and, on their
' normal path, call cleanCrystalReport, which closes and disposes it, so a loaded document serves
' one delivery. Throughout, comparing licenseFunctions.getLicensedVersion with the free-version
' string switches features on or off. replaceCharactersInFile is a separate text-replacement
' helper that works on any file path.
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Net.Mail
Imports System.Net
Imports iTextSharp.text.pdf

Namespace Common
''' <summary>
''' Holds only Shared functions and keeps no state of its own; everything each function needs
''' arrives through its arguments, above all the late-bound action records in ActiveActionList.
''' </summary>
Public Class crystalReportsFunctions

    ''' <summary>
    ''' Returns the loaded and configured report, or Nothing when the free version meets an
    ''' encrypted report, when decryption yields an empty path, or when loading fails. Errors after
    ''' a successful load, during logon, parameter or logging work, are shown in a message box and
    ''' the partly configured report is still returned. ActiveParameterList and
    ''' ActiveMultiDBAuthList hold entries for many actions; only entries whose actionID equals the
    ''' chosen action's ID are used.
    ''' </summary>
    Public Shared Function getCrystalReport(ByVal ActiveActionList As Array, ByVal ActiveParameterList As Array, ByVal ActiveMultiDBAuthList As Array, ByVal iRecordNumber As Integer) As ReportDocument

        Dim reportFileName As String = ""

        ' The free version refuses an encrypted report before any decryption is tried, and Exit
        ' Function leaves the result as Nothing.
        If licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
            If ActiveActionList(iRecordNumber).FileType = "Encrypted Report" Then
                MsgBox("Trying to open an Encrypted Report which is only supported by Selroro Pro or greater. Please check your registration and try again.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
                Exit Function
            End If
        End If
        If ActiveActionList(iRecordNumber).FileType = "Encrypted Report" Then
            ' Decrypt them Crystal Report
            reportFileName = Crypt.DecryptFile(ActiveActionList(iRecordNumber).FileName)
            If reportFileName = "" Then
                MsgBox("Unable to decrypt the Crystal Report file. Please verify your registration and try again.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
                Exit Function
            End If
        Else
            reportFileName = ActiveActionList(iRecordNumber).FileName
        End If
        Dim crReport As New ReportDocument
        Try
            ' Loading from a temporary copy lets the block below delete the decrypted file right
            ' after the load without breaking the open document.
            crReport.Load(reportFileName, OpenReportMethod.OpenReportByTempCopy)
        Catch ex As System.Exception
            MsgBox("Exception: " + ex.Message)
            If (Not ex.InnerException Is Nothing) Then
                MsgBox("Inner Exception: " + ex.InnerException.Message.ToString)
            End If
            MsgBox("Error. Unable to load the Crystal Report file.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
            ' On a failed load the decrypted copy is removed so no plain copy of an encrypted
            ' report stays behind, and the half-made document is disposed before Nothing is
            ' returned.
            If ActiveActionList(iRecordNumber).FileType = "Encrypted Report" Then System.IO.File.Delete(reportFileName)
            crReport.Dispose()
            Return Nothing
        End Try

        Try
            ' if string ends with .tmp and is contained in the TEMP folder, then erase it.
            If reportFileName.EndsWith("tmp") = True Then
                ' Path.GetTempPath ends with a backslash and GetDirectoryName does not, hence the
                ' appended "\"; for a file named abc.tmp directly in the temp folder the two sides
                ' match and the file is deleted. Files ending in tmp elsewhere are left alone, and
                ' any deletion error is swallowed so it cannot stop the report.
                If Path.GetDirectoryName(reportFileName) & "\" = Path.GetTempPath Then
                    File.Delete(reportFileName)
                End If
            End If
        Catch ex As Exception
            ' do nothing
        End Try

        Try
            ' Log on to the default database tables in the report using the default server/database only
            ' if the DatabaseLogin flag is set
            Dim BasicLogin As ConnectionInfo
            Dim ReportTable As CrystalDecisions.CrystalReports.Engine.Table
            Dim ReportTableLogon As CrystalDecisions.Shared.TableLogOnInfo
            Dim AllTables As CrystalDecisions.CrystalReports.Engine.Tables
            Dim AllDatabase As CrystalDecisions.CrystalReports.Engine.Database
            ' With DatabaseLogin set, one ConnectionInfo is built from the action's user and
            ' password, with server and database defaulting to those of the report's first table;
            ' this reads Tables(0), so a report with no tables throws here and ends up in the
            ' message box below.
            If ActiveActionList(iRecordNumber).DatabaseLogin = True Then
                BasicLogin = New ConnectionInfo
                With BasicLogin
                    .UserID = ActiveActionList(iRecordNumber).DatabaseUser
                    .Password = ActiveActionList(iRecordNumber).DatabasePassword
                    .ServerName = crReport.Database.Tables(0).LogOnInfo.ConnectionInfo.ServerName
                    .DatabaseName = crReport.Database.Tables(0).LogOnInfo.ConnectionInfo.DatabaseName
                End With

                ' A non-empty server or database on the action overrides the default taken from
                ' the first table; an empty one keeps it.
                If ActiveActionList(iRecordNumber).DatabaseServer <> "" Then BasicLogin.ServerName = ActiveActionList(iRecordNumber).DatabaseServer
                If ActiveActionList(iRecordNumber).DatabaseDB <> "" Then BasicLogin.DatabaseName = ActiveActionList(iRecordNumber).DatabaseDB

                AllDatabase = crReport.Database
                AllTables = AllDatabase.Tables
                For Each ReportTable In AllTables
                    ' Only tables that already carry a user ID or password get the new logon;
                    ' tables whose stored credentials are both empty keep their own connection
                    ' settings.
                    If ReportTable.LogOnInfo.ConnectionInfo.UserID <> "" Or ReportTable.LogOnInfo.ConnectionInfo.Password <> "" Then
                        ReportTableLogon = ReportTable.LogOnInfo
                        ReportTableLogon.ConnectionInfo = BasicLogin
                        ReportTable.ApplyLogOnInfo(ReportTableLogon)
                    End If

                Next

                ' When the report has more than one data source connection, the first one is also
                ' set directly from the action's server, database, user and password as stored,
                ' without the defaults taken from the first table.
                If crReport.DataSourceConnections.Count > 1 Then
                    crReport.DataSourceConnections(0).SetConnection(ActiveActionList(iRecordNumber).DatabaseServer, ActiveActionList(iRecordNumber).DatabaseDB, ActiveActionList(iRecordNumber).DatabaseUser, ActiveActionList(iRecordNumber).DatabasePassword)
                End If
            End If

            ' Outside the free version, per-database credentials are applied: for every table,
            ' each non-null list entry for this action whose DatabaseName equals the table's
            ' database name supplies user and password. Entries are walked in order, so when two
            ' entries match the same table the later one is applied last and its credentials are
            ' what the table keeps.
            If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                AllDatabase = crReport.Database
                AllTables = AllDatabase.Tables

                Dim i As Integer
                Dim j As Integer
                For Each ReportTable In AllTables
                    For j = 0 To ActiveMultiDBAuthList.GetUpperBound(0)
                        If ActiveMultiDBAuthList(j) IsNot Nothing Then
                            If ActiveMultiDBAuthList(j).actionID = ActiveActionList(iRecordNumber).ID Then

                                If ReportTable.LogOnInfo.ConnectionInfo.DatabaseName = ActiveMultiDBAuthList(j).DatabaseName Then
                                    ' This list item matches, so set the logon.
                                    ReportTable.LogOnInfo.ConnectionInfo.UserID = ActiveMultiDBAuthList(j).DatabaseUser
                                    ReportTable.LogOnInfo.ConnectionInfo.Password = ActiveMultiDBAuthList(j).DatabasePass

                                    ReportTable.ApplyLogOnInfo(ReportTable.LogOnInfo)
                                End If
                            End If
                        End If
                    Next
                Next

                ' Loop through each sub-report.
                For i = 0 To crReport.Subreports.Count - 1
                    ' Each subreport has its own Database and Tables, so logons set on the main
                    ' report do not reach them and the same matching is repeated per subreport.
                    AllDatabase = crReport.Subreports(i).Database
                    AllTables = AllDatabase.Tables
                    ' Loop through each table in the sub-report.
                    For Each ReportTable In AllTables
                        ' Loop through the multi-database array.
                        For j = 0 To ActiveMultiDBAuthList.GetUpperBound(0)
                            If ActiveMultiDBAuthList(j) IsNot Nothing Then
                                ' Only check the subreport if the list is for the correct database and action.
                                If ReportTable.LogOnInfo.ConnectionInfo.DatabaseName = ActiveMultiDBAuthList(j).DatabaseName And ActiveMultiDBAuthList(j).actionID = ActiveActionList(iRecordNumber).ID Then
                                    ' This list item matches, so set the logon.
                                    ReportTable.LogOnInfo.ConnectionInfo.UserID = ActiveMultiDBAuthList(j).DatabaseUser
                                    ReportTable.LogOnInfo.ConnectionInfo.Password = ActiveMultiDBAuthList(j).DatabasePass
                                    ReportTable.ApplyLogOnInfo(ReportTable.LogOnInfo)
                                End If
                            End If
                        Next
                    Next
                Next
            End If
            ' When the action asks to discard saved data, the report is told not to keep data
            ' saved with it, so the values from the logons and parameters set here are what it
            ' runs with.
            If ActiveActionList(iRecordNumber).DiscardSavedData = True Then
                crReport.ReportOptions.EnableSaveDataWithReport = False
            End If
            ' Parameter values are strings in a small format: commas separate several values and a
            ' colon separates the start and end of a range. For each list entry belonging to this
            ' action, the named parameter's current values are cleared, rebuilt from that string
            ' and applied.
            If ActiveActionList(iRecordNumber).ParametersSpecified = True Then
                Dim i As Integer
                Dim j As Integer
                Dim crParameterFieldDefinitions As ParameterFieldDefinitions
                Dim crParameterFieldDefinition As ParameterFieldDefinition
                Dim crParameterValues As CrystalDecisions.Shared.ParameterValues
                Dim crParameterDiscreteValue As CrystalDecisions.Shared.ParameterDiscreteValue
                Dim crParameterRangeValue As CrystalDecisions.Shared.ParameterRangeValue
                For i = 0 To ActiveParameterList.GetUpperBound(0)
                    If ActiveParameterList(i).actionID = ActiveActionList(iRecordNumber).ID Then
                        crParameterValues = New CrystalDecisions.Shared.ParameterValues
                        ' Get a collection of parameter fields...
                        crParameterFieldDefinitions = crReport.DataDefinition.ParameterFields

                        ' The parameter is looked up by name; a name the report does not define
                        ' throws, which jumps to the message box below and leaves any later
                        ' parameters of the list unapplied.
                        crParameterFieldDefinition = crParameterFieldDefinitions.Item(ActiveParameterList(i).ParameterName)
                        crParameterValues = crParameterFieldDefinition.CurrentValues
                        ' Clear the current value.
                        crParameterValues.Clear()
                        ' A value is discrete when it has no colon at all, or when the parameter
                        ' is a date-time or time kind and the first comma piece parses as a date,
                        ' so that the colon inside a time is not mistaken for a range. Example: a
                        ' time parameter with "10:30,11:45" gives IsDate("10:30") true, so two
                        ' discrete values are added.
                        If ActiveParameterList(i).Value.IndexOf(":") = -1 Or ((crParameterFieldDefinition.ParameterValueKind = ParameterValueKind.DateTimeParameter Or crParameterFieldDefinition.ParameterValueKind = ParameterValueKind.TimeParameter) And IsDate(ActiveParameterList(i).Value.Split(",")(0))) Then
                            ' It's a discrete value
                            For j = 0 To ((ActiveParameterList(i).Value.Split(","))).GetUpperBound(0)
                                crParameterDiscreteValue = New CrystalDecisions.Shared.ParameterDiscreteValue
                                With crParameterFieldDefinition
                                    If .ParameterValueKind = ParameterValueKind.DateParameter _
                                    Or .ParameterValueKind = ParameterValueKind.DateTimeParameter _
                                    Or .ParameterValueKind = ParameterValueKind.TimeParameter Then
                                        ' Date, date-time and time parameters get their pieces
                                        ' converted with CDate, which throws on text that is not a
                                        ' date; other kinds receive the raw string.
                                        crParameterDiscreteValue.Value = CDate((((ActiveParameterList(i).Value).Split(","))(j)))
                                    Else
                                        crParameterDiscreteValue.Value = ((ActiveParameterList(i).Value).Split(","))(j)
                                    End If
                                End With
                                crParameterValues.Add(crParameterDiscreteValue)

                            Next
                        Else
                            ' A single range is a value with a colon and no comma; "1:100" becomes
                            ' start "1" and end "100".
                            If ActiveParameterList(i).Value.IndexOf(":") <> -1 And ActiveParameterList(i).Value.IndexOf(",") = -1 Then
                                '' It's a range value
                                crParameterRangeValue = New CrystalDecisions.Shared.ParameterRangeValue
                                With crParameterFieldDefinition
                                    If .ParameterValueKind = ParameterValueKind.DateParameter _
                                    Or .ParameterValueKind = ParameterValueKind.DateTimeParameter _
                                    Or .ParameterValueKind = ParameterValueKind.TimeParameter Then
                                        crParameterRangeValue.StartValue = CDate(ActiveParameterList(i).Value.Split(":")(0))
                                        ' When the end is earlier than the start, no end is set
                                        ' and the upper bound is left open, so the range runs from
                                        ' the start upward.
                                        If CDate(ActiveParameterList(i).Value.Split(":")(1)) >= CDate(ActiveParameterList(i).Value.Split(":")(0)) Then
                                            crParameterRangeValue.EndValue = CDate(ActiveParameterList(i).Value.Split(":")(1))
                                        Else
                                            crParameterRangeValue.UpperBoundType = RangeBoundType.NoBound
                                        End If

                                    Else
                                        crParameterRangeValue.StartValue = ActiveParameterList(i).Value.Split(":")(0)
                                        ' Number and currency parameters compare the two ends with
                                        ' Val, other kinds compare them as strings. Example:
                                        ' "9:10" on a number parameter gives 10 >= 9, so the end
                                        ' is set; "100:1" gives 1 >= 100 false, so only the start
                                        ' 100 is kept with no upper bound.
                                        If If(.ParameterValueKind = ParameterValueKind.NumberParameter Or .ParameterValueKind = ParameterValueKind.CurrencyParameter, Val(ActiveParameterList(i).Value.Split(":")(1)) >= Val(ActiveParameterList(i).Value.Split(":")(0)), ActiveParameterList(i).Value.Split(":")(1) >= ActiveParameterList(i).Value.Split(":")(0)) Then
                                            crParameterRangeValue.EndValue = ActiveParameterList(i).Value.Split(":")(1)
                                        Else
                                            crParameterRangeValue.UpperBoundType = RangeBoundType.NoBound
                                        End If

                                    End If
                                End With

                                crParameterValues.Add(crParameterRangeValue)
                            Else
                                ' It's a multi-value range

                                For j = 0 To ((ActiveParameterList(i).Value.Split(","))).GetUpperBound(0)
                                    crParameterRangeValue = New CrystalDecisions.Shared.ParameterRangeValue
                                    With crParameterFieldDefinition
                                        If .ParameterValueKind = ParameterValueKind.DateParameter _
                                        Or .ParameterValueKind = ParameterValueKind.DateTimeParameter _
                                        Or .ParameterValueKind = ParameterValueKind.TimeParameter Then


                                            crParameterRangeValue.StartValue = CDate((ActiveParameterList(i).Value.Split(",")(j)).Split(":")(0))
                                            If CDate((ActiveParameterList(i).Value.Split(",")(j)).Split(":")(1)) >= CDate((ActiveParameterList(i).Value.Split(",")(j)).Split(":")(0)) Then
                                                crParameterRangeValue.EndValue = CDate((ActiveParameterList(i).Value.Split(",")(j)).Split(":")(1))
                                            Else
                                                crParameterRangeValue.UpperBoundType = RangeBoundType.NoBound
                                            End If
                                        Else

                                            crParameterRangeValue.StartValue = (ActiveParameterList(i).Value.Split(",")(j)).Split(":")(0)
                                            If If(.ParameterValueKind = ParameterValueKind.NumberParameter Or .ParameterValueKind = ParameterValueKind.CurrencyParameter, Val((ActiveParameterList(i).Value.Split(",")(j)).Split(":")(1)) >= Val((ActiveParameterList(i).Value.Split(",")(j)).Split(":")(0)), (ActiveParameterList(i).Value.Split(",")(j)).Split(":")(1) >= (ActiveParameterList(i).Value.Split(",")(j)).Split(":")(0)) Then
                                                crParameterRangeValue.EndValue = (ActiveParameterList(i).Value.Split(",")(j)).Split(":")(1)
                                            Else
                                                crParameterRangeValue.UpperBoundType = RangeBoundType.NoBound
                                            End If
                                        End If
                                        ' Each range is added inside the loop, so every comma
                                        ' piece contributes its own range value.
                                        crParameterValues.Add(crParameterRangeValue)
                                    End With
                                Next
                            End If
                        End If
                        ' The rebuilt collection replaces the parameter's current values; because
                        ' it was cleared first, no earlier value survives.
                        crParameterFieldDefinition.ApplyCurrentValues(crParameterValues)
                    End If
                Next
            End If

            If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                If ActiveActionList(iRecordNumber).LoggingEnabled Then
                    ' Logging is available outside the free version only; the log path joins
                    ' directory and file name with a backslash, and the entry written names the
                    ' action's report file.
                    Dim LogString As String = ActiveActionList(iRecordNumber).LogDirectory + "\" + ActiveActionList(iRecordNumber).LogFileName
                    fileIO.writeLogFile(LogString, ActiveActionList(iRecordNumber).FileName)
                End If
            End If
        Catch ex As Exception
            ' Any failure after loading is only shown; the caller still receives the report
            ' object.
            MsgBox(ex.Message)
        End Try
        Return crReport

    End Function
    ''' <summary>
    ''' Exports the report to the temp folder in the chosen attachment format, attaches the file or
    ''' inlines HTML into the body, sends the mail over SMTP, deletes the temporary files and closes
    ''' the report. Returns True when this completes, including when sending is suppressed for an
    ''' empty report; returns False for an RPT export of an encrypted report or after any exception,
    ''' which is shown in a message box.
    ''' </summary>
    Public Shared Function emailCrystalReport(ByVal crReport As ReportDocument, ByVal ActiveActionList As Array, ByVal iRecordNumber As Integer)
        Try
            Dim DiskOpts As DiskFileDestinationOptions
            Dim ExpOpts As ExportOptions
            Dim filesToDelete As ArrayList
            filesToDelete = New ArrayList
            Dim sOutputFileName As String
            Dim sOutputFileExtension As String
            Dim sOutputFileRoot As String
            Dim sOutputPath As String
            sOutputPath = System.IO.Path.GetTempPath()
            ' The attachment's base name comes from the configured attachment file name with its
            ' extension dropped; the extension for the output is chosen by format below.
            sOutputFileRoot = System.IO.Path.GetFileNameWithoutExtension(ActiveActionList(iRecordNumber).EmailOptions.AttachmentFileName)
            ' The source report's extension is used only to spot an encrypted report (".ert") in
            ' the RPT case.
            sOutputFileExtension = System.IO.Path.GetExtension(ActiveActionList(iRecordNumber).FileName)
            DiskOpts = New DiskFileDestinationOptions
            ' The report's own ExportOptions object is changed in place, so the settings made here
            ' are what Export later uses.
            ExpOpts = crReport.ExportOptions
            With ExpOpts
                .ExportDestinationOptions = DiskOpts
                .ExportDestinationType = ExportDestinationType.DiskFile
                Select Case ActiveActionList(iRecordNumber).EmailOptions.AttachmentFormat
                    Case "Adobe Acrobat (PDF)"
                        .ExportFormatType = ExportFormatType.PortableDocFormat

                        ' Every format reads its options from the formats config file with a
                        ' default string; CBool, CInt and the other conversions throw on malformed
                        ' entries, which lands in the catch and returns False.
                        Dim formatOptions As PdfFormatOptions = ExportOptions.CreatePdfFormatOptions()

                        With formatOptions
                            .CreateBookmarksFromGroupTree = CBool(fileIO.readFormatsConfigFile("PortableDocFormat", "CreateBookmarksFromGroupTree", "False"))
                            .FirstPageNumber = CInt(fileIO.readFormatsConfigFile("PortableDocFormat", "FirstPageNumber", "1"))
                            .LastPageNumber = CInt(fileIO.readFormatsConfigFile("PortableDocFormat", "LastPageNumber", "999"))
                            .PrintOnLoad = CBool(fileIO.readFormatsConfigFile("PortableDocFormat", "PrintOnLoad", "False"))
                            .UsePageRange = CBool(fileIO.readFormatsConfigFile("PortableDocFormat", "UsePageRange", "False"))
                        End With
                        .ExportFormatOptions = formatOptions

                        DiskOpts.DiskFileName = sOutputPath & sOutputFileRoot & ".pdf"
                        sOutputFileName = sOutputFileRoot & ".pdf"
                    ' An encrypted report may not be exported back to RPT, so the function returns
                    ' False before any export or mail.
                    Case "Crystal Reports (RPT)"
                        If sOutputFileExtension = ".ert" Then
                            MsgBox("Cannot export encrypted reports to RPT format.")
                            Return False
                        End If
                        .ExportFormatType = ExportFormatType.CrystalReport
                        DiskOpts.DiskFileName = sOutputPath & sOutputFileRoot & ".rpt"
                        sOutputFileName = sOutputFileRoot & ".rpt"
                    Case "Inline HTML 3.2 (Pro Version Only)"
                        .ExportFormatType = ExportFormatType.HTML32
                        Dim HTMLFormatOption32 As HTMLFormatOptions

                        HTMLFormatOption32 = New HTMLFormatOptions
                        With HTMLFormatOption32
                            .FirstPageNumber = CInt(fileIO.readFormatsConfigFile("HTML32", "FirstPageNumber", "1"))
                            .HTMLEnableSeparatedPages = CBool(fileIO.readFormatsConfigFile("HTML32", "HTMLEnableSeparatedPages", "True"))
                            .HTMLHasPageNavigator = CBool(fileIO.readFormatsConfigFile("HTML32", "HTMLHasPageNavigator", "True"))
                            .LastPageNumber = CInt(fileIO.readFormatsConfigFile("HTML32", "LastPageNumber", "999"))
                            .UsePageRange = CBool(fileIO.readFormatsConfigFile("HTML32", "UsePageRange", "False"))
                        End With
                        ' The HTML export gets the temp folder as its base, while DiskFileName
                        ' points at the page inside a subfolder named after the source report,
                        ' which is where the inline branch later reads it. Example: source
                        ' "Sales.rpt" and attachment name "Daily" give Temp\Sales\Daily.html.
                        HTMLFormatOption32.HTMLBaseFolderName = sOutputPath
                        sOutputFileName = sOutputFileRoot & ".html"
                        HTMLFormatOption32.HTMLFileName = sOutputFileName
                        DiskOpts.DiskFileName = sOutputPath + System.IO.Path.GetFileNameWithoutExtension(ActiveActionList(iRecordNumber).FileName) + "\" + sOutputFileRoot + ".html"
                        .ExportFormatOptions = HTMLFormatOption32
                    Case "Inline HTML 4.0 (Pro Version Only)"
                        .ExportFormatType = ExportFormatType.HTML40
                        Dim HTMLFormatOption40 As HTMLFormatOptions

                        HTMLFormatOption40 = New HTMLFormatOptions
                        With HTMLFormatOption40
                            .FirstPageNumber = CInt(fileIO.readFormatsConfigFile("HTML40", "FirstPageNumber", "1"))
                            .HTMLEnableSeparatedPages = CBool(fileIO.readFormatsConfigFile("HTML40", "HTMLEnableSeparatedPages", "True"))
                            .HTMLHasPageNavigator = CBool(fileIO.readFormatsConfigFile("HTML40", "HTMLHasPageNavigator", "True"))
                            .LastPageNumber = CInt(fileIO.readFormatsConfigFile("HTML40", "LastPageNumber", "999"))
                            .UsePageRange = CBool(fileIO.readFormatsConfigFile("HTML40", "UsePageRange", "False"))
                        End With
                        HTMLFormatOption40.HTMLBaseFolderName = sOutputPath
                        sOutputFileName = sOutputFileRoot & ".html"
                        HTMLFormatOption40.HTMLFileName = sOutputFileName
                        DiskOpts.DiskFileName = sOutputPath + System.IO.Path.GetFileNameWithoutExtension(ActiveActionList(iRecordNumber).FileName) + "\" + sOutputFileRoot + ".html"
                        .ExportFormatOptions = HTMLFormatOption40
                    ' Excel, Word, RTF and text outputs all follow the same pattern: options from
                    ' the config section for that format, then a temp path of base name plus the
                    ' format's extension.
                    Case "Microsoft Excel 97-2000 (XLS)"
                        .ExportFormatType = ExportFormatType.Excel

                        Dim formatOptions As New ExcelFormatOptions

                        With formatOptions
                            .ConvertDateValuesToString = CBool(fileIO.readFormatsConfigFile("Excel", "ConvertDateValuesToString", "False"))
                            .ExcelAreaGroupNumber = CShort(fileIO.readFormatsConfigFile("Excel", "ExcelAreaGroupNumber", "0"))
                            .ExcelAreaType = CInt(fileIO.readFormatsConfigFile("Excel", "ExcelAreaType", "0"))
                            .ExcelConstantColumnWidth = CDbl(fileIO.readFormatsConfigFile("Excel", "ExcelConstantColumnWidth", "36"))
                            .ExcelTabHasColumnHeadings = CBool(fileIO.readFormatsConfigFile("Excel", "ExcelTabHasColumnHeadings", "False"))
                            .ExcelUseConstantColumnWidth = CBool(fileIO.readFormatsConfigFile("Excel", "ExcelUseConstantColumnWidth", "False"))
                            .ExportPageBreaksForEachPage = CBool(fileIO.readFormatsConfigFile("Excel", "ExportPageBreaksForEachPage", "False"))
                            .ExportPageHeadersAndFooters = CInt(fileIO.readFormatsConfigFile("Excel", "ExportPageHeadersAndFooters", "1"))
                            .FirstPageNumber = CInt(fileIO.readFormatsConfigFile("Excel", "FirstPageNumber", "1"))
                            .LastPageNumber = CInt(fileIO.readFormatsConfigFile("Excel", "LastPageNumber", "999"))
                            .ShowGridLines = CBool(fileIO.readFormatsConfigFile("Excel", "ShowGridLines", "False"))
                            .UsePageRange = CBool(fileIO.readFormatsConfigFile("Excel", "UsePageRange", "False"))
                        End With
                        .ExportFormatOptions = formatOptions

                        DiskOpts.DiskFileName = sOutputPath & sOutputFileRoot & ".xls"
                        sOutputFileName = sOutputFileRoot & ".xls"
                    Case "Microsoft Excel 97-2000 - Data Only (XLS)"
                        .ExportFormatType = ExportFormatType.ExcelRecord

                        Dim formatOptions As New ExcelDataOnlyFormatOptions

                        With formatOptions
                            .ExcelAreaGroupNumber = CShort(fileIO.readFormatsConfigFile("ExcelRecord", "ExcelAreaGroupNumber", "0"))
                            .ExcelAreaType = CInt(fileIO.readFormatsConfigFile("ExcelRecord", "ExcelAreaType", "0"))
                            .ExcelConstantColumnWidth = CDbl(fileIO.readFormatsConfigFile("ExcelRecord", "ExcelConstantColumnWidth", "36"))
                            .ExcelUseConstantColumnWidth = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "ExcelUseConstantColumnWidth", "False"))
                            .ExportImages = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "ExportImages", "False"))
                            .ExportObjectFormatting = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "ExportObjectFormatting", "False"))
                            .ExportPageHeaderAndPageFooter = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "ExportPageHeaderAndPageFooter", "True"))
                            .MaintainColumnAlignment = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "MaintainColumnAlignment", "False"))
                            .MaintainRelativeObjectPosition = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "MaintainRelativeObjectPosition", "False"))
                            .ShowGroupOutlines = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "ShowGroupOutlines", "False"))
                            .SimplifyPageHeaders = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "SimplifyPageHeaders", "True"))
                            .UseWorksheetFunctionsForSummaries = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "UseWorksheetFunctionsForSummaries", "False"))
                        End With
                        .ExportFormatOptions = formatOptions

                        DiskOpts.DiskFileName = sOutputPath & sOutputFileRoot & ".xls"
                        sOutputFileName = sOutputFileRoot & ".xls"
                    Case "Microsoft Excel Workbook Data-Only (XLSX)"
                        .ExportFormatType = ExportFormatType.ExcelWorkbook

                        Dim formatOptions As New ExcelDataOnlyFormatOptions

                        With formatOptions
                            .ExcelAreaGroupNumber = CShort(fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelAreaGroupNumber", "0"))
                            .ExcelAreaType = CInt(fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelAreaType", "0"))
                            .ExcelConstantColumnWidth = CDbl(fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelConstantColumnWidth", "36"))
                            .ExcelUseConstantColumnWidth = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelUseConstantColumnWidth", "False"))
                            .ExportImages = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "ExportImages", "False"))
                            .ExportObjectFormatting = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "ExportObjectFormatting", "False"))
                            .ExportPageHeaderAndPageFooter = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "ExportPageHeaderAndPageFooter", "True"))
                            .MaintainColumnAlignment = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "MaintainColumnAlignment", "False"))
                            .MaintainRelativeObjectPosition = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "MaintainRelativeObjectPosition", "False"))
                            .ShowGroupOutlines = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "ShowGroupOutlines", "False"))
                            .SimplifyPageHeaders = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "SimplifyPageHeaders", "True"))
                            .UseWorksheetFunctionsForSummaries = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "UseWorksheetFunctionsForSummaries", "False"))
                        End With
                        .ExportFormatOptions = formatOptions

                        DiskOpts.DiskFileName = sOutputPath & sOutputFileRoot & ".xlsx"
                        sOutputFileName = sOutputFileRoot & ".xlsx"
                    Case "Microsoft Word (DOC)"
                        .ExportFormatType = ExportFormatType.WordForWindows

                        Dim formatOptions As New PdfRtfWordFormatOptions

                        With formatOptions
                            .FirstPageNumber = CInt(fileIO.readFormatsConfigFile("WordForWindows", "FirstPageNumber", "1"))
                            .LastPageNumber = CInt(fileIO.readFormatsConfigFile("WordForWindows", "LastPageNumber", "999"))
                            .PrintOnLoad = CBool(fileIO.readFormatsConfigFile("WordForWindows", "PrintOnLoad", "False"))
                            .UsePageRange = CBool(fileIO.readFormatsConfigFile("WordForWindows", "UsePageRange", "False"))
                        End With
                        .ExportFormatOptions = formatOptions

                        DiskOpts.DiskFileName = sOutputPath & sOutputFileRoot & ".doc"
                        sOutputFileName = sOutputFileRoot & ".doc"
                    Case "Rich Text Format (RTF)"
                        .ExportFormatType = ExportFormatType.RichText

                        Dim formatOptions As New EditableRTFExportFormatOptions

                        With formatOptions
                            .FirstPageNumber = CInt(fileIO.readFormatsConfigFile("RichText", "FirstPageNumber", "1"))
                            .InsertPageBreaks = CBool(fileIO.readFormatsConfigFile("RichText", "InsertPageBreaks", "False"))
                            .LastPageNumber = CInt(fileIO.readFormatsConfigFile("RichText", "LastPageNumber", "999"))
                            .PrintOnLoad = CBool(fileIO.readFormatsConfigFile("RichText", "PrintOnLoad", "False"))
                            .UsePageRange = CBool(fileIO.readFormatsConfigFile("RichText", "UsePageRange", "False"))
                        End With
                        .ExportFormatOptions = formatOptions

                        DiskOpts.DiskFileName = sOutputPath & sOutputFileRoot & ".rtf"
                        sOutputFileName = sOutputFileRoot & ".rtf"
                    Case "Separated Values (CSV)"
                        .ExportFormatType = ExportFormatType.CharacterSeparatedValues

                        Dim formatOptions As CharacterSeparatedValuesFormatOptions = ExportOptions.CreateCharacterSeparatedValuesFormatOptions()

                        With formatOptions
                            .ExportMode = CInt(fileIO.readFormatsConfigFile("CharacterSeparatedValues", "ExportMode", "0"))
                            .Delimiter = fileIO.readFormatsConfigFile("CharacterSeparatedValues", "Delimiter", "")
                            .SeparatorText = fileIO.readFormatsConfigFile("CharacterSeparatedValues", "SeparatorText", ",")
                            .ReportSectionsOption = CInt(fileIO.readFormatsConfigFile("CharacterSeparatedValues", "ReportSectionsOption", "1"))
                            .GroupSectionsOption = CInt(fileIO.readFormatsConfigFile("CharacterSeparatedValues", "GroupSectionsOption", "0"))
                        End With
                        ' A separator written as CHR(n) in the config is turned into that
                        ' character: the text after "(" and before ")" is converted with CInt and
                        ' passed to Chr, so "CHR(9)" yields a tab; the check is case-insensitive
                        ' because of ToUpper.
                        If formatOptions.SeparatorText.ToUpper.StartsWith("CHR(") Then
                            formatOptions.SeparatorText = Chr(CInt((formatOptions.SeparatorText.Split("(")(1)).Split(")")(0)))
                        End If
                        .ExportFormatOptions = formatOptions

                        DiskOpts.DiskFileName = sOutputPath & sOutputFileRoot & ".csv"
                        sOutputFileName = sOutputFileRoot & ".csv"
                    Case "Tab Separated Text (TTX)"
                        ' Tab separated text gets no extra options, only its format type and a
                        ' .ttx path.
                        .ExportFormatType = ExportFormatType.TabSeperatedText
                        DiskOpts.DiskFileName = sOutputPath & sOutputFileRoot & ".ttx"
                        sOutputFileName = sOutputFileRoot & ".ttx"
                    Case "Text (TXT)"
                        .ExportFormatType = ExportFormatType.Text

                        Dim formatOptions As New TextFormatOptions

                        With formatOptions
                            .CharactersPerInch = CLng(fileIO.readFormatsConfigFile("Text", "CharactersPerInch", "12"))
                            .LinesPerPage = CLng(fileIO.readFormatsConfigFile("Text", "LinesPerPage", "60"))
                        End With
                        .ExportFormatOptions = formatOptions

                        DiskOpts.DiskFileName = sOutputPath & sOutputFileRoot & ".txt"
                        sOutputFileName = sOutputFileRoot & ".txt"
                    ' An unrecognised attachment format falls back to PDF with the same options as
                    ' the PDF case.
                    Case Else
                        .ExportFormatType = ExportFormatType.PortableDocFormat

                        Dim formatOptions As PdfFormatOptions = ExportOptions.CreatePdfFormatOptions()

                        With formatOptions
                            .CreateBookmarksFromGroupTree = CBool(fileIO.readFormatsConfigFile("PortableDocFormat", "CreateBookmarksFromGroupTree", "False"))
                            .FirstPageNumber = CInt(fileIO.readFormatsConfigFile("PortableDocFormat", "FirstPageNumber", "1"))
                            .LastPageNumber = CInt(fileIO.readFormatsConfigFile("PortableDocFormat", "LastPageNumber", "999"))
                            .PrintOnLoad = CBool(fileIO.readFormatsConfigFile("PortableDocFormat", "PrintOnLoad", "False"))
                            .UsePageRange = CBool(fileIO.readFormatsConfigFile("PortableDocFormat", "UsePageRange", "False"))
                        End With
                        .ExportFormatOptions = formatOptions

                        DiskOpts.DiskFileName = sOutputPath & sOutputFileRoot & ".pdf"
                        sOutputFileName = sOutputFileRoot & ".pdf"
                End Select
            End With
            ' Mail goes out unless suppression is on and the report has no rows; when it is
            ' suppressed nothing is exported or sent, but the report is still closed and True is
            ' returned.
            If (ActiveActionList(iRecordNumber).EmailOptions.EmailSupressIfNoRecords = False) Or (ActiveActionList(iRecordNumber).EmailOptions.EmailSupressIfNoRecords = True And crReport.Rows.Count > 0) Then
                If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                    ' With a PDF password set outside the free version, the export is redirected
                    ' to the same name plus "_", and that intermediate file is queued for
                    ' deletion.
                    If ActiveActionList(iRecordNumber).EmailOptions.pdfpassword.trim.length > 0 Then
                        DiskOpts.DiskFileName = DiskOpts.DiskFileName & "_"
                        filesToDelete.Add(DiskOpts.DiskFileName)
                    End If
                End If
                crReport.Export()
                Dim strPDFPassword As String
                If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                    If ActiveActionList(iRecordNumber).EmailOptions.pdfpassword.trim.length > 0 Then
                        strPDFPassword = ActiveActionList(iRecordNumber).EmailOptions.pdfPassword
                        ' The exported file is read back by iTextSharp and an encrypted copy is
                        ' written to the base name with .pdf, which is the file attached
                        ' afterwards. Example: Temp\Daily.pdf_ is exported and Temp\Daily.pdf is
                        ' written encrypted.
                        Dim reader As New PdfReader(DiskOpts.DiskFileName)
                        DiskOpts.DiskFileName = sOutputPath & sOutputFileRoot & ".pdf"
                        ' The same password is given as both the user and the owner password.
                        PdfEncryptor.Encrypt(reader, New FileStream(DiskOpts.DiskFileName, FileMode.Create), True, strPDFPassword, strPDFPassword, 512)
                    End If
                End If

                Dim objEmail As New MailMessage
                objEmail.IsBodyHtml = True
                ' The body is sent as HTML, so plain line breaks in the configured text are turned
                ' into <br> tags to keep them visible.
                objEmail.Body = (ActiveActionList(iRecordNumber).EmailOptions.Body).ToString.Replace(vbCrLf, "<br>")
                ' Every format other than the two inline HTML ones is attached, and the
                ' ContentDisposition name gives the recipient the clean base name and extension
                ' rather than any temp suffix.
                If ActiveActionList(iRecordNumber).EmailOptions.AttachmentFormat <> "Inline HTML 3.2 (Pro Version Only)" _
                    And ActiveActionList(iRecordNumber).EmailOptions.AttachmentFormat <> "Inline HTML 4.0 (Pro Version Only)" Then
                    Dim objAttachment As New Attachment(DiskOpts.DiskFileName)
                    objAttachment.ContentDisposition.FileName = sOutputFileName
                    objEmail.Attachments.Add(objAttachment)
                Else
                    ' Inline HTML reads the exported page's text into the body outside the free
                    ' version; the free version appends a notice instead of the content.
                    If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                        objEmail.Body = objEmail.Body + File.ReadAllText(DiskOpts.DiskFileName)
                    Else
                        objEmail.Body = objEmail.Body + "<p>Inline HTML output is only supported with Selroro Pro."
                    End If
                End If
                ' The final export file is queued for deletion; the delete loop runs after the
                ' message is disposed, once the attachment no longer holds the file.
                filesToDelete.Add(DiskOpts.DiskFileName)

                ' Recipients
                If ActiveActionList(iRecordNumber).EmailOptions.Recipients <> "" Then
                    ' MailAddressCollection.Add accepts a comma-separated list, so one configured
                    ' string can hold several recipients; empty strings are skipped because Add
                    ' rejects them.
                    objEmail.To.Add(ActiveActionList(iRecordNumber).EmailOptions.Recipients)
                End If

                ' CC
                If ActiveActionList(iRecordNumber).EmailOptions.CC <> "" Then
                    objEmail.CC.Add(ActiveActionList(iRecordNumber).EmailOptions.CC)
                End If

                ' BCC
                If ActiveActionList(iRecordNumber).EmailOptions.BCC <> "" Then
                    objEmail.Bcc.Add(ActiveActionList(iRecordNumber).EmailOptions.BCC)
                End If

                ' A From address is required; an empty or malformed one makes MailAddress throw,
                ' and the function returns False through the catch.
                objEmail.From = New MailAddress(ActiveActionList(iRecordNumber).EmailOptions.FromAddress)

                objEmail.Subject = ActiveActionList(iRecordNumber).EmailOptions.Subject

                If licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                    ' The free version appends a linked promotional image to the body, with values
                    ' from systemFunctions.RandomNumber added to both addresses as a query value.
                    objEmail.Body = objEmail.Body + "<p><a href=""http://www.vendor-promo.example/banner.html?rand=" + systemFunctions.RandomNumber(100, 0).ToString + """target=""_blank""><img src=""http://www.vendor-promo.example/banner.jpg?rand=" + systemFunctions.RandomNumber(100, 0).ToString + """ alt="""" border=""0"" /></a>"
                End If

                If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                    If ActiveActionList(iRecordNumber).emailoptions.requestreadreceipt Then
                        ' A read receipt is requested by adding a Disposition-Notification-To
                        ' header carrying the From address in angle brackets; this is skipped in
                        ' the free version.
                        objEmail.Headers.Add("Disposition-Notification-To", "<" & objEmail.From.ToString & ">")
                    End If
                End If

                ' The client uses the configured host and port; credentials are set only when SMTP
                ' authentication is on, and SSL is applied only outside the free version.
                Dim objSMTP As New SmtpClient(ActiveActionList(iRecordNumber).EmailOptions.SMTPServer)
                With objSMTP
                    .Port = ActiveActionList(iRecordNumber).EmailOptions.SMTPPort
                    If ActiveActionList(iRecordNumber).EmailOptions.SMTPAuthentication = True Then
                        .Credentials = New NetworkCredential(CStr(ActiveActionList(iRecordNumber).EmailOptions.SMTPUser), CStr(ActiveActionList(iRecordNumber).EmailOptions.SMTPPassword))
                    End If

                    If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                        .EnableSsl = ActiveActionList(iRecordNumber).EmailOptions.UseSSL
                    End If

                End With
                Try
                    objSMTP.Send(objEmail)
                Finally
                    ' Disposing the message also disposes its attachments and frees their file
                    ' handles, also when sending fails. The File.Delete calls further down
                    ' depend on this.
                    objEmail.Dispose()
                End Try

            End If
            ' The report is closed and disposed here whether or not mail was sent, so the caller
            ' must not use crReport after this call.
            cleanCrystalReport(crReport)
            Dim fileToDelete As String
            ' This removes the "_" intermediate file, if any, and the final export file from the
            ' temp folder.
            For Each fileToDelete In filesToDelete
                File.Delete(fileToDelete)
            Next
            ' The result is returned by assigning to the function name, which ends as the return
            ' value when the Try block completes.
            emailCrystalReport = True
        Catch ex As Exception
            MsgBox(ex.Message + " (emailCrystalReport)")
            emailCrystalReport = False
        End Try
    End Function
    ''' <summary>
    ''' Exports the report to DestinationDirectory\FileName from the save options, creating the
    ''' directory when missing, with the same format choices and config-file options as the email
    ''' path. The file name is used exactly as configured, with no extension added for the format.
    ''' Returns True when done, including when saving is suppressed for an empty report, and False
    ''' for an RPT export of an encrypted report or after any exception.
    ''' </summary>
    Public Shared Function saveCrystalReport(ByVal crReport As ReportDocument, ByVal ActiveActionList As Array, ByVal iRecordNumber As Integer)
        Try
            Dim filesToDelete As ArrayList
            filesToDelete = New ArrayList
            Dim DiskOpts As DiskFileDestinationOptions
            Dim ExpOpts As ExportOptions
            Dim sOutputFileExtension As String
            Dim strPDFPassword As String
            DiskOpts = New DiskFileDestinationOptions
            DiskOpts.DiskFileName = ActiveActionList(iRecordNumber).SaveOptions.DestinationDirectory + "\" + ActiveActionList(iRecordNumber).SaveOptions.FileName
            ExpOpts = crReport.ExportOptions
            ' The source report's extension only serves the check that stops encrypted reports
            ' from being exported to RPT.
            sOutputFileExtension = System.IO.Path.GetExtension(ActiveActionList(iRecordNumber).FileName)
            If Not System.IO.Directory.Exists(ActiveActionList(iRecordNumber).SaveOptions.DestinationDirectory) Then
                ' Directory.CreateDirectory also creates any missing parent folders, so a deep
                ' destination path works on first use.
                System.IO.Directory.CreateDirectory(ActiveActionList(iRecordNumber).SaveOptions.DestinationDirectory)
            End If
            With ExpOpts
                .ExportDestinationOptions = DiskOpts
                .ExportDestinationType = ExportDestinationType.DiskFile
                Select Case ActiveActionList(iRecordNumber).SaveOptions.FileFormat
                    Case "Adobe Acrobat (PDF)"
                        .ExportFormatType = ExportFormatType.PortableDocFormat

                        Dim formatOptions As PdfFormatOptions = ExportOptions.CreatePdfFormatOptions()

                        With formatOptions
                            .CreateBookmarksFromGroupTree = CBool(fileIO.readFormatsConfigFile("PortableDocFormat", "CreateBookmarksFromGroupTree", "False"))
                            .FirstPageNumber = CInt(fileIO.readFormatsConfigFile("PortableDocFormat", "FirstPageNumber", "1"))
                            .LastPageNumber = CInt(fileIO.readFormatsConfigFile("PortableDocFormat", "LastPageNumber", "999"))
                            .PrintOnLoad = CBool(fileIO.readFormatsConfigFile("PortableDocFormat", "PrintOnLoad", "False"))
                            .UsePageRange = CBool(fileIO.readFormatsConfigFile("PortableDocFormat", "UsePageRange", "False"))
                        End With
                        .ExportFormatOptions = formatOptions

                    Case "Crystal Reports (RPT)"
                        If sOutputFileExtension = ".ert" Then
                            MsgBox("Cannot export encrypted reports to RPT format.")
                            Return False
                        End If

                        .ExportFormatType = ExportFormatType.CrystalReport
                    Case "HTML 3.2"
                        .ExportFormatType = ExportFormatType.HTML32

                        Dim formatOptions As New HTMLFormatOptions

                        With formatOptions
                            .FirstPageNumber = CInt(fileIO.readFormatsConfigFile("HTML32", "FirstPageNumber", "1"))
                            .HTMLEnableSeparatedPages = CBool(fileIO.readFormatsConfigFile("HTML32", "HTMLEnableSeparatedPages", "True"))
                            .HTMLHasPageNavigator = CBool(fileIO.readFormatsConfigFile("HTML32", "HTMLHasPageNavigator", "True"))
                            .LastPageNumber = CInt(fileIO.readFormatsConfigFile("HTML32", "LastPageNumber", "999"))
                            .UsePageRange = CBool(fileIO.readFormatsConfigFile("HTML32", "UsePageRange", "False"))
                        End With
                        ' HTML output uses the destination folder as its base and the configured
                        ' file name as the page name.
                        formatOptions.HTMLBaseFolderName = ActiveActionList(iRecordNumber).SaveOptions.DestinationDirectory
                        formatOptions.HTMLFileName = ActiveActionList(iRecordNumber).SaveOptions.FileName
                        .ExportFormatOptions = formatOptions
                    Case "HTML 4.0"
                        .ExportFormatType = ExportFormatType.HTML40

                        Dim formatOptions As New HTMLFormatOptions

                        With formatOptions
                            .FirstPageNumber = CInt(fileIO.readFormatsConfigFile("HTML40", "FirstPageNumber", "1"))
                            .HTMLEnableSeparatedPages = CBool(fileIO.readFormatsConfigFile("HTML40", "HTMLEnableSeparatedPages", "True"))
                            .HTMLHasPageNavigator = CBool(fileIO.readFormatsConfigFile("HTML40", "HTMLHasPageNavigator", "True"))
                            .LastPageNumber = CInt(fileIO.readFormatsConfigFile("HTML40", "LastPageNumber", "999"))
                            .UsePageRange = CBool(fileIO.readFormatsConfigFile("HTML40", "UsePageRange", "False"))
                        End With
                        formatOptions.HTMLBaseFolderName = ActiveActionList(iRecordNumber).SaveOptions.DestinationDirectory
                        formatOptions.HTMLFileName = ActiveActionList(iRecordNumber).SaveOptions.FileName
                        .ExportFormatOptions = formatOptions
                    Case "Microsoft Excel 97-2000 (XLS)"
                        .ExportFormatType = ExportFormatType.Excel

                        Dim formatOptions As New ExcelFormatOptions

                        With formatOptions
                            .ConvertDateValuesToString = CBool(fileIO.readFormatsConfigFile("Excel", "ConvertDateValuesToString", "False"))
                            .ExcelAreaGroupNumber = CShort(fileIO.readFormatsConfigFile("Excel", "ExcelAreaGroupNumber", "0"))
                            .ExcelAreaType = CInt(fileIO.readFormatsConfigFile("Excel", "ExcelAreaType", "0"))
                            .ExcelConstantColumnWidth = CDbl(fileIO.readFormatsConfigFile("Excel", "ExcelConstantColumnWidth", "36"))
                            .ExcelTabHasColumnHeadings = CBool(fileIO.readFormatsConfigFile("Excel", "ExcelTabHasColumnHeadings", "False"))
                            .ExcelUseConstantColumnWidth = CBool(fileIO.readFormatsConfigFile("Excel", "ExcelUseConstantColumnWidth", "False"))
                            .ExportPageBreaksForEachPage = CBool(fileIO.readFormatsConfigFile("Excel", "ExportPageBreaksForEachPage", "False"))
                            .ExportPageHeadersAndFooters = CInt(fileIO.readFormatsConfigFile("Excel", "ExportPageHeadersAndFooters", "1"))
                            .FirstPageNumber = CInt(fileIO.readFormatsConfigFile("Excel", "FirstPageNumber", "1"))
                            .LastPageNumber = CInt(fileIO.readFormatsConfigFile("Excel", "LastPageNumber", "999"))
                            .ShowGridLines = CBool(fileIO.readFormatsConfigFile("Excel", "ShowGridLines", "False"))
                            .UsePageRange = CBool(fileIO.readFormatsConfigFile("Excel", "UsePageRange", "False"))
                        End With
                        .ExportFormatOptions = formatOptions
                    Case "Microsoft Excel 97-2000 - Data Only (XLS)"
                        .ExportFormatType = ExportFormatType.ExcelRecord

                        Dim formatOptions As New ExcelDataOnlyFormatOptions

                        With formatOptions
                            .ExcelAreaGroupNumber = CShort(fileIO.readFormatsConfigFile("ExcelRecord", "ExcelAreaGroupNumber", "0"))
                            .ExcelAreaType = CInt(fileIO.readFormatsConfigFile("ExcelRecord", "ExcelAreaType", "0"))
                            .ExcelConstantColumnWidth = CDbl(fileIO.readFormatsConfigFile("ExcelRecord", "ExcelConstantColumnWidth", "36"))
                            .ExcelUseConstantColumnWidth = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "ExcelUseConstantColumnWidth", "False"))
                            .ExportImages = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "ExportImages", "False"))
                            .ExportObjectFormatting = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "ExportObjectFormatting", "False"))
                            .ExportPageHeaderAndPageFooter = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "ExportPageHeaderAndPageFooter", "True"))
                            .MaintainColumnAlignment = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "MaintainColumnAlignment", "False"))
                            .MaintainRelativeObjectPosition = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "MaintainRelativeObjectPosition", "False"))
                            .ShowGroupOutlines = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "ShowGroupOutlines", "False"))
                            .SimplifyPageHeaders = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "SimplifyPageHeaders", "True"))
                            .UseWorksheetFunctionsForSummaries = CBool(fileIO.readFormatsConfigFile("ExcelRecord", "UseWorksheetFunctionsForSummaries", "False"))
                        End With
                        .ExportFormatOptions = formatOptions
                    Case "Microsoft Excel Workbook Data-Only (XLSX)"
                        .ExportFormatType = ExportFormatType.ExcelWorkbook

                        Dim formatOptions As New ExcelDataOnlyFormatOptions

                        With formatOptions
                            .ExcelAreaGroupNumber = CShort(fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelAreaGroupNumber", "0"))
                            .ExcelAreaType = CInt(fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelAreaType", "0"))
                            .ExcelConstantColumnWidth = CDbl(fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelConstantColumnWidth", "36"))
                            .ExcelUseConstantColumnWidth = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelUseConstantColumnWidth", "False"))
                            .ExportImages = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "ExportImages", "False"))
                            .ExportObjectFormatting = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "ExportObjectFormatting", "False"))
                            .ExportPageHeaderAndPageFooter = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "ExportPageHeaderAndPageFooter", "True"))
                            .MaintainColumnAlignment = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "MaintainColumnAlignment", "False"))
                            .MaintainRelativeObjectPosition = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "MaintainRelativeObjectPosition", "False"))
                            .ShowGroupOutlines = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "ShowGroupOutlines", "False"))
                            .SimplifyPageHeaders = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "SimplifyPageHeaders", "True"))
                            .UseWorksheetFunctionsForSummaries = CBool(fileIO.readFormatsConfigFile("ExcelWorkbook", "UseWorksheetFunctionsForSummaries", "False"))
                        End With
                        .ExportFormatOptions = formatOptions
                    Case "Microsoft Word (DOC)"
                        .ExportFormatType = ExportFormatType.WordForWindows

                        Dim formatOptions As New PdfRtfWordFormatOptions

                        With formatOptions
                            .FirstPageNumber = CInt(fileIO.readFormatsConfigFile("WordForWindows", "FirstPageNumber", "1"))
                            .LastPageNumber = CInt(fileIO.readFormatsConfigFile("WordForWindows", "LastPageNumber", "999"))
                            .PrintOnLoad = CBool(fileIO.readFormatsConfigFile("WordForWindows", "PrintOnLoad", "False"))
                            .UsePageRange = CBool(fileIO.readFormatsConfigFile("WordForWindows", "UsePageRange", "False"))
                        End With
                        .ExportFormatOptions = formatOptions
                    Case "Rich Text Format (RTF)"
                        .ExportFormatType = ExportFormatType.RichText

                        Dim formatOptions As New EditableRTFExportFormatOptions

                        With formatOptions
                            .FirstPageNumber = CInt(fileIO.readFormatsConfigFile("RichText", "FirstPageNumber", "1"))
                            .InsertPageBreaks = CBool(fileIO.readFormatsConfigFile("RichText", "InsertPageBreaks", "False"))
                            .LastPageNumber = CInt(fileIO.readFormatsConfigFile("RichText", "LastPageNumber", "999"))
                            .PrintOnLoad = CBool(fileIO.readFormatsConfigFile("RichText", "PrintOnLoad", "False"))
                            .UsePageRange = CBool(fileIO.readFormatsConfigFile("RichText", "UsePageRange", "False"))
                        End With
                        .ExportFormatOptions = formatOptions
                    Case "Separated Values (CSV)"
                        .ExportFormatType = ExportFormatType.CharacterSeparatedValues

                        Dim formatOptions As CharacterSeparatedValuesFormatOptions = ExportOptions.CreateCharacterSeparatedValuesFormatOptions()

                        With formatOptions
                            .ExportMode = CInt(fileIO.readFormatsConfigFile("CharacterSeparatedValues", "ExportMode", "0"))
                            .Delimiter = fileIO.readFormatsConfigFile("CharacterSeparatedValues", "Delimiter", "")
                            .SeparatorText = fileIO.readFormatsConfigFile("CharacterSeparatedValues", "SeparatorText", ",")
                            .ReportSectionsOption = CInt(fileIO.readFormatsConfigFile("CharacterSeparatedValues", "ReportSectionsOption", "1"))
                            .GroupSectionsOption = CInt(fileIO.readFormatsConfigFile("CharacterSeparatedValues", "GroupSectionsOption", "0"))
                        End With
                        ' The CHR(n) separator notation is handled here as in the email path, so
                        ' "CHR(9)" becomes a tab.
                        If formatOptions.SeparatorText.ToUpper.StartsWith("CHR(") Then
                            formatOptions.SeparatorText = Chr(CInt((formatOptions.SeparatorText.Split("(")(1)).Split(")")(0)))
                        End If
                        .ExportFormatOptions = formatOptions
                    Case "Tab Separated Text (TTX)"
                        .ExportFormatType = ExportFormatType.TabSeperatedText
                    Case "Text (TXT)"
                        .ExportFormatType = ExportFormatType.Text

                        Dim formatOptions As New TextFormatOptions

                        With formatOptions
                            .CharactersPerInch = CLng(fileIO.readFormatsConfigFile("Text", "CharactersPerInch", "12"))
                            .LinesPerPage = CLng(fileIO.readFormatsConfigFile("Text", "LinesPerPage", "60"))
                        End With
                        .ExportFormatOptions = formatOptions
                    ' An unrecognised save format falls back to PDF.
                    Case Else
                        .ExportFormatType = ExportFormatType.PortableDocFormat

                        Dim formatOptions As PdfFormatOptions = ExportOptions.CreatePdfFormatOptions()

                        With formatOptions
                            .CreateBookmarksFromGroupTree = CBool(fileIO.readFormatsConfigFile("PortableDocFormat", "CreateBookmarksFromGroupTree", "False"))
                            .FirstPageNumber = CInt(fileIO.readFormatsConfigFile("PortableDocFormat", "FirstPageNumber", "1"))
                            .LastPageNumber = CInt(fileIO.readFormatsConfigFile("PortableDocFormat", "LastPageNumber", "999"))
                            .PrintOnLoad = CBool(fileIO.readFormatsConfigFile("PortableDocFormat", "PrintOnLoad", "False"))
                            .UsePageRange = CBool(fileIO.readFormatsConfigFile("PortableDocFormat", "UsePageRange", "False"))
                        End With
                        .ExportFormatOptions = formatOptions
                End Select
            End With
            ' Saving is skipped when suppression is on and the report has no rows; the report is
            ' still closed afterwards and True returned.
            If (ActiveActionList(iRecordNumber).SaveOptions.SaveSupressIfNoRecords = False) Or (ActiveActionList(iRecordNumber).SaveOptions.SaveSupressIfNoRecords = True And crReport.Rows.Count > 0) Then
                If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                    If ActiveActionList(iRecordNumber).SaveOptions.pdfpassword.trim.length > 0 Then
                        ' With a PDF password outside the free version, the export goes to the
                        ' destination name plus "_"; only that intermediate file is queued for
                        ' deletion, so the encrypted file written next stays.
                        DiskOpts.DiskFileName = DiskOpts.DiskFileName & "_"
                        filesToDelete.Add(DiskOpts.DiskFileName)
                    End If
                End If
                crReport.Export()
                If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                    If ActiveActionList(iRecordNumber).SaveOptions.pdfpassword.trim.length > 0 Then
                        strPDFPassword = ActiveActionList(iRecordNumber).SaveOptions.pdfPassword
                        Dim reader As New PdfReader(DiskOpts.DiskFileName)
                        ' The encrypted copy is written back to the configured destination name,
                        ' using the same password for user and owner.
                        DiskOpts.DiskFileName = ActiveActionList(iRecordNumber).SaveOptions.DestinationDirectory + "\" + ActiveActionList(iRecordNumber).SaveOptions.FileName
                        PdfEncryptor.Encrypt(reader, New FileStream(DiskOpts.DiskFileName, FileMode.Create), True, strPDFPassword, strPDFPassword, 512)
                    End If
                End If
            End If
            ' Closing here makes the document unusable for any further delivery by the caller.
            cleanCrystalReport(crReport)
            Dim fileToDelete As String
            For Each fileToDelete In filesToDelete
                File.Delete(fileToDelete)
            Next
            saveCrystalReport = True
        Catch ex As Exception
            MsgBox(ex.Message)
            saveCrystalReport = False
        End Try
    End Function
    ''' <summary>
    ''' Sets printer name and orientation from the action's print options and prints unless
    ''' suppression is on and the report has no rows. There is no Try, so printing errors reach the
    ''' caller; otherwise it closes the report and returns True.
    ''' </summary>
    Public Shared Function printCrystalReport(ByVal crReport As ReportDocument, ByVal ActiveActionList As Array, ByVal iRecordNumber As Integer)
        With crReport.PrintOptions
            .PrinterName = ActiveActionList(iRecordNumber).PrintOptions.PrinterName
            ' Any orientation text other than Portrait or Landscape, including an empty one,
            ' leaves the printer's default orientation.
            Select Case ActiveActionList(iRecordNumber).PrintOptions.PrintOrientation
                Case "Portrait"
                    crReport.PrintOptions.PaperOrientation = PaperOrientation.Portrait
                Case "Landscape"
                    crReport.PrintOptions.PaperOrientation = PaperOrientation.Landscape
                Case Else
                    crReport.PrintOptions.PaperOrientation = PaperOrientation.DefaultPaperOrientation
            End Select
        End With
        If (ActiveActionList(iRecordNumber).PrintOptions.PrintSupressIfNoRecords = False) Or (ActiveActionList(iRecordNumber).PrintOptions.PrintSupressIfNoRecords = True And crReport.Rows.Count > 0) Then
            ' Prints one collated copy; start and end page of 0 mean all pages.
            crReport.PrintToPrinter(1, True, 0, 0)
        End If
        cleanCrystalReport(crReport)
        Return True
    End Function
    ''' <summary>
    ''' Closes and then disposes the report; the caller's variable still refers to the disposed
    ''' object, and since nothing is returned the result is the default False, which the callers
    ''' here ignore.
    ''' </summary>
    Public Shared Function cleanCrystalReport(ByRef crReport As ReportDocument) As Boolean
        crReport.Close()
        crReport.Dispose()
    End Function
    ''' <summary>
    ''' Replaces every occurrence of one string with another in a text file, rewriting it in place;
    ''' a Nothing or empty file name returns at once without touching any file.
    ''' </summary>
    Public Shared Sub replaceCharactersInFile(ByVal p_Filename As String, ByVal p_CharacterToFind As String, ByVal p_CharacterToReplaceWith As String)
        Select Case p_Filename
            Case Nothing
                Exit Sub
            Case String.Empty
                Exit Sub
        End Select

        ' OpenOrCreate means a missing file is created empty rather than raising an error; one
        ' stream is shared by the reader and the writer.
        Dim fs As New FileStream(p_Filename, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim sw As New StreamWriter(fs)
        Dim sr As New StreamReader(fs)

        Try
            Dim strTemp As String
            strTemp = sr.ReadToEnd()

            ' When the search text does not occur, nothing is written and the file stays as it
            ' was.
            If strTemp.Contains(p_CharacterToFind) = True Then
                strTemp = strTemp.Replace(p_CharacterToFind, p_CharacterToReplaceWith)

                ' The stream is rewound and cut to the new character count so no tail of the
                ' longer old text remains; the write then extends the file to the full encoded
                ' length. Example: replacing ";" with "" in "a;b;c" cuts the file to 3 and writes
                ' "abc".
                fs.Position = 0
                fs.SetLength(strTemp.Length)

                sw.Write(strTemp)
                sw.Flush()
            End If
        Catch ex As Exception
            ' Read or write errors are only shown in a message box; the streams are still closed
            ' below.
            MsgBox(ex.Message)
        Finally
            ' Closing the writer flushes it and closes the shared stream, so the file handle is
            ' released even after an error.
            sw.Close()
            fs.Close()
        End Try
    End Sub

End Class
End Namespace
