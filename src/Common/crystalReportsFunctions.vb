' Loads the report for one scheduled action and delivers it. getCrystalReport finds the action at
' iRecordNumber in the untyped action array, decrypts encrypted reports, loads the file, then
' applies database logins, per-database credentials and parameter values before returning the
' ReportDocument or Nothing. emailCrystalReport, saveCrystalReport or printCrystalReport then set
' that document's ExportOptions or PrintOptions, honour the action's suppress-if-no-records flag
' and, on their normal path, close it through cleanCrystalReport, so each delivery needs a freshly
' loaded report. Many branches test licenseFunctions.getLicensedVersion against the free edition
' string to skip or replace paid features.
Imports System.Security.Cryptography
Imports System.IO
Imports System.Math
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports iTextSharp.text.pdf

Namespace Common
''' <summary>
''' All members are Shared, and every call carries its own state: three arrays plus iRecordNumber,
''' which indexes the action array. The parameter and MDBA arrays are scanned in full and matched to
''' the action by its ID. Because the arrays are declared As Array, member access such as .FileType
''' is late bound, so a misspelt member only fails at run time.
''' </summary>
Public Class crystalReportsFunctions

    ''' <summary>
    ''' Returns a loaded, configured ReportDocument for the action at iRecordNumber. It returns
    ''' Nothing when the free edition meets an encrypted report, when decryption yields an empty
    ''' name, or when Load throws. Failures after loading are only shown in a message box and the
    ''' partly configured report is still returned, so the caller gets the same kind of result
    ''' either way. The steps run in a fixed order: load, delete temp copy, logins, MDBA
    ''' credentials, saved-data option, parameters, log entry.
    ''' </summary>
    Public Shared Function getCrystalReport(ByVal ActiveActionList As Array, ByVal ActiveParameterList As Array, _
                                       ByVal ActiveMultiDBAuthList As Array, ByVal iRecordNumber As Integer) As ReportDocument

        ' Holds the path that is actually loaded: the decrypted file for encrypted reports,
        ' otherwise the action's own FileName.
        Dim sFilename As String = ""

        ' The edition gate comes before decryption, so a free install never reaches
        ' Crypt.DecryptFile. The compared string must match the text getLicensedVersion returns
        ' exactly.
        If licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
            If ActiveActionList(iRecordNumber).FileType = "Encrypted Report" Then
                MsgBox("Trying to open an Encrypted Report which is only supported by Selroro Pro or greater. Please check your registration and try again.", MsgBoxStyle.Exclamation)
                Return Nothing
            End If
        End If

        If ActiveActionList(iRecordNumber).FileType = "Encrypted Report" Then
            ' The result is loaded as a file path, and an empty string is the only failure this
            ' code checks for.
            sFilename = Crypt.DecryptFile(ActiveActionList(iRecordNumber).FileName)
            If sFilename = "" Then
                MsgBox("Unable to decrypt the Crystal Report file. Please verify your registration and try again.", MsgBoxStyle.Exclamation)
                Return Nothing
            End If
        Else
            ' Plain reports are loaded straight from the configured path, with no existence check
            ' before Load.
            sFilename = ActiveActionList(iRecordNumber).FileName
        End If

        Dim crReport As New ReportDocument
        Try
            ' OpenReportByTempCopy has the engine open a temporary copy of the file, which is why
            ' the source can be deleted just below while the report stays usable.
            crReport.Load(sFilename, OpenReportMethod.OpenReportByTempCopy)
        Catch ex As Exception
            ' Up to three message boxes appear in turn: the exception, its inner exception when
            ' there is one, then a generic load error. Each one blocks until it is dismissed.
            MsgBox("Exception: " & ex.Message)
            If Not ex.InnerException Is Nothing Then
                MsgBox("Inner Exception: " & ex.InnerException.Message.ToString)
            End If
            MsgBox("Error. Unable to load the Crystal Report file.", MsgBoxStyle.Exclamation)
            If ActiveActionList(iRecordNumber).FileType = "Encrypted Report" Then System.IO.File.Delete(sFilename)
            crReport.Dispose()
            Return Nothing
        End Try

        Try
            ' A file is deleted only when its name ends in tmp and its directory plus a backslash
            ' equals Path.GetTempPath exactly, e.g. %TEMP%\ab12.tmp. A normal report, or a tmp
            ' file in any other folder, is left alone. A delete error is swallowed because loading
            ' has already succeeded.
            If sFilename.EndsWith("tmp") Then
                If Path.GetDirectoryName(sFilename) & "\" = Path.GetTempPath Then
                    System.IO.File.Delete(sFilename)
                End If
            End If
        Catch ex As Exception

        End Try

        ' Everything from here on shares one handler that shows ex.Message and then falls through
        ' to return the report. An unknown parameter name, a bad date, or a report with no tables
        ' while DatabaseLogin is set stops the rest of the setup, but the report is still
        ' returned.
        Try

            'Change DB Login
            If ActiveActionList(iRecordNumber).DatabaseLogin = True Then

                ' Server and database start out as those of the report's first table and are
                ' overridden only by non-empty action values. An action that gives just a user and
                ' password therefore keeps the report's own server. Tables(0) must exist, because
                ' a report without tables throws here.
                Dim crConnectionInfo As New ConnectionInfo
                With crConnectionInfo
                    .UserID = ActiveActionList(iRecordNumber).DatabaseUser
                    .Password = ActiveActionList(iRecordNumber).DatabasePassword
                    .ServerName = crReport.Database.Tables(0).LogOnInfo.ConnectionInfo.ServerName
                    .DatabaseName = crReport.Database.Tables(0).LogOnInfo.ConnectionInfo.DatabaseName
                End With

                ' An empty DatabaseServer or DatabaseDB means "keep the report's value", not
                ' "clear it".
                If ActiveActionList(iRecordNumber).DatabaseServer <> "" Then
                    crConnectionInfo.ServerName = ActiveActionList(iRecordNumber).DatabaseServer
                End If

                If ActiveActionList(iRecordNumber).DatabaseDB <> "" Then
                    crConnectionInfo.DatabaseName = ActiveActionList(iRecordNumber).DatabaseDB
                End If

                Dim crTables As Tables = crReport.Database.Tables
                Dim crTable As Table
                ' Only tables that already carry a user ID or a password are logged in again.
                ' Tables whose stored connection has neither are left untouched. Every matching
                ' table receives the same ConnectionInfo instance.
                For Each crTable In crTables
                    If crTable.LogOnInfo.ConnectionInfo.UserID <> "" Or crTable.LogOnInfo.ConnectionInfo.Password <> "" Then
                        Dim crLogonInfo As TableLogOnInfo = crTable.LogOnInfo

                        ' The table's own LogOnInfo is taken, its ConnectionInfo is swapped for
                        ' the shared one, and the result is applied back to the table.
                        crLogonInfo.ConnectionInfo = crConnectionInfo

                        crTable.ApplyLogOnInfo(crLogonInfo)
                    End If

                Next

                ' With more than one data source connection, only the first one is reset through
                ' SetConnection. It takes the server and database worked out above, so empty action
                ' values keep the report's own, with the action's user and password.
                If crReport.DataSourceConnections.Count > 1 Then
                    crReport.DataSourceConnections.Item(0).SetConnection(crConnectionInfo.ServerName, crConnectionInfo.DatabaseName, _
                                                                           ActiveActionList(iRecordNumber).DatabaseUser, ActiveActionList(iRecordNumber).DatabasePassword)
                End If

            End If

            ' MDBA entries override credentials per database name, and only for non-free editions.
            ' In the main report an entry applies when its actionID equals this action's ID and
            ' its DatabaseName equals the table's. Each match is applied at once, so a later
            ' matching entry overwrites an earlier one. Nothing entries are skipped, and an empty
            ' array (upper bound -1) makes the inner loop run zero times.
            If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                'Change the DB Connection for any tables using an MDBA
                Dim crTables As Tables = crReport.Database.Tables
                Dim crTable As Table
                For Each crTable In crTables
                    For i As Integer = 0 To ActiveMultiDBAuthList.GetUpperBound(0)
                        If Not ActiveMultiDBAuthList(i) Is Nothing Then
                            If ActiveMultiDBAuthList(i).actionID = ActiveActionList(iRecordNumber).ID Then
                                If crTable.LogOnInfo.ConnectionInfo.DatabaseName = ActiveMultiDBAuthList(i).DatabaseName Then
                                    crTable.LogOnInfo.ConnectionInfo.UserID = ActiveMultiDBAuthList(i).DatabaseUser
                                    crTable.LogOnInfo.ConnectionInfo.Password = ActiveMultiDBAuthList(i).DatabasePass
                                    ' Server and database name stay as the table has them; only
                                    ' the user and password change before the info is applied.
                                    crTable.ApplyLogOnInfo(crTable.LogOnInfo)
                                End If
                            End If
                        End If
                    Next
                Next


                'Change the DB Connection for Subreports
                Dim iReportDocument As Integer
                ' Subreports are walked by index, and their tables get the same credential
                ' replacement, matched on this action's ID and the DatabaseName as above.
                For iReportDocument = 0 To crReport.Subreports.Count - 1
                    crTables = crReport.Subreports.Item(iReportDocument).Database.Tables
                    For Each crTable In crTables
                        For i As Integer = 0 To ActiveMultiDBAuthList.GetUpperBound(0)
                            If Not ActiveMultiDBAuthList(i) Is Nothing Then
                                If crTable.LogOnInfo.ConnectionInfo.DatabaseName = ActiveMultiDBAuthList(i).DatabaseName And ActiveMultiDBAuthList(i).actionID = ActiveActionList(iRecordNumber).ID Then
                                    crTable.LogOnInfo.ConnectionInfo.UserID = ActiveMultiDBAuthList(i).DatabaseUser
                                    crTable.LogOnInfo.ConnectionInfo.Password = ActiveMultiDBAuthList(i).DatabasePass
                                    crTable.ApplyLogOnInfo(crTable.LogOnInfo)
                                End If
                            End If
                        Next
                    Next
                Next
            End If

            'Set the Saved Data option
            If ActiveActionList(iRecordNumber).DiscardSavedData = True Then crReport.ReportOptions.EnableSaveDataWithReport = False

            ' Parameters are applied only when the action marks them as specified. Each array
            ' entry whose actionID matches names one report parameter and carries its value as
            ' text.
            If ActiveActionList(iRecordNumber).ParametersSpecified = True Then

                Dim iParameters As Integer
                ' The whole parameter array is scanned, so if two entries name the same parameter,
                ' both are applied in order. The later one wins, because its values are cleared
                ' before being set.
                For iParameters = 0 To ActiveParameterList.GetUpperBound(0)

                    If ActiveParameterList(iParameters).actionID = ActiveActionList(iRecordNumber).ID Then

                        Dim crParams As ParameterFieldDefinitions = crReport.DataDefinition.ParameterFields
                        ' Item finds the parameter by name. A name the report does not define
                        ' throws, which ends the setup through the outer handler.
                        Dim crDefinition As ParameterFieldDefinition = crParams.Item(ActiveParameterList(iParameters).ParameterName)
                        ' CurrentValues gives the collection that is filled below and later handed
                        ' to ApplyCurrentValues.
                        Dim crValues As ParameterValues = crDefinition.CurrentValues
                        Dim iParameterValues As Integer

                        ' Clearing first makes this entry's values replace the report's current
                        ' ones instead of adding to them.
                        crValues.Clear()

                        'Check to see if the parameter is a multi-value parameter
                        If ActiveParameterList(iParameters).Value.IndexOf(":") = -1 Or ((crDefinition.ParameterValueKind = ParameterValueKind.DateTimeParameter Or crDefinition.ParameterValueKind = ParameterValueKind.TimeParameter) And IsDate(ActiveParameterList(iParameters).Value.Split(",")(0))) Then

                            ' A DateTime or Time value whose first comma piece is itself a date,
                            ' clock time included, is taken as discrete values too. Otherwise the
                            ' value text takes one of three shapes. With no colon, it is a
                            ' list of discrete values split on commas, e.g. "North,South" gives
                            ' two values. A colon without a comma is one range, e.g. "A:M". A
                            ' colon together with a comma is several ranges, e.g. "A:C,X:Z". Text
                            ' with neither character takes this branch and yields one discrete
                            ' value.
                            For iParameterValues = 0 To ActiveParameterList(iParameters).Value.Split(",").GetUpperBound(0)
                                Dim crParameterValue As New ParameterDiscreteValue()

                                ' Date, DateTime and Time parameters are converted with CDate,
                                ' which parses using the current culture, and a piece that is not
                                ' a valid date throws. Other kinds keep the raw piece, including
                                ' any spaces left next to the commas.
                                If crDefinition.ParameterValueKind = ParameterValueKind.DateParameter Or _
                                                        crDefinition.ParameterValueKind = ParameterValueKind.DateTimeParameter Or crDefinition.ParameterValueKind = ParameterValueKind.TimeParameter Then
                                    crParameterValue.Value = CDate(ActiveParameterList(iParameters).Value.Split(",")(iParameterValues))
                                Else
                                    crParameterValue.Value = ActiveParameterList(iParameters).Value.Split(",")(iParameterValues)
                                End If

                                ' One discrete value is added per comma piece; an empty piece, as
                                ' in "A,,B", is still added as an empty value.
                                crValues.Add(crParameterValue)
                            Next


                        ElseIf ActiveParameterList(iParameters).Value.IndexOf(":") <> -1 And ActiveParameterList(iParameters).Value.IndexOf(",") = -1 Then

                            'The parameter contains range values so will need to be handled differently
                            Dim crParameterValue As New ParameterRangeValue()

                            ' For a single range, Split(":") gives the start at index 0 and the
                            ' end at index 1. Anything after a second colon is ignored, so "A:B:C"
                            ' ends at B.
                            If crDefinition.ParameterValueKind = ParameterValueKind.DateParameter Or crDefinition.ParameterValueKind = ParameterValueKind.DateTimeParameter _
                                Or crDefinition.ParameterValueKind = ParameterValueKind.TimeParameter Then
                                crParameterValue.StartValue = CDate(ActiveParameterList(iParameters).Value.Split(":")(0))

                                ' If the end date falls before the start date, no end is set and
                                ' the upper bound becomes NoBound, which leaves an open-ended
                                ' range from the start. Equal dates keep the end.
                                If CDate(ActiveParameterList(iParameters).Value.Split(":")(1)).CompareTo(CDate(ActiveParameterList(iParameters).Value.Split(":")(0))) >= 0 Then
                                    crParameterValue.EndValue = CDate(ActiveParameterList(iParameters).Value.Split(":")(1))
                                Else
                                    ' With NoBound the range has a start only.
                                    crParameterValue.UpperBoundType = RangeBoundType.NoBound
                                End If
                            Else
                                crParameterValue.StartValue = ActiveParameterList(iParameters).Value.Split(":")(0)

                                ' Number and currency kinds compare as numbers, so "2:10" keeps 10
                                ' as the end. Other kinds compare the text: "A:M" keeps M as the
                                ' end, while "M:A" becomes open-ended from M.
                                If If(crDefinition.ParameterValueKind = ParameterValueKind.NumberParameter Or crDefinition.ParameterValueKind = ParameterValueKind.CurrencyParameter, Val(ActiveParameterList(iParameters).Value.Split(":")(1)) >= Val(ActiveParameterList(iParameters).Value.Split(":")(0)), ActiveParameterList(iParameters).Value.Split(":")(1) >= ActiveParameterList(iParameters).Value.Split(":")(0)) Then
                                    crParameterValue.EndValue = ActiveParameterList(iParameters).Value.Split(":")(1)
                                Else
                                    crParameterValue.UpperBoundType = RangeBoundType.NoBound
                                End If
                            End If

                            ' Exactly one range value is added in this branch.
                            crValues.Add(crParameterValue)

                        Else

                            'Handle multirange parameter values
                            'The parameter contains a multi-value of a range values so will need to handle these differently

                            For iParameterValues = 0 To ActiveParameterList(iParameters).Value.Split(",").GetUpperBound(0)

                                ' Each comma piece is its own range and is split on ":" the same
                                ' way, so "A:C,X:Z" yields A–C and X–Z. A piece without a colon
                                ' has no index 1 and throws IndexOutOfRangeException.
                                Dim crParameterValue As New ParameterRangeValue()

                                If crDefinition.ParameterValueKind = ParameterValueKind.DateParameter _
                                Or crDefinition.ParameterValueKind = ParameterValueKind.DateTimeParameter _
                                Or crDefinition.ParameterValueKind = ParameterValueKind.TimeParameter Then
                                    crParameterValue.StartValue = CDate(ActiveParameterList(iParameters).Value.Split(",")(iParameterValues).Split(":")(0))

                                    ' The same end-before-start rule as the single range applies
                                    ' to each piece separately, so one piece can be open-ended
                                    ' while the others stay bounded.
                                    If CDate(ActiveParameterList(iParameters).Value.Split(",")(iParameterValues).Split(":")(1)).CompareTo(CDate(ActiveParameterList(iParameters).Value.Split(",")(iParameterValues).Split(":")(0))) >= 0 Then

                                        crParameterValue.EndValue = CDate(ActiveParameterList(iParameters).Value.Split(",")(iParameterValues).Split(":")(1))
                                    Else
                                        crParameterValue.UpperBoundType = RangeBoundType.NoBound
                                    End If
                                Else
                                    crParameterValue.StartValue = ActiveParameterList(iParameters).Value.Split(",")(iParameterValues).Split(":")(0)

                                    If If(crDefinition.ParameterValueKind = ParameterValueKind.NumberParameter Or crDefinition.ParameterValueKind = ParameterValueKind.CurrencyParameter, Val(ActiveParameterList(iParameters).Value.Split(",")(iParameterValues).Split(":")(1)) >= Val(ActiveParameterList(iParameters).Value.Split(",")(iParameterValues).Split(":")(0)), ActiveParameterList(iParameters).Value.Split(",")(iParameterValues).Split(":")(1) >= ActiveParameterList(iParameters).Value.Split(",")(iParameterValues).Split(":")(0)) Then

                                        crParameterValue.EndValue = ActiveParameterList(iParameters).Value.Split(",")(iParameterValues).Split(":")(1)
                                    Else
                                        crParameterValue.UpperBoundType = RangeBoundType.NoBound
                                    End If
                                End If

                                crValues.Add(crParameterValue)

                            Next

                        End If

                        'Apply the actual parameter field settings
                        crDefinition.ApplyCurrentValues(crValues)
                    End If

                Next
            End If

            ' A log line is written only for non-free editions with logging turned on. The path is
            ' LogDirectory, a backslash and LogFileName. The value logged is the action's
            ' FileName, not the decrypted temporary path.
            If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                If ActiveActionList(iRecordNumber).LoggingEnabled Then
                    fileIO.writeLogFile(ActiveActionList(iRecordNumber).LogDirectory + "\" + ActiveActionList(iRecordNumber).LogFileName, ActiveActionList(iRecordNumber).FileName)
                End If
            End If
        Catch ex As Exception
            ' Only shows the message; the report below is returned in whatever state it had
            ' reached.
            MsgBox(ex.Message)
        End Try

        Return crReport

    End Function

    ''' <summary>
    ''' Exports the report to the temp folder in the action's attachment format, then mails it as an
    ''' attachment or, for the two inline HTML formats, as the message body. It returns True when it
    ''' finishes, including when sending is skipped for lack of records. It returns False after the
    ''' RPT refusal or any exception, which is shown in a message box. With no declared return type,
    ''' the result is an Object holding a Boolean.
    ''' </summary>
    Public Shared Function emailCrystalReport(ByVal crReport As ReportDocument, ByVal ActiveActionList As Array, ByVal iRecordNumber As Integer)
        Try

            ' Export paths are built by plain concatenation onto the temp path, which
            ' Path.GetTempPath returns with a trailing backslash, e.g. temp path + Sales + .pdf.
            Dim tempFilePath As String = Path.GetTempPath
            ' Collects the intermediate and final export files. They are deleted only after the
            ' mail is sent and the report is closed, and only on the success path, so an exception
            ' leaves them in the temp folder.
            Dim filesToDelete As ArrayList = New ArrayList()
            ' The base name is the attachment file name without its extension, so an
            ' AttachmentFileName of Sales.xls in PDF format becomes Sales.pdf. The inline HTML
            ' cases replace it with the report file's base name.
            Dim fileNameNoExtension As String = Path.GetFileNameWithoutExtension(ActiveActionList(iRecordNumber).EmailOptions.AttachmentFileName)
            ' This is the report file's own extension. It is used only to refuse RPT export of
            ' .ert files.
            Dim fileExt As String = Path.GetExtension(ActiveActionList(iRecordNumber).FileName)

            Dim crDiskFileDestinationOptions As New CrystalDecisions.Shared.DiskFileDestinationOptions
            Dim crExportOptions As CrystalDecisions.Shared.ExportOptions
            ' ExportOptions belongs to the report itself, so the settings made in the With block
            ' are the ones crReport.Export uses later on.
            crExportOptions = crReport.ExportOptions

            With crExportOptions
                .ExportDestinationOptions = crDiskFileDestinationOptions
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile

                Dim sAttachFileName As String

                ' The format string must match a case exactly. Any other value, an empty one
                ' included, falls to Case Else and exports PDF. Each case sets the engine format,
                ' its options, the temp DiskFileName and sAttachFileName, which is the name the
                ' recipient sees.
                Select Case ActiveActionList(iRecordNumber).EmailOptions.AttachmentFormat

                    Case "Adobe Acrobat (PDF)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat

                        Dim CrFormatTypeOptions As PdfFormatOptions = CrystalDecisions.Shared.ExportOptions.CreatePdfFormatOptions()

                        ' Options are read from fileIO.readFormatsConfigFile by format section and
                        ' option name. saveCrystalReport reads the same sections, so one config
                        ' entry affects both email and save exports.
                        CrFormatTypeOptions.CreateBookmarksFromGroupTree = fileIO.readFormatsConfigFile("PortableDocFormat", "CreateBookmarksFromGroupTree", "False")
                        CrFormatTypeOptions.FirstPageNumber = fileIO.readFormatsConfigFile("PortableDocFormat", "FirstPageNumber", "1")
                        CrFormatTypeOptions.LastPageNumber = fileIO.readFormatsConfigFile("PortableDocFormat", "LastPageNumber", "999")
                        CrFormatTypeOptions.PrintOnLoad = fileIO.readFormatsConfigFile("PortableDocFormat", "PrintOnLoad", "False")
                        CrFormatTypeOptions.UsePageRange = fileIO.readFormatsConfigFile("PortableDocFormat", "UsePageRange", "False")

                        .ExportFormatOptions = CrFormatTypeOptions

                        'Set PDF export options
                        crDiskFileDestinationOptions.DiskFileName = tempFilePath & fileNameNoExtension & ".pdf"
                        sAttachFileName = fileNameNoExtension & ".pdf"

                    Case "Crystal Reports (RPT)"

                        ' The encryption test looks at the .ert extension, not at the action's
                        ' FileType. This return skips cleanCrystalReport and the file cleanup,
                        ' leaving the report open for the caller.
                        If fileExt = ".ert" Then
                            MsgBox("Cannot export encrypted reports to RPT format.")
                            Return False
                        End If

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.CrystalReport
                        crDiskFileDestinationOptions.DiskFileName = tempFilePath & fileNameNoExtension & ".rpt"
                        sAttachFileName = fileNameNoExtension & ".rpt"

                    ' Inline HTML is exported into a folder named after the report file inside
                    ' temp. For Sales.rpt the page is written to temp\Sales\Sales.html, and the
                    ' body-building code below looks for images in temp\Sales\images.
                    Case "Inline HTML 3.2 (Pro Version Only)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.HTML32

                        Dim CrFormatTypeOptions As New HTMLFormatOptions
                        CrFormatTypeOptions.FirstPageNumber = fileIO.readFormatsConfigFile("HTML32", "FirstPageNumber", "1")
                        CrFormatTypeOptions.HTMLEnableSeparatedPages = fileIO.readFormatsConfigFile("HTML32", "HTMLEnableSeparatedPages", "True")
                        CrFormatTypeOptions.HTMLHasPageNavigator = fileIO.readFormatsConfigFile("HTML32", "HTMLHasPageNavigator", "True")
                        CrFormatTypeOptions.LastPageNumber = fileIO.readFormatsConfigFile("HTML32", "LastPageNumber", "999")
                        CrFormatTypeOptions.UsePageRange = fileIO.readFormatsConfigFile("HTML32", "UsePageRange", "False")

                        CrFormatTypeOptions.HTMLBaseFolderName = tempFilePath
                        ' In the inline HTML cases the folder and page name come from the report
                        ' file rather than the attachment name, so AttachmentFileName has no
                        ' effect on them.
                        fileNameNoExtension = Path.GetFileNameWithoutExtension(ActiveActionList(iRecordNumber).FileName)
                        sAttachFileName = fileNameNoExtension & ".html"

                        CrFormatTypeOptions.HTMLFileName = sAttachFileName
                        crDiskFileDestinationOptions.DiskFileName = tempFilePath & fileNameNoExtension & "\" & sAttachFileName

                        .ExportFormatOptions = CrFormatTypeOptions

                    ' Same layout as HTML 3.2; only the engine format and the config section
                    ' differ.
                    Case "Inline HTML 4.0 (Pro Version Only)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.HTML40

                        Dim CrFormatTypeOptions As New HTMLFormatOptions
                        CrFormatTypeOptions.FirstPageNumber = fileIO.readFormatsConfigFile("HTML40", "FirstPageNumber", "1")
                        CrFormatTypeOptions.HTMLEnableSeparatedPages = fileIO.readFormatsConfigFile("HTML40", "HTMLEnableSeparatedPages", "True")
                        CrFormatTypeOptions.HTMLHasPageNavigator = fileIO.readFormatsConfigFile("HTML40", "HTMLHasPageNavigator", "True")
                        CrFormatTypeOptions.LastPageNumber = fileIO.readFormatsConfigFile("HTML40", "LastPageNumber", "999")
                        CrFormatTypeOptions.UsePageRange = fileIO.readFormatsConfigFile("HTML40", "UsePageRange", "False")

                        CrFormatTypeOptions.HTMLBaseFolderName = tempFilePath
                        fileNameNoExtension = Path.GetFileNameWithoutExtension(ActiveActionList(iRecordNumber).FileName)
                        sAttachFileName = fileNameNoExtension & ".html"

                        CrFormatTypeOptions.HTMLFileName = sAttachFileName
                        crDiskFileDestinationOptions.DiskFileName = tempFilePath & fileNameNoExtension & "\" & sAttachFileName

                        .ExportFormatOptions = CrFormatTypeOptions

                    ' Excel, ExcelRecord and ExcelWorkbook each read their own config section, so
                    ' data-only XLS and XLSX can be tuned separately from formatted XLS.
                    Case "Microsoft Excel 97-2000 (XLS)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.Excel

                        Dim CrFormatTypeOptions As New ExcelFormatOptions
                        CrFormatTypeOptions.ConvertDateValuesToString = fileIO.readFormatsConfigFile("Excel", "ConvertDateValuesToString", "False")
                        CrFormatTypeOptions.ExcelAreaGroupNumber = fileIO.readFormatsConfigFile("Excel", "ExcelAreaGroupNumber", "0")
                        CrFormatTypeOptions.ExcelAreaType = fileIO.readFormatsConfigFile("Excel", "ExcelAreaType", "0")
                        CrFormatTypeOptions.ExcelConstantColumnWidth = fileIO.readFormatsConfigFile("Excel", "ExcelConstantColumnWidth", "36")
                        CrFormatTypeOptions.ExcelTabHasColumnHeadings = fileIO.readFormatsConfigFile("Excel", "ExcelTabHasColumnHeadings", "False")
                        CrFormatTypeOptions.ExcelUseConstantColumnWidth = fileIO.readFormatsConfigFile("Excel", "ExcelUseConstantColumnWidth", "False")
                        CrFormatTypeOptions.ExportPageBreaksForEachPage = fileIO.readFormatsConfigFile("Excel", "ExportPageBreaksForEachPage", "False")
                        CrFormatTypeOptions.ExportPageHeadersAndFooters = fileIO.readFormatsConfigFile("Excel", "ExportPageHeadersAndFooters", "1")
                        CrFormatTypeOptions.FirstPageNumber = fileIO.readFormatsConfigFile("Excel", "FirstPageNumber", "1")
                        CrFormatTypeOptions.LastPageNumber = fileIO.readFormatsConfigFile("Excel", "LastPageNumber", "999")
                        CrFormatTypeOptions.ShowGridLines = fileIO.readFormatsConfigFile("Excel", "ShowGridLines", "False")
                        CrFormatTypeOptions.UsePageRange = fileIO.readFormatsConfigFile("Excel", "UsePageRange", "False")

                        .ExportFormatOptions = CrFormatTypeOptions

                        crDiskFileDestinationOptions.DiskFileName = tempFilePath & fileNameNoExtension & ".xls"
                        sAttachFileName = fileNameNoExtension & ".xls"

                    Case "Microsoft Excel 97-2000 - Data Only (XLS)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.ExcelRecord

                        Dim CrFormatTypeOptions As New ExcelDataOnlyFormatOptions
                        CrFormatTypeOptions.ExcelAreaGroupNumber = fileIO.readFormatsConfigFile("ExcelRecord", "ExcelAreaGroupNumber", "0")
                        CrFormatTypeOptions.ExcelAreaType = fileIO.readFormatsConfigFile("ExcelRecord", "ExcelAreaType", "0")
                        CrFormatTypeOptions.ExcelConstantColumnWidth = fileIO.readFormatsConfigFile("ExcelRecord", "ExcelConstantColumnWidth", "36")
                        CrFormatTypeOptions.ExcelUseConstantColumnWidth = fileIO.readFormatsConfigFile("ExcelRecord", "ExcelUseConstantColumnWidth", "False")
                        CrFormatTypeOptions.ExportImages = fileIO.readFormatsConfigFile("ExcelRecord", "ExportImages", "False")
                        CrFormatTypeOptions.ExportObjectFormatting = fileIO.readFormatsConfigFile("ExcelRecord", "ExportObjectFormatting", "False")
                        CrFormatTypeOptions.ExportPageHeaderAndPageFooter = fileIO.readFormatsConfigFile("ExcelRecord", "ExportPageHeaderAndPageFooter", "True")
                        CrFormatTypeOptions.MaintainColumnAlignment = fileIO.readFormatsConfigFile("ExcelRecord", "MaintainColumnAlignment", "False")
                        CrFormatTypeOptions.MaintainRelativeObjectPosition = fileIO.readFormatsConfigFile("ExcelRecord", "MaintainRelativeObjectPosition", "False")
                        CrFormatTypeOptions.ShowGroupOutlines = fileIO.readFormatsConfigFile("ExcelRecord", "ShowGroupOutlines", "False")
                        CrFormatTypeOptions.SimplifyPageHeaders = fileIO.readFormatsConfigFile("ExcelRecord", "SimplifyPageHeaders", "True")
                        CrFormatTypeOptions.UseWorksheetFunctionsForSummaries = fileIO.readFormatsConfigFile("ExcelRecord", "UseWorksheetFunctionsForSummaries", "False")

                        .ExportFormatOptions = CrFormatTypeOptions

                        crDiskFileDestinationOptions.DiskFileName = tempFilePath & fileNameNoExtension & ".xls"
                        sAttachFileName = fileNameNoExtension & ".xls"

                    Case "Microsoft Excel Workbook Data-Only (XLSX)"

                        .ExportFormatType = ExportFormatType.ExcelWorkbook

                        Dim CrFormatTypeOptions As New ExcelDataOnlyFormatOptions
                        CrFormatTypeOptions.ExcelAreaGroupNumber = fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelAreaGroupNumber", "0")
                        CrFormatTypeOptions.ExcelAreaType = fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelAreaType", "0")
                        CrFormatTypeOptions.ExcelConstantColumnWidth = fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelConstantColumnWidth", "36")
                        CrFormatTypeOptions.ExcelUseConstantColumnWidth = fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelUseConstantColumnWidth", "False")
                        CrFormatTypeOptions.ExportImages = fileIO.readFormatsConfigFile("ExcelWorkbook", "ExportImages", "False")
                        CrFormatTypeOptions.ExportObjectFormatting = fileIO.readFormatsConfigFile("ExcelWorkbook", "ExportObjectFormatting", "False")
                        CrFormatTypeOptions.ExportPageHeaderAndPageFooter = fileIO.readFormatsConfigFile("ExcelWorkbook", "ExportPageHeaderAndPageFooter", "True")
                        CrFormatTypeOptions.MaintainColumnAlignment = fileIO.readFormatsConfigFile("ExcelWorkbook", "MaintainColumnAlignment", "False")
                        CrFormatTypeOptions.MaintainRelativeObjectPosition = fileIO.readFormatsConfigFile("ExcelWorkbook", "MaintainRelativeObjectPosition", "False")
                        CrFormatTypeOptions.ShowGroupOutlines = fileIO.readFormatsConfigFile("ExcelWorkbook", "ShowGroupOutlines", "False")
                        CrFormatTypeOptions.SimplifyPageHeaders = fileIO.readFormatsConfigFile("ExcelWorkbook", "SimplifyPageHeaders", "True")
                        CrFormatTypeOptions.UseWorksheetFunctionsForSummaries = fileIO.readFormatsConfigFile("ExcelWorkbook", "UseWorksheetFunctionsForSummaries", "False")

                        .ExportFormatOptions = CrFormatTypeOptions

                        crDiskFileDestinationOptions.DiskFileName = tempFilePath & fileNameNoExtension & ".xlsx"
                        sAttachFileName = fileNameNoExtension & ".xlsx"

                    Case "Microsoft Word (DOC)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.WordForWindows

                        Dim CrFormatTypeOptions As New PdfRtfWordFormatOptions
                        CrFormatTypeOptions.FirstPageNumber = fileIO.readFormatsConfigFile("WordForWindows", "FirstPageNumber", "1")
                        CrFormatTypeOptions.LastPageNumber = fileIO.readFormatsConfigFile("WordForWindows", "LastPageNumber", "999")
                        CrFormatTypeOptions.PrintOnLoad = fileIO.readFormatsConfigFile("WordForWindows", "PrintOnLoad", "False")
                        CrFormatTypeOptions.UsePageRange = fileIO.readFormatsConfigFile("WordForWindows", "UsePageRange", "False")

                        .ExportFormatOptions = CrFormatTypeOptions

                        crDiskFileDestinationOptions.DiskFileName = tempFilePath & fileNameNoExtension & ".doc"
                        sAttachFileName = fileNameNoExtension & ".doc"

                    Case "Rich Text Format (RTF)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.RichText

                        Dim CrFormatTypeOptions As New EditableRTFExportFormatOptions
                        CrFormatTypeOptions.FirstPageNumber = fileIO.readFormatsConfigFile("RichText", "FirstPageNumber", "1")
                        CrFormatTypeOptions.InsertPageBreaks = fileIO.readFormatsConfigFile("RichText", "InsertPageBreaks", "False")
                        CrFormatTypeOptions.LastPageNumber = fileIO.readFormatsConfigFile("RichText", "LastPageNumber", "999")
                        CrFormatTypeOptions.PrintOnLoad = fileIO.readFormatsConfigFile("RichText", "PrintOnLoad", "False")
                        CrFormatTypeOptions.UsePageRange = fileIO.readFormatsConfigFile("RichText", "UsePageRange", "False")

                        .ExportFormatOptions = CrFormatTypeOptions


                        crDiskFileDestinationOptions.DiskFileName = tempFilePath & fileNameNoExtension & ".rtf"
                        sAttachFileName = fileNameNoExtension & ".rtf"

                    Case "Separated Values (CSV)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.CharacterSeparatedValues
                        Dim CrFormatTypeOptions As CrystalDecisions.Shared.CharacterSeparatedValuesFormatOptions = CrystalDecisions.Shared.ExportOptions.CreateCharacterSeparatedValuesFormatOptions()
                        CrFormatTypeOptions.ExportMode = fileIO.readFormatsConfigFile("CharacterSeparatedValues", "ExportMode", "0")
                        CrFormatTypeOptions.Delimiter = fileIO.readFormatsConfigFile("CharacterSeparatedValues", "Delimiter", "")
                        CrFormatTypeOptions.SeparatorText = fileIO.readFormatsConfigFile("CharacterSeparatedValues", "SeparatorText", ",")
                        CrFormatTypeOptions.ReportSectionsOption = fileIO.readFormatsConfigFile("CharacterSeparatedValues", "ReportSectionsOption", "1")
                        CrFormatTypeOptions.GroupSectionsOption = fileIO.readFormatsConfigFile("CharacterSeparatedValues", "GroupSectionsOption", "0")

                        ' A separator written as CHR(n) in the config, in any letter case, becomes
                        ' that character code. "chr(9)" splits to "9)" and then "9", and Chr(9)
                        ' gives a tab. Text after the first closing bracket is ignored, and a code
                        ' that is not numeric throws.
                        If CrFormatTypeOptions.SeparatorText.ToUpper.StartsWith("CHR(") Then
                            CrFormatTypeOptions.SeparatorText = Chr(CrFormatTypeOptions.SeparatorText.Split("(")(1).Split(")")(0))
                        End If

                        .ExportFormatOptions = CrFormatTypeOptions


                        crDiskFileDestinationOptions.DiskFileName = tempFilePath & fileNameNoExtension & ".csv"
                        sAttachFileName = fileNameNoExtension & ".csv"

                    Case "Tab Separated Text (TTX)"

                        ' TTX keeps the engine's default options; only the format and file name
                        ' are set.
                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.TabSeperatedText

                        'Set Tab Separated Text export options
                        crDiskFileDestinationOptions.DiskFileName = tempFilePath & fileNameNoExtension & ".ttx"
                        sAttachFileName = fileNameNoExtension & ".ttx"

                    Case "Text (TXT)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.Text

                        Dim CrFormatTypeOptions As New TextFormatOptions
                        CrFormatTypeOptions.CharactersPerInch = fileIO.readFormatsConfigFile("Text", "CharactersPerInch", "12")
                        CrFormatTypeOptions.LinesPerPage = fileIO.readFormatsConfigFile("Text", "LinesPerPage", "60")

                        .ExportFormatOptions = CrFormatTypeOptions


                        crDiskFileDestinationOptions.DiskFileName = tempFilePath & fileNameNoExtension & ".txt"
                        sAttachFileName = fileNameNoExtension & ".txt"

                    Case "Extensible Markup Language (XML)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.Xml

                        Dim CrFormatTypeOptions As New XmlExportFormatOptions
                        CrFormatTypeOptions.ExportSelection = fileIO.readFormatsConfigFile("XML", "ExportSelection", "0")

                        .ExportFormatOptions = CrFormatTypeOptions


                        crDiskFileDestinationOptions.DiskFileName = tempFilePath & fileNameNoExtension & ".xml"
                        sAttachFileName = fileNameNoExtension & ".xml"

                    Case Else

                        ' Fallback for unknown format names. It mirrors the PDF case and reads the
                        ' same PortableDocFormat section.
                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat

                        Dim CrFormatTypeOptions As PdfFormatOptions = CrystalDecisions.Shared.ExportOptions.CreatePdfFormatOptions()

                        CrFormatTypeOptions.CreateBookmarksFromGroupTree = fileIO.readFormatsConfigFile("PortableDocFormat", "CreateBookmarksFromGroupTree", "False")
                        CrFormatTypeOptions.FirstPageNumber = fileIO.readFormatsConfigFile("PortableDocFormat", "FirstPageNumber", "1")
                        CrFormatTypeOptions.LastPageNumber = fileIO.readFormatsConfigFile("PortableDocFormat", "LastPageNumber", "999")
                        CrFormatTypeOptions.PrintOnLoad = fileIO.readFormatsConfigFile("PortableDocFormat", "PrintOnLoad", "False")
                        CrFormatTypeOptions.UsePageRange = fileIO.readFormatsConfigFile("PortableDocFormat", "UsePageRange", "False")

                        .ExportFormatOptions = CrFormatTypeOptions

                        'Set PDF export options
                        crDiskFileDestinationOptions.DiskFileName = tempFilePath & fileNameNoExtension & ".pdf"
                        sAttachFileName = fileNameNoExtension & ".pdf"
                End Select

                ' Sending is skipped when suppression is on and Rows.Count is 0. In that case no
                ' file is written and nothing is mailed, but the report is still cleaned up and
                ' True is returned.
                If ActiveActionList(iRecordNumber).EmailOptions.EmailSupressIfNoRecords = False Or (ActiveActionList(iRecordNumber).EmailOptions.EmailSupressIfNoRecords = True And crReport.Rows.Count > 0) Then
                    If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                        ' With a PDF password on a non-free edition and a PDF export, the export
                        ' goes to the same name plus an underscore, e.g. Sales.pdf_, and that file is
                        ' queued for deletion. The encrypted copy is then written under the plain name
                        ' below. Only the trimmed length is tested; the password itself is used
                        ' untrimmed.
                        If ActiveActionList(iRecordNumber).EmailOptions.pdfPassword.Trim.Length > 0 And .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat Then
                            crDiskFileDestinationOptions.DiskFileName &= "_"
                            filesToDelete.Add(crDiskFileDestinationOptions.DiskFileName)
                        End If
                    End If
                    'Export the report to Disk
                    crReport.Export()

                    ' For HTML exports the name built above may not match the file on disk. If
                    ' reading the .html file fails for any reason, the path switches to the same
                    ' name with .htm. The text read is discarded, since the read only tests
                    ' whether the file can be opened.
                    If Path.GetExtension(crDiskFileDestinationOptions.DiskFileName) = ".html" Or _
                        Path.GetExtension(crDiskFileDestinationOptions.DiskFileName) = ".htm" Then
                        Dim failed As Boolean = False
                        Try
                            System.IO.File.ReadAllText(crDiskFileDestinationOptions.DiskFileName)
                        Catch ex As Exception
                            failed = True
                        Finally
                            If (failed) Then
                                crDiskFileDestinationOptions.DiskFileName = Path.GetDirectoryName(crDiskFileDestinationOptions.DiskFileName) & "\" & Path.GetFileNameWithoutExtension(crDiskFileDestinationOptions.DiskFileName) & ".htm"
                            End If
                        End Try
                    End If
                    ' The password is applied to PDF exports only, since PdfReader must be able to
                    ' open the underscored export as a PDF. The encrypted result goes to temp +
                    ' base name + .pdf, with the same text as user and owner password, 128-bit
                    ' strength (True), and AllowScreenReaders as the only permission granted.
                    If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                        If ActiveActionList(iRecordNumber).EmailOptions.pdfPassword.Trim.Length > 0 And .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat Then
                            Dim password As String = ActiveActionList(iRecordNumber).EmailOptions.pdfPassword
                            Dim ReadPdf As PdfReader = New PdfReader(crDiskFileDestinationOptions.DiskFileName)
                            crDiskFileDestinationOptions.DiskFileName = tempFilePath & fileNameNoExtension & ".pdf"
                            PdfEncryptor.Encrypt(ReadPdf, New FileStream(crDiskFileDestinationOptions.DiskFileName, FileMode.Create), True, password, password, PdfWriter.AllowScreenReaders)
                        End If
                    End If

                    Using objMailMessage As New System.Net.Mail.MailMessage
                    objMailMessage.IsBodyHtml = True

                    ' Because IsBodyHtml is set, line breaks in the configured body become <br>
                    ' tags before anything else is appended.
                    objMailMessage.Body = ActiveActionList(iRecordNumber).EmailOptions.Body.ToString.Replace(vbCrLf, "<br>")

                    ' Every format except the two inline HTML names is sent as an attachment
                    ' displayed as sAttachFileName. The recipient therefore sees Sales.pdf even
                    ' when the file on disk was renamed to .htm or re-encrypted.
                    If ActiveActionList(iRecordNumber).EmailOptions.AttachmentFormat <> "Inline HTML 3.2 (Pro Version Only)" And ActiveActionList(iRecordNumber).EmailOptions.AttachmentFormat <> "Inline HTML 4.0 (Pro Version Only)" Then
                        Dim objAttachment As New System.Net.Mail.Attachment(crDiskFileDestinationOptions.DiskFileName)
                        objAttachment.ContentDisposition.FileName = sAttachFileName
                        objMailMessage.Attachments.Add(objAttachment)
                    Else
                        ' Inline path: the exported page is read into memory so its image
                        ' references can be rewritten.
                        Dim htmlFile As String = System.IO.File.ReadAllText(crDiskFileDestinationOptions.DiskFileName)
                        If System.IO.Directory.Exists(tempFilePath & fileNameNoExtension & "\images") Then
                            Dim linkedResourceList As New ArrayList
                            ' Each image file referenced as images/<name> in the page is embedded
                            ' as a LinkedResource with a fresh GUID content ID, and the reference
                            ' is replaced by cid: plus that GUID. Files in the folder that the
                            ' page never mentions are not embedded.
                            For Each path As String In System.IO.Directory.GetFiles(tempFilePath & fileNameNoExtension & "\images")

                                If htmlFile.Contains("images/" & System.IO.Path.GetFileName(path)) Then
                                    ' Declared as Object, so ContentId is read and set through
                                    ' late binding.
                                    Dim resource As Object

                                    resource = New System.Net.Mail.LinkedResource(path)
                                    resource.ContentId = Guid.NewGuid.ToString()

                                    linkedResourceList.Add(resource)

                                    htmlFile = htmlFile.Replace("images/" & System.IO.Path.GetFileName(path), "cid:" + resource.ContentId)
                                End If

                            Next

                            ' The rewritten page and its linked images go into an HTML alternate
                            ' view. That view is added only when the images folder exists, while
                            ' the body text below receives the page either way.
                            Dim av1 As System.Net.Mail.AlternateView = System.Net.Mail.AlternateView.CreateAlternateViewFromString(htmlFile, Nothing, System.Net.Mime.MediaTypeNames.Text.Html)

                            For Each linkedResource As System.Net.Mail.LinkedResource In linkedResourceList
                                av1.LinkedResources.Add(linkedResource)
                            Next

                            objMailMessage.AlternateViews.Add(av1)
                        End If

                        ' On paid editions the rewritten page is appended after the configured
                        ' body text. The free edition appends a notice in place of the report.
                        If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                            objMailMessage.Body &= htmlFile
                        Else
                            objMailMessage.Body &= "<p>Inline HTML output is only supported with Selroro Pro."
                        End If
                    End If
                    ' The final file, whether attachment or HTML page, is queued for deletion once
                    ' the mail has been sent.
                    filesToDelete.Add(crDiskFileDestinationOptions.DiskFileName)

                    'Set the Recipeint List
                    If ActiveActionList(iRecordNumber).EmailOptions.Recipients <> "" Then
                        ' Recipients, CC and BCC are each added only when non-empty. Each is
                        ' passed as one string, which MailAddressCollection.Add parses as a
                        ' comma-separated list, so a malformed address throws and is reported by
                        ' the outer handler.
                        objMailMessage.To.Add(ActiveActionList(iRecordNumber).EmailOptions.Recipients)
                    End If

                    If ActiveActionList(iRecordNumber).EmailOptions.CC <> "" Then
                        objMailMessage.CC.Add(ActiveActionList(iRecordNumber).EmailOptions.CC)
                    End If

                    If ActiveActionList(iRecordNumber).EmailOptions.BCC <> "" Then
                        objMailMessage.Bcc.Add(ActiveActionList(iRecordNumber).EmailOptions.BCC)
                    End If

                    'Set the From Address
                    objMailMessage.From = New System.Net.Mail.MailAddress(ActiveActionList(iRecordNumber).EmailOptions.FromAddress)

                    'Set the Subject
                    objMailMessage.Subject = ActiveActionList(iRecordNumber).EmailOptions.Subject

                    ' Free editions append a linked footer image. Each of its two addresses gets
                    ' its own value from systemFunctions.RandomNumber on every call.
                    If licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                        objMailMessage.Body &= "<p><a href=""http://www.scheduler-vendor.example/mailfooter.html?rand=" & systemFunctions.RandomNumber(100, 0).ToString & """target=""_blank""><img src=""http://www.scheduler-vendor.example/mailfooter.jpg?rand=" & systemFunctions.RandomNumber(100, 0).ToString & """ alt="""" border=""0"" /></a>"
                    End If

                    If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                        If ActiveActionList(iRecordNumber).EmailOptions.requestreadreceipt Then
                            ' Read receipts use the Disposition-Notification-To header set to the
                            ' From address in angle brackets, on paid editions only.
                            objMailMessage.Headers.Add("Disposition-Notification-To", "<" & objMailMessage.From.ToString & ">")
                        End If
                    End If
                    'Send The Email
                    Dim objSmtpMail As New System.Net.Mail.SmtpClient(ActiveActionList(iRecordNumber).EmailOptions.SMTPServer)
                    ' The port is taken straight from the action. Credentials are set only when
                    ' SMTP authentication is on, with user and password converted to String by
                    ' CStr.
                    objSmtpMail.Port = ActiveActionList(iRecordNumber).EmailOptions.SMTPPort
                    If ActiveActionList(iRecordNumber).EmailOptions.SMTPAuthentication = True Then
                        objSmtpMail.Credentials = New System.Net.NetworkCredential(CStr(ActiveActionList(iRecordNumber).EmailOptions.SMTPUser), CStr(ActiveActionList(iRecordNumber).EmailOptions.SMTPPassword))
                    End If
                    If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                        ' SSL follows UseSSL only on paid editions; the free edition keeps the
                        ' SmtpClient default.
                        objSmtpMail.EnableSsl = ActiveActionList(iRecordNumber).EmailOptions.UseSSL
                    End If
                    ' Send is synchronous, so a server error surfaces here as an exception and
                    ' leaves the temp files in place.
                    objSmtpMail.Send(objMailMessage)

                    ' Disposing the message releases the attachment's hold on the exported file,
                    ' also when sending throws. This must happen before the deletes below.
                    End Using

                End If

            End With


            ' The report is closed and disposed here, so this same ReportDocument cannot be sent,
            ' saved or printed again.
            cleanCrystalReport(crReport)

            ' Deletes the underscored pre-encryption export, if there is one, and the final file.
            ' A failed delete jumps to the handler and returns False even though the mail was
            ' already sent.
            For Each sFileName In filesToDelete
                System.IO.File.Delete(sFileName)
            Next

            Return True

        Catch ex As Exception
            MsgBox(ex.Message & " (emailCrystalReport)")

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Exports the report to DestinationDirectory\FileName in the action's save format, creating
    ''' the folder when needed, and can replace the export with a password-protected PDF. The file
    ''' name is used exactly as configured, since no format adds an extension. Returns True on
    ''' completion, including a suppressed save, and False after the RPT refusal or any exception.
    ''' </summary>
    Public Shared Function saveCrystalReport(ByVal crReport As ReportDocument, ByVal ActiveActionList As Array, ByVal iRecordNumber As Integer)

        Try
            Dim crExportOptions As CrystalDecisions.Shared.ExportOptions
            Dim filesToDelete As ArrayList = New ArrayList()
            Dim crDiskFileDestinationOptions As New CrystalDecisions.Shared.DiskFileDestinationOptions
            ' Directory and file name are joined with a single backslash. Every format writes to
            ' this one path.
            crDiskFileDestinationOptions.DiskFileName = _
                (ActiveActionList(iRecordNumber).SaveOptions.DestinationDirectory + "\" + ActiveActionList(iRecordNumber).SaveOptions.FileName)

            crExportOptions = crReport.ExportOptions

            Dim fileExt As String = Path.GetExtension(ActiveActionList(iRecordNumber).FileName)

            'If the directory isn't already present, then create it....
            If Not System.IO.Directory.Exists(ActiveActionList(iRecordNumber).SaveOptions.DestinationDirectory) Then
                ' CreateDirectory also creates any missing parent folders, so a deep new path
                ' works in one call.
                System.IO.Directory.CreateDirectory(ActiveActionList(iRecordNumber).SaveOptions.DestinationDirectory)
            End If

            With crExportOptions

                .ExportDestinationOptions = crDiskFileDestinationOptions
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile

                ' The format names and config sections match emailCrystalReport, except that HTML
                ' appears as plain HTML 3.2 and HTML 4.0 instead of the inline names. Unknown
                ' names export PDF.
                Select Case ActiveActionList(iRecordNumber).SaveOptions.FileFormat

                    Case "Adobe Acrobat (PDF)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat

                        Dim CrFormatTypeOptions As PdfFormatOptions = CrystalDecisions.Shared.ExportOptions.CreatePdfFormatOptions()

                        CrFormatTypeOptions.CreateBookmarksFromGroupTree = fileIO.readFormatsConfigFile("PortableDocFormat", "CreateBookmarksFromGroupTree", "False")
                        CrFormatTypeOptions.FirstPageNumber = fileIO.readFormatsConfigFile("PortableDocFormat", "FirstPageNumber", "1")
                        CrFormatTypeOptions.LastPageNumber = fileIO.readFormatsConfigFile("PortableDocFormat", "LastPageNumber", "999")
                        CrFormatTypeOptions.PrintOnLoad = fileIO.readFormatsConfigFile("PortableDocFormat", "PrintOnLoad", "False")
                        CrFormatTypeOptions.UsePageRange = fileIO.readFormatsConfigFile("PortableDocFormat", "UsePageRange", "False")

                        .ExportFormatOptions = CrFormatTypeOptions

                    Case "Crystal Reports (RPT)"

                        ' As in the email path, the .ert check returns before cleanup and leaves
                        ' the report open.
                        If fileExt = ".ert" Then
                            MsgBox("Cannot export encrypted reports to RPT format.")
                            Return False
                        End If

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.CrystalReport
                    Case "HTML 3.2"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.HTML32

                        Dim CrFormatTypeOptions As New HTMLFormatOptions
                        CrFormatTypeOptions.FirstPageNumber = fileIO.readFormatsConfigFile("HTML32", "FirstPageNumber", "1")
                        CrFormatTypeOptions.HTMLEnableSeparatedPages = fileIO.readFormatsConfigFile("HTML32", "HTMLEnableSeparatedPages", "True")
                        CrFormatTypeOptions.HTMLHasPageNavigator = fileIO.readFormatsConfigFile("HTML32", "HTMLHasPageNavigator", "True")
                        CrFormatTypeOptions.LastPageNumber = fileIO.readFormatsConfigFile("HTML32", "LastPageNumber", "999")
                        CrFormatTypeOptions.UsePageRange = fileIO.readFormatsConfigFile("HTML32", "UsePageRange", "False")

                        ' HTML export takes its folder and file name from the save options rather
                        ' than from DiskFileName.
                        CrFormatTypeOptions.HTMLBaseFolderName = ActiveActionList(iRecordNumber).SaveOptions.DestinationDirectory
                        CrFormatTypeOptions.HTMLFileName = ActiveActionList(iRecordNumber).SaveOptions.FileName

                        .ExportFormatOptions = CrFormatTypeOptions

                    Case "HTML 4.0"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.HTML40

                        Dim CrFormatTypeOptions As New HTMLFormatOptions
                        CrFormatTypeOptions.FirstPageNumber = fileIO.readFormatsConfigFile("HTML40", "FirstPageNumber", "1")
                        CrFormatTypeOptions.HTMLEnableSeparatedPages = fileIO.readFormatsConfigFile("HTML40", "HTMLEnableSeparatedPages", "True")
                        CrFormatTypeOptions.HTMLHasPageNavigator = fileIO.readFormatsConfigFile("HTML40", "HTMLHasPageNavigator", "True")
                        CrFormatTypeOptions.LastPageNumber = fileIO.readFormatsConfigFile("HTML40", "LastPageNumber", "999")
                        CrFormatTypeOptions.UsePageRange = fileIO.readFormatsConfigFile("HTML40", "UsePageRange", "False")

                        CrFormatTypeOptions.HTMLBaseFolderName = ActiveActionList(iRecordNumber).SaveOptions.DestinationDirectory
                        CrFormatTypeOptions.HTMLFileName = ActiveActionList(iRecordNumber).SaveOptions.FileName

                        .ExportFormatOptions = CrFormatTypeOptions

                    Case "Microsoft Excel 97-2000 (XLS)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.Excel

                        Dim CrFormatTypeOptions As New ExcelFormatOptions
                        CrFormatTypeOptions.ConvertDateValuesToString = fileIO.readFormatsConfigFile("Excel", "ConvertDateValuesToString", "False")
                        CrFormatTypeOptions.ExcelAreaGroupNumber = fileIO.readFormatsConfigFile("Excel", "ExcelAreaGroupNumber", "0")
                        CrFormatTypeOptions.ExcelAreaType = fileIO.readFormatsConfigFile("Excel", "ExcelAreaType", "0")
                        CrFormatTypeOptions.ExcelConstantColumnWidth = fileIO.readFormatsConfigFile("Excel", "ExcelConstantColumnWidth", "36")
                        CrFormatTypeOptions.ExcelTabHasColumnHeadings = fileIO.readFormatsConfigFile("Excel", "ExcelTabHasColumnHeadings", "False")
                        CrFormatTypeOptions.ExcelUseConstantColumnWidth = fileIO.readFormatsConfigFile("Excel", "ExcelUseConstantColumnWidth", "False")
                        CrFormatTypeOptions.ExportPageBreaksForEachPage = fileIO.readFormatsConfigFile("Excel", "ExportPageBreaksForEachPage", "False")
                        CrFormatTypeOptions.ExportPageHeadersAndFooters = fileIO.readFormatsConfigFile("Excel", "ExportPageHeadersAndFooters", "1")
                        CrFormatTypeOptions.FirstPageNumber = fileIO.readFormatsConfigFile("Excel", "FirstPageNumber", "1")
                        CrFormatTypeOptions.LastPageNumber = fileIO.readFormatsConfigFile("Excel", "LastPageNumber", "999")
                        CrFormatTypeOptions.ShowGridLines = fileIO.readFormatsConfigFile("Excel", "ShowGridLines", "False")
                        CrFormatTypeOptions.UsePageRange = fileIO.readFormatsConfigFile("Excel", "UsePageRange", "False")

                        .ExportFormatOptions = CrFormatTypeOptions

                    Case "Microsoft Excel 97-2000 - Data Only (XLS)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.ExcelRecord

                        Dim CrFormatTypeOptions As New ExcelDataOnlyFormatOptions
                        CrFormatTypeOptions.ExcelAreaGroupNumber = fileIO.readFormatsConfigFile("ExcelRecord", "ExcelAreaGroupNumber", "0")
                        CrFormatTypeOptions.ExcelAreaType = fileIO.readFormatsConfigFile("ExcelRecord", "ExcelAreaType", "0")
                        CrFormatTypeOptions.ExcelConstantColumnWidth = fileIO.readFormatsConfigFile("ExcelRecord", "ExcelConstantColumnWidth", "36")
                        CrFormatTypeOptions.ExcelUseConstantColumnWidth = fileIO.readFormatsConfigFile("ExcelRecord", "ExcelUseConstantColumnWidth", "False")
                        CrFormatTypeOptions.ExportImages = fileIO.readFormatsConfigFile("ExcelRecord", "ExportImages", "False")
                        CrFormatTypeOptions.ExportObjectFormatting = fileIO.readFormatsConfigFile("ExcelRecord", "ExportObjectFormatting", "False")
                        CrFormatTypeOptions.ExportPageHeaderAndPageFooter = fileIO.readFormatsConfigFile("ExcelRecord", "ExportPageHeaderAndPageFooter", "True")
                        CrFormatTypeOptions.MaintainColumnAlignment = fileIO.readFormatsConfigFile("ExcelRecord", "MaintainColumnAlignment", "False")
                        CrFormatTypeOptions.MaintainRelativeObjectPosition = fileIO.readFormatsConfigFile("ExcelRecord", "MaintainRelativeObjectPosition", "False")
                        CrFormatTypeOptions.ShowGroupOutlines = fileIO.readFormatsConfigFile("ExcelRecord", "ShowGroupOutlines", "False")
                        CrFormatTypeOptions.SimplifyPageHeaders = fileIO.readFormatsConfigFile("ExcelRecord", "SimplifyPageHeaders", "True")
                        CrFormatTypeOptions.UseWorksheetFunctionsForSummaries = fileIO.readFormatsConfigFile("ExcelRecord", "UseWorksheetFunctionsForSummaries", "False")

                        .ExportFormatOptions = CrFormatTypeOptions

                    Case "Microsoft Excel Workbook Data-Only (XLSX)"

                        .ExportFormatType = ExportFormatType.ExcelWorkbook

                        Dim CrFormatTypeOptions As New ExcelDataOnlyFormatOptions
                        CrFormatTypeOptions.ExcelAreaGroupNumber = fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelAreaGroupNumber", "0")
                        CrFormatTypeOptions.ExcelAreaType = fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelAreaType", "0")
                        CrFormatTypeOptions.ExcelConstantColumnWidth = fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelConstantColumnWidth", "36")
                        CrFormatTypeOptions.ExcelUseConstantColumnWidth = fileIO.readFormatsConfigFile("ExcelWorkbook", "ExcelUseConstantColumnWidth", "False")
                        CrFormatTypeOptions.ExportImages = fileIO.readFormatsConfigFile("ExcelWorkbook", "ExportImages", "False")
                        CrFormatTypeOptions.ExportObjectFormatting = fileIO.readFormatsConfigFile("ExcelWorkbook", "ExportObjectFormatting", "False")
                        CrFormatTypeOptions.ExportPageHeaderAndPageFooter = fileIO.readFormatsConfigFile("ExcelWorkbook", "ExportPageHeaderAndPageFooter", "True")
                        CrFormatTypeOptions.MaintainColumnAlignment = fileIO.readFormatsConfigFile("ExcelWorkbook", "MaintainColumnAlignment", "False")
                        CrFormatTypeOptions.MaintainRelativeObjectPosition = fileIO.readFormatsConfigFile("ExcelWorkbook", "MaintainRelativeObjectPosition", "False")
                        CrFormatTypeOptions.ShowGroupOutlines = fileIO.readFormatsConfigFile("ExcelWorkbook", "ShowGroupOutlines", "False")
                        CrFormatTypeOptions.SimplifyPageHeaders = fileIO.readFormatsConfigFile("ExcelWorkbook", "SimplifyPageHeaders", "True")
                        CrFormatTypeOptions.UseWorksheetFunctionsForSummaries = fileIO.readFormatsConfigFile("ExcelWorkbook", "UseWorksheetFunctionsForSummaries", "False")

                        .ExportFormatOptions = CrFormatTypeOptions

                    Case "Microsoft Word (DOC)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.WordForWindows

                        Dim CrFormatTypeOptions As New PdfRtfWordFormatOptions
                        CrFormatTypeOptions.FirstPageNumber = fileIO.readFormatsConfigFile("WordForWindows", "FirstPageNumber", "1")
                        CrFormatTypeOptions.LastPageNumber = fileIO.readFormatsConfigFile("WordForWindows", "LastPageNumber", "999")
                        CrFormatTypeOptions.PrintOnLoad = fileIO.readFormatsConfigFile("WordForWindows", "PrintOnLoad", "False")
                        CrFormatTypeOptions.UsePageRange = fileIO.readFormatsConfigFile("WordForWindows", "UsePageRange", "False")

                        .ExportFormatOptions = CrFormatTypeOptions

                    Case "Rich Text Format (RTF)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.RichText


                        Dim CrFormatTypeOptions As New EditableRTFExportFormatOptions
                        CrFormatTypeOptions.FirstPageNumber = fileIO.readFormatsConfigFile("RichText", "FirstPageNumber", "1")
                        CrFormatTypeOptions.InsertPageBreaks = fileIO.readFormatsConfigFile("RichText", "InsertPageBreaks", "False")
                        CrFormatTypeOptions.LastPageNumber = fileIO.readFormatsConfigFile("RichText", "LastPageNumber", "999")
                        CrFormatTypeOptions.PrintOnLoad = fileIO.readFormatsConfigFile("RichText", "PrintOnLoad", "False")
                        CrFormatTypeOptions.UsePageRange = fileIO.readFormatsConfigFile("RichText", "UsePageRange", "False")

                        .ExportFormatOptions = CrFormatTypeOptions


                    Case "Separated Values (CSV)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.CharacterSeparatedValues
                        Dim CrFormatTypeOptions As CrystalDecisions.Shared.CharacterSeparatedValuesFormatOptions = CrystalDecisions.Shared.ExportOptions.CreateCharacterSeparatedValuesFormatOptions()
                        CrFormatTypeOptions.ExportMode = fileIO.readFormatsConfigFile("CharacterSeparatedValues", "ExportMode", "0")
                        CrFormatTypeOptions.Delimiter = fileIO.readFormatsConfigFile("CharacterSeparatedValues", "Delimiter", "")
                        CrFormatTypeOptions.SeparatorText = fileIO.readFormatsConfigFile("CharacterSeparatedValues", "SeparatorText", ",")
                        CrFormatTypeOptions.ReportSectionsOption = fileIO.readFormatsConfigFile("CharacterSeparatedValues", "ReportSectionsOption", "1")
                        CrFormatTypeOptions.GroupSectionsOption = fileIO.readFormatsConfigFile("CharacterSeparatedValues", "GroupSectionsOption", "0")

                        If CrFormatTypeOptions.SeparatorText.ToUpper.StartsWith("CHR(") Then
                            CrFormatTypeOptions.SeparatorText = Chr(CrFormatTypeOptions.SeparatorText.Split("(")(1).Split(")")(0))
                        End If

                        .ExportFormatOptions = CrFormatTypeOptions

                    Case "Tab Separated Text (TTX)"

                        ' TTX keeps the engine's default options here.
                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.TabSeperatedText

                    Case "Text (TXT)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.Text


                        Dim CrFormatTypeOptions As New TextFormatOptions
                        CrFormatTypeOptions.CharactersPerInch = fileIO.readFormatsConfigFile("Text", "CharactersPerInch", "12")
                        CrFormatTypeOptions.LinesPerPage = fileIO.readFormatsConfigFile("Text", "LinesPerPage", "60")

                        .ExportFormatOptions = CrFormatTypeOptions

                    Case "Extensible Markup Language (XML)"

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.Xml

                        Dim CrFormatTypeOptions As New XmlExportFormatOptions
                        CrFormatTypeOptions.ExportSelection = fileIO.readFormatsConfigFile("XML", "ExportSelection", "0")

                        .ExportFormatOptions = CrFormatTypeOptions

                    Case Else

                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat

                        Dim CrFormatTypeOptions As PdfFormatOptions = CrystalDecisions.Shared.ExportOptions.CreatePdfFormatOptions()

                        CrFormatTypeOptions.CreateBookmarksFromGroupTree = fileIO.readFormatsConfigFile("PortableDocFormat", "CreateBookmarksFromGroupTree", "False")
                        CrFormatTypeOptions.FirstPageNumber = fileIO.readFormatsConfigFile("PortableDocFormat", "FirstPageNumber", "1")
                        CrFormatTypeOptions.LastPageNumber = fileIO.readFormatsConfigFile("PortableDocFormat", "LastPageNumber", "999")
                        CrFormatTypeOptions.PrintOnLoad = fileIO.readFormatsConfigFile("PortableDocFormat", "PrintOnLoad", "False")
                        CrFormatTypeOptions.UsePageRange = fileIO.readFormatsConfigFile("PortableDocFormat", "UsePageRange", "False")

                        .ExportFormatOptions = CrFormatTypeOptions

                End Select

                ' Suppression works as in emailCrystalReport: with the flag on and zero rows,
                ' nothing is written and the function still returns True.
                If ActiveActionList(iRecordNumber).SaveOptions.SaveSupressIfNoRecords = False Or (ActiveActionList(iRecordNumber).SaveOptions.SaveSupressIfNoRecords = True And crReport.Rows.Count > 0) Then
                    If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                        ' With a PDF password and a PDF export, the export goes to FileName plus
                        ' an underscore in the destination folder, and that file is queued for
                        ' deletion.
                        If ActiveActionList(iRecordNumber).SaveOptions.pdfPassword.Trim.Length > 0 And .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat Then
                            crDiskFileDestinationOptions.DiskFileName &= "_"
                            filesToDelete.Add(crDiskFileDestinationOptions.DiskFileName)
                        End If
                    End If
                    'Export the report to Disk
                    crReport.Export()

                    ' The same .html to .htm fallback as the email path. The switched name is used
                    ' afterwards only when a PDF password is also set.
                    If Path.GetExtension(crDiskFileDestinationOptions.DiskFileName) = ".html" Or _
                        Path.GetExtension(crDiskFileDestinationOptions.DiskFileName) = ".htm" Then
                        Dim failed As Boolean = False
                        Try
                            System.IO.File.ReadAllText(crDiskFileDestinationOptions.DiskFileName)
                        Catch ex As Exception
                            failed = True
                        Finally
                            If (failed) Then
                                crDiskFileDestinationOptions.DiskFileName = Path.GetDirectoryName(crDiskFileDestinationOptions.DiskFileName) & "\" & Path.GetFileNameWithoutExtension(crDiskFileDestinationOptions.DiskFileName) & ".htm"
                            End If
                        End Try
                    End If
                    If licenseFunctions.getLicensedVersion <> "Selroro (Free Version)" Then
                        ' The underscored export is read and encrypted to the configured path with
                        ' the same user and owner password and only the AllowScreenReaders
                        ' permission, so the final file keeps the configured name.
                        If ActiveActionList(iRecordNumber).SaveOptions.pdfPassword.Trim.Length > 0 And .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat Then
                            Dim password As String = ActiveActionList(iRecordNumber).SaveOptions.pdfPassword
                            Dim ReadPdf As PdfReader = New PdfReader(crDiskFileDestinationOptions.DiskFileName)
                            crDiskFileDestinationOptions.DiskFileName = ActiveActionList(iRecordNumber).SaveOptions.DestinationDirectory + "\" + ActiveActionList(iRecordNumber).SaveOptions.FileName
                            PdfEncryptor.Encrypt(ReadPdf, New FileStream(crDiskFileDestinationOptions.DiskFileName, FileMode.Create), True, password, password, PdfWriter.AllowScreenReaders)
                        End If
                    End If
                End If

            End With

            ' Closes and disposes the report, so the caller must load a new one for any further
            ' delivery.
            cleanCrystalReport(crReport)

            ' Only the underscored intermediate file is ever queued here; the saved file itself is
            ' kept.
            For Each sFileName In filesToDelete
                System.IO.File.Delete(sFileName)
            Next

            Return True

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Sends the report to the printer named in the action, using the chosen orientation. There is
    ''' no Try block, so a bad printer name or print error reaches the caller and skips
    ''' cleanCrystalReport. Otherwise it returns True.
    ''' </summary>
    Public Shared Function printCrystalReport(ByVal crReport As ReportDocument, ByVal ActiveActionList As Array, ByVal iRecordNumber As Integer)

        'Set the printer name.
        crReport.PrintOptions.PrinterName = ActiveActionList(iRecordNumber).PrintOptions.PrinterName

        'Check to see if the printer orientation has been set
        Select Case ActiveActionList(iRecordNumber).PrintOptions.PrintOrientation
            ' Orientation names must match exactly. Any other value, an empty one included, uses
            ' the printer's default orientation.
            Case "Portrait"
                crReport.PrintOptions.PaperOrientation = PaperOrientation.Portrait
            Case "Landscape"
                crReport.PrintOptions.PaperOrientation = PaperOrientation.Landscape
            Case Else
                crReport.PrintOptions.PaperOrientation = PaperOrientation.DefaultPaperOrientation
        End Select

        ' With suppression on and zero rows, nothing is printed but the report is still closed.
        If ActiveActionList(iRecordNumber).PrintOptions.PrintSupressIfNoRecords = False Or (ActiveActionList(iRecordNumber).PrintOptions.PrintSupressIfNoRecords = True And crReport.Rows.Count > 0) Then
            ' Prints one copy, collated, with start and end page 0, which the engine treats as all
            ' pages.
            crReport.PrintToPrinter(1, True, 0, 0)
        End If

        cleanCrystalReport(crReport)


        Return True

    End Function

    ''' <summary>
    ''' Closes and then disposes the report. It is passed ByRef, but the caller's variable is not
    ''' cleared and still refers to the disposed object. No value is assigned, so the function
    ''' returns False, and callers in this class ignore the result.
    ''' </summary>
    Public Shared Function cleanCrystalReport(ByRef crReport As ReportDocument) As Boolean
        crReport.Close()
        crReport.Dispose()
    End Function

    ''' <summary>
    ''' Replaces every occurrence of a string in a text file, in place. A Nothing or empty file name
    ''' does nothing. A missing file is created empty by OpenOrCreate and stays empty, since there
    ''' is nothing in it to find.
    ''' </summary>
    Public Shared Sub replaceCharactersInFile(ByVal p_Filename As String, _
                   ByVal p_CharacterToFind As String, _
                   ByVal p_CharacterToReplaceWith As String)

        Select Case p_Filename
            Case Nothing, String.Empty

            Case Else
                ' The reader and writer share one FileStream opened for reading and writing. After
                ' reading to the end, the stream is rewound so the new text overwrites from the
                ' start.
                Dim fstream As New FileStream(p_Filename, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim fwriter As New StreamWriter(fstream)
                Dim freader As New StreamReader(fstream)
                Try
                    Dim str As String = freader.ReadToEnd
                    ' Without the search text, the file is left unchanged.
                    If str.Contains(p_CharacterToFind) Then
                        str = str.Replace(p_CharacterToFind, p_CharacterToReplaceWith)
                        fstream.Position = 0
                        ' SetLength trims the file to the new text's character count before
                        ' writing, so when a replacement shortens the text, the old tail is
                        ' cut off.
                        fstream.SetLength(str.Length)
                        fwriter.Write(str)
                        ' Flush pushes the writer's buffer into the stream before Finally
                        ' closes it.
                        fwriter.Flush()
                    End If
                Catch ex As Exception
                    ' Errors are shown and then swallowed, and the file is closed either way.
                    MsgBox(ex.Message)
                Finally
                    fwriter.Close()
                    fstream.Close()
                End Try
        End Select

    End Sub


End Class
End Namespace
