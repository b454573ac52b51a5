' Saves and loads report solution files, and provides helpers for variable substitution, usage
' logging, export-format settings and deep copies. writeSolutionV1 writes an optional header line
' straight to the file. It then builds one text line per action in a MemoryStream and appends that
' body through Crypt, encrypted with a fixed key or with the solution password, or copies it
' unchanged. readSolution strips the header by its byte length and decrypts the body when needed.
' It then runs four readers over the same stream, and each reader seeks back to the start on its
' own, so all four can share it. Actions, parameters and multi-database logins are linked only by
' position: the n-th action line gets ID n, and the parameter and login readers give their entries
' the same number as actionID.
Imports System.Xml
Imports System.IO
Imports System.Security.Cryptography
Imports System.Reflection
Imports System.Net
Imports System.Runtime.Serialization.Formatters.Binary


Namespace Common
''' <summary>
''' Every member is Shared and there are no fields, so nothing is kept between calls; each function
''' works only on its arguments and the files it opens.
''' </summary>
Public Class fileIO

    ''' <summary>
    ''' Dumps each action as one '&amp;'-joined line under an [Action List] heading, then each
    ''' parameter under [Parameter List] when a parameter list is given. Fields are positional with
    ''' no keys, so anything reading this text depends on the exact field order below. It returns
    ''' True when it reaches the end; I/O errors surface as exceptions, not as False.
    ''' </summary>
    Public Shared Function writeDebugUnload(ByVal ActiveActionList As Array, ByVal ActiveParameterList As Array, ByVal filePath As String) As Boolean
        ' FileMode.Create truncates an existing file, so the seek to the end a few lines down
        ' lands at position 0.
        Dim fs As New FileStream(filePath, FileMode.Create, FileAccess.Write)

        Dim sWriter As StreamWriter = New StreamWriter(fs)

        sWriter.BaseStream.Seek(0, SeekOrigin.End)

        sWriter.WriteLine("[Action List]")
        ' Walks every slot from 0 to the upper bound; the members are reached late-bound because
        ' the parameter is a plain Array.
        For i As Integer = 0 To ActiveActionList.GetUpperBound(0)
            ' Order is fixed: ID, display name, file name and type, the database login fields, the
            ' parameters flag and action, then viewer, e-mail, save, print and logging options.
            sWriter.WriteLine(ActiveActionList(i).ID.ToString + "&" & ActiveActionList(i).DisplayName + "&" & ActiveActionList(i).FileName + "&" & ActiveActionList(i).FileType + "&" & ActiveActionList(i).DatabaseLogin.ToString + "&" & ActiveActionList(i).DatabaseUser + "&" & ActiveActionList(i).DatabasePassword + "&" & ActiveActionList(i).DatabaseDB + "&" & ActiveActionList(i).DatabaseServer + "&" & ActiveActionList(i).ParametersSpecified.ToString + "&" & ActiveActionList(i).Action + "&" & ActiveActionList(i).ViewerOptions.NavigationControls.ToString + "&" & ActiveActionList(i).ViewerOptions.PrintButton.ToString + "&" & ActiveActionList(i).ViewerOptions.ExportButton.ToString + "&" & ActiveActionList(i).ViewerOptions.ZoomControl.ToString + "&" & ActiveActionList(i).ViewerOptions.CloseButton.ToString + "&" & ActiveActionList(i).ViewerOptions.RefreshButton.ToString + "&" & ActiveActionList(i).ViewerOptions.SearchButton.ToString + "&" & ActiveActionList(i).ViewerOptions.DrillDown.ToString + "&" & ActiveActionList(i).ViewerOptions.GroupTree.ToString + "&" & ActiveActionList(i).ViewerOptions.OpenAsPDF.ToString + "&" & ActiveActionList(i).ViewerOptions.OpenAsXLS.ToString + "&" & ActiveActionList(i).ViewerOptions.SendAsEmail.ToString + "&" & ActiveActionList(i).ViewerOptions.SendAsHTMLEmail.ToString + "&" & ActiveActionList(i).ViewerOptions.ViewFullscreen.ToString + "&" & ActiveActionList(i).ViewerOptions.TimedRefresh.ToString + "&" & ActiveActionList(i).ViewerOptions.TimedRefreshSpeed.ToString + "&" & ActiveActionList(i).EmailOptions.Recipients + "&" & ActiveActionList(i).EmailOptions.Subject + "&" & ActiveActionList(i).EmailOptions.AttachmentFormat + "&" & ActiveActionList(i).EmailOptions.Body + "&" & ActiveActionList(i).EmailOptions.SMTPServer + "&" & ActiveActionList(i).EmailOptions.SMTPPort.ToString + "&" & ActiveActionList(i).EmailOptions.SMTPAuthentication.ToString + "&" & ActiveActionList(i).EmailOptions.SMTPUser + "&" & ActiveActionList(i).EmailOptions.SMTPPassword + "&" & ActiveActionList(i).EmailOptions.FromAddress + "&" & ActiveActionList(i).EmailOptions.EmailSupressIfNoRecords.ToString + "&" & ActiveActionList(i).EmailOptions.UseSSL.ToString + "&" & ActiveActionList(i).SaveOptions.FileFormat + "&" & ActiveActionList(i).SaveOptions.DestinationDirectory + "&" & ActiveActionList(i).SaveOptions.FileName + "&" & ActiveActionList(i).SaveOptions.SaveSupressIfNoRecords.ToString + "&" & ActiveActionList(i).PrintOptions.PrinterName + "&" & ActiveActionList(i).PrintOptions.PrintOrientation + "&" & ActiveActionList(i).PrintOptions.PrintSupressIfNoRecords.ToString + "&" & ActiveActionList(i).LoggingEnabled.ToString + "&" & ActiveActionList(i).LogDirectory + "&" & ActiveActionList(i).LogFileName)
        Next
        ' The parameter section is optional; passing Nothing writes only the action section.
        If Not ActiveParameterList Is Nothing Then
            sWriter.WriteLine("[Parameter List]")
            For i2 As Integer = 0 To ActiveParameterList.GetUpperBound(0)
                sWriter.WriteLine(ActiveParameterList(i2).actionID.ToString + "&" & ActiveParameterList(i2).ParameterName + "&" & ActiveParameterList(i2).ParameterPrompt + "&" & ActiveParameterList(i2).ParameterType + "&" & ActiveParameterList(i2).ParameterMultiple.ToString + "&" & ActiveParameterList(i2).Value)
            Next
        End If
        ' Closing the writer flushes the buffered lines into fs and also closes fs, so the
        ' following fs.Close has nothing left to do.
        sWriter.Close()
        fs.Close()
        Return True
    End Function

    ''' <summary>
    ''' Writes a solution file in two parts: an optional header line that says how the body is
    ''' protected, then one body line per action. Settings come only from element 0 of
    ''' ActiveSettingsList. Parameters and multi-database logins are attached to the action whose ID
    ''' equals their actionID. The body goes out encrypted with a fixed key, encrypted with the
    ''' solution password, or as plain text. The function returns True when it finishes.
    ''' </summary>
    Public Shared Function writeSolutionV1(ByVal ActiveActionList As Array, ByVal ActiveParameterList As Array, ByVal ActiveSettingsList As Array, ByVal ActiveMultiDBAuthList As Array, ByVal filePath As String) As Boolean
        ' Only the header line goes through sWriter into fs; everything else is collected in ms
        ' first, because the body may have to be encrypted as one block.
        Dim fs As New FileStream(filePath, FileMode.Create, FileAccess.Write)
        Dim sWriter As StreamWriter = New StreamWriter(fs)
        Dim ActionType As String

        'Write out to a temporary memory file until we need the password for encryption
        Dim initialCapacity As Byte
        ' initialCapacity is never assigned, so the stream starts with capacity 0 and grows as
        ' lines are written.
        Dim ms As New IO.MemoryStream(initialCapacity)
        Dim msWriter As StreamWriter = New StreamWriter(ms)
        fs.Position = 0


        ' The header is written only when the licensed version is not the free-version string;
        ' readSolution recognises exactly these two lines and skips them by their byte length.
        If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
            If Not ActiveSettingsList(0) Is Nothing Then
                ' Encrypted is checked before Password, the same precedence used when the
                ' encryption is chosen near the end of this function.
                If ActiveSettingsList(0).Encrypted = True Then
                    sWriter.WriteLine(";ENCRYPTED")
                ElseIf Not ActiveSettingsList(0).Password = "" Then
                    sWriter.WriteLine(";PASSWORD")
                End If
            End If
        End If
        ' The header must reach fs before the body is written to fs directly; without this flush
        ' it would stay in sWriter's buffer and land after the body when sWriter is closed.
        sWriter.Flush()

        ' ms is still empty at this point, so this reset does not change anything yet.
        ms.Position = 0
        If Not ActiveSettingsList(0) Is Nothing Then
            ' Exactly one workspace line is written: the first true flag wins, in the order
            ' details, large icons, small icons, and if none is set the line is
            ' WORKSPACE_MODE=FALSE. readSolutionV1_getSettings maps each key back onto its flag.
            If ActiveSettingsList(0).WorkspaceModeDetails = True Then
                msWriter.WriteLine(";WORKSPACE_MODEDETAILS=TRUE")
            ElseIf ActiveSettingsList(0).WorkspaceModeLargeIcons = True Then
                msWriter.WriteLine(";WORKSPACE_MODELARGEICONS=TRUE")
            ElseIf ActiveSettingsList(0).WorkspaceModeSmallIcons = True Then
                msWriter.WriteLine(";WORKSPACE_MODESMALLICONS=TRUE")
            Else
                msWriter.WriteLine(";WORKSPACE_MODE=FALSE")
            End If
        End If


        ' Each action becomes one line "ActionType[DisplayName]=FileName?key=value&key=value&…",
        ' for example "ViewReport[Sales]=C:\r.rpt?DiscardSavedData=True&". readSolutionV1 splits
        ' it back apart on '=', '[', '?' and '&', so a value is read back only up to its first '='
        ' or '&'.
        Dim settingLine As String = ""
        For i As Integer = 0 To ActiveActionList.GetUpperBound(0)
            ' Nothing slots produce no line at all, so they do not take up an ID when the file is
            ' read back.
            If Not ActiveActionList(i) Is Nothing Then
                ' The file type and action choose the line prefix. An unrecognised action falls
                ' back to the view prefix of its type, and any other file type becomes
                ' CustomAction whatever its action is. readSolutionV1 always reads CustomAction
                ' back as a View action with file type Custom.
                If ActiveActionList(i).FileType = "Crystal Report" Then
                    Select Case ActiveActionList(i).Action
                        Case "View"
                            ActionType = "ViewReport"
                        Case "E-mail"
                            ActionType = "EmailReport"
                        Case "Print"
                            ActionType = "PrintReport"
                        Case "Save"
                            ActionType = "SaveReport"
                        Case Else
                            ActionType = "ViewReport"
                    End Select
                ElseIf ActiveActionList(i).FileType = "Encrypted Report" Then
                    Select Case ActiveActionList(i).Action
                        Case "View"
                            ActionType = "ViewReportEnc"
                        Case "E-mail"
                            ActionType = "EmailReportEnc"
                        Case "Print"
                            ActionType = "PrintReportEnc"
                        Case "Save"
                            ActionType = "SaveReportEnc"
                        Case Else
                            ActionType = "ViewReportEnc"
                    End Select
                Else
                    ActionType = "CustomAction"
                End If
                ' DiscardSavedData is always the first key, and every key/value pair ends with
                ' '&'. The line therefore ends in '&', and the reader sees an empty last field
                ' that matches no key.
                settingLine = ActionType + "[" + ActiveActionList(i).DisplayName + "]=" + ActiveActionList(i).FileName + "?" + "DiscardSavedData=" + ActiveActionList(i).DiscardSavedData.ToString & "&"
                ' The four database keys are written only when login is on; on reading, the
                ' presence of dbserver, dbdb or dbuser turns login back on.
                If ActiveActionList(i).DatabaseLogin = True Then
                    settingLine += "dbserver=" + ActiveActionList(i).DatabaseServer + "&"
                    settingLine += "dbdb=" + ActiveActionList(i).DatabaseDB + "&"
                    settingLine += "dbuser=" + ActiveActionList(i).DatabaseUser + "&"
                    settingLine += "dbpass=" + ActiveActionList(i).DatabasePassword + "&"
                End If
                ' Only the option group that belongs to the action's own kind is written; the
                ' other groups take their defaults when the line is read back.
                Select Case ActiveActionList(i).Action
                    Case "View"
                        ' In the free version no viewer keys are written, and readSolutionV1 also
                        ' leaves viewer options at their constructor defaults there.
                        If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                            settingLine += "ViewerCloseButton=" + ActiveActionList(i).ViewerOptions.CloseButton.ToString & "&"
                            settingLine += "ViewerDefaultZoomLevel=" + ActiveActionList(i).ViewerOptions.DefaultZoomLevel.ToString & "&"
                            settingLine += "ViewerDrillDown=" + ActiveActionList(i).ViewerOptions.DrillDown.ToString & "&"
                            settingLine += "ViewerExportButton=" + ActiveActionList(i).ViewerOptions.ExportButton.ToString & "&"
                            settingLine += "ViewerGoToPageButton=" + ActiveActionList(i).ViewerOptions.GoToPageButton.ToString & "&"
                            settingLine += "ViewerGroupTree=" + ActiveActionList(i).ViewerOptions.GroupTree.ToString & "&"
                            settingLine += "ViewerNavigationControls=" + ActiveActionList(i).ViewerOptions.NavigationControls.ToString & "&"
                            settingLine += "ViewerPrintButton=" + ActiveActionList(i).ViewerOptions.PrintButton.ToString & "&"
                            settingLine += "ViewerRefreshButton=" + ActiveActionList(i).ViewerOptions.RefreshButton.ToString & "&"
                            settingLine += "ViewerSearchButton=" + ActiveActionList(i).ViewerOptions.SearchButton.ToString & "&"
                            settingLine += "ViewerZoomControl=" + ActiveActionList(i).ViewerOptions.ZoomControl.ToString & "&"
                            settingLine += "ViewerOpenAsPDF=" + ActiveActionList(i).ViewerOptions.OpenAsPDF.ToString & "&"
                            settingLine += "ViewerOpenAsXLS=" + ActiveActionList(i).ViewerOptions.OpenAsXLS.ToString & "&"
                            settingLine += "ViewerSendAsEmail=" + ActiveActionList(i).ViewerOptions.SendAsEmail.ToString & "&"
                            settingLine += "ViewerSendAsHTMLEmail=" + ActiveActionList(i).ViewerOptions.SendAsHTMLEmail.ToString & "&"
                            settingLine += "ViewerViewFullscreen=" + ActiveActionList(i).ViewerOptions.ViewFullscreen.ToString & "&"
                            settingLine += "ViewerTimedRefresh=" + ActiveActionList(i).ViewerOptions.TimedRefresh.ToString & "&"
                            settingLine += "ViewerTimedRefreshSpeed=" + ActiveActionList(i).ViewerOptions.TimedRefreshSpeed.ToString & "&"
                        End If
                    Case "E-mail"
                        settingLine += "recip=" + ActiveActionList(i).EmailOptions.Recipients + "&"
                        settingLine += "subj=" + ActiveActionList(i).EmailOptions.Subject + "&"
                        settingLine += "CC=" + ActiveActionList(i).EmailOptions.CC + "&"
                        settingLine += "BCC=" + ActiveActionList(i).EmailOptions.BCC + "&"
                        ' Each CR/LF in the body becomes the two characters '\' and 'n', so the
                        ' message stays on one line; readSolutionV1 turns them back into vbCrLf.
                        settingLine += "msg=" + ActiveActionList(i).EmailOptions.Body.ToString.Replace(vbCrLf, "\n") + "&"
                        ' The e-mail attachment format uses the same key "export" as the save
                        ' format below; the reader copies that one value into both option groups.
                        settingLine += "export=" + ActiveActionList(i).EmailOptions.AttachmentFormat + "&"
                        settingLine += "smtpserver=" + ActiveActionList(i).EmailOptions.SMTPServer + "&"
                        settingLine += "smtpport=" + ActiveActionList(i).EmailOptions.SMTPPort.ToString + "&"
                        settingLine += "smtpauthentication=" + ActiveActionList(i).EmailOptions.SMTPAuthentication.ToString + "&"
                        settingLine += "smtpuser=" + ActiveActionList(i).EmailOptions.SMTPUser + "&"
                        settingLine += "smtppassword=" + ActiveActionList(i).EmailOptions.SMTPPassword + "&"
                        settingLine += "fromaddress=" + ActiveActionList(i).EmailOptions.FromAddress + "&"
                        settingLine += "attachmentfilename=" + ActiveActionList(i).EmailOptions.AttachmentFileName + "&"
                        settingLine += "requestreadreceipt=" + ActiveActionList(i).EmailOptions.requestreadreceipt.ToString + "&"
                        ' pdfPassword also uses one key for e-mail and save, and the reader puts
                        ' the value into both groups.
                        settingLine += "pdfPassword=" + ActiveActionList(i).EmailOptions.pdfPassword + "&"
                        settingLine += "EmailSupressIfNoRecords=" + ActiveActionList(i).EmailOptions.EmailSupressIfNoRecords.ToString & "&"
                        settingLine += "UseSSL=" + ActiveActionList(i).EmailOptions.UseSSL.ToString & "&"
                    Case "Print"
                        settingLine += "printername=" + ActiveActionList(i).PrintOptions.PrinterName + "&"
                        settingLine += "printorientation=" + ActiveActionList(i).PrintOptions.PrintOrientation + "&"
                        settingLine += "PrintSupressIfNoRecords=" + ActiveActionList(i).PrintOptions.PrintSupressIfNoRecords.ToString & "&"
                    Case "Save"
                        ' The directory and file name are joined with '\' into one saveas value;
                        ' the reader splits them again at the last '\'.
                        settingLine += "saveas=" + ActiveActionList(i).SaveOptions.DestinationDirectory + "\" + ActiveActionList(i).SaveOptions.FileName + "&"
                        settingLine += "export=" + ActiveActionList(i).SaveOptions.FileFormat + "&"
                        settingLine += "pdfPassword=" + ActiveActionList(i).SaveOptions.pdfPassword + "&"
                        settingLine += "SaveSupressIfNoRecords=" + ActiveActionList(i).SaveOptions.SaveSupressIfNoRecords.ToString & "&"
                End Select
                ' The logfile key follows the same license check as the reader, which ignores it
                ' in the free version.
                If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                    If ActiveActionList(i).LoggingEnabled = True Then
                        settingLine += "logfile=" + ActiveActionList(i).LogDirectory + "\" + ActiveActionList(i).LogFileName + "&"
                    End If
                End If

                ' An empty list is marked by a Nothing element 0, which is exactly what the reader
                ' functions return when they find no entries.
                If Not ActiveParameterList(0) Is Nothing Then
                    For i2 As Integer = 0 To ActiveParameterList.GetUpperBound(0)
                        ' A parameter belongs to this action when its actionID equals the action's
                        ' ID; parameters with an empty value are left out, so they do not come
                        ' back on reload.
                        If ActiveParameterList(i2).actionID = ActiveActionList(i).ID And Not ActiveParameterList(i2).Value = "" Then
                            ' Example field: "param[Region]=West&", which
                            ' readSolutionV1_getParameters splits back into the name Region and
                            ' the value West.
                            settingLine += "param[" + ActiveParameterList(i2).ParameterName + "]=" + ActiveParameterList(i2).Value + "&"
                        End If
                    Next
                End If
                ' Whenever the login list is not empty, dbmulti is written for every action,
                ' including actions that have no login entries.
                If Not ActiveMultiDBAuthList(0) Is Nothing Then
                    settingLine += "dbmulti=" + ActiveActionList(i).DatabaseMulti.ToString & "&"
                    For i2 As Integer = 0 To ActiveMultiDBAuthList.GetUpperBound(0)
                        If Not ActiveMultiDBAuthList(i2) Is Nothing Then
                            ' Entries with an empty database name are skipped, as are Nothing
                            ' slots.
                            If ActiveMultiDBAuthList(i2).actionID = ActiveActionList(i).ID And Not ActiveMultiDBAuthList(i2).DatabaseName = "" Then
                                ' User and password are joined with '~', for example
                                ' "multidb[Sales]=u1~p1&"; readSolutionV1_getAuth splits the value
                                ' on '~'.
                                settingLine += "multidb[" + ActiveMultiDBAuthList(i2).DatabaseName + "]=" + ActiveMultiDBAuthList(i2).DatabaseUser + "~" + ActiveMultiDBAuthList(i2).DatabasePass + "&"
                            End If
                        End If
                    Next
                End If
                ' WriteLine ends each action with a line break, and every reader treats each line
                ' as one record.
                msWriter.WriteLine(settingLine)
            End If
        Next

        ' The flush makes ms hold every body byte before it is encrypted or copied.
        msWriter.Flush()

        ' Moves fs past the header line already written, so the body is appended after it.
        fs.Seek(0, SeekOrigin.End)

        ' Uses the same Encrypted-then-Password precedence as the header check at the top of this
        ' function.
        If Not ActiveSettingsList(0) Is Nothing Then
            If ActiveSettingsList(0).Encrypted = True Then
                ' The fixed key here is the same literal that readSolution passes to
                ' Crypt.DecryptSolution.
                Crypt.WriteSolutionEncrypted(ms, "SOLUTION_KEY_PLACEHOLDER", fs)
            ElseIf Not ActiveSettingsList(0).Password = "" Then
                Crypt.WriteSolutionEncrypted(ms, ActiveSettingsList(0).Password, fs)
            Else
                ' With no Encrypted flag and an empty password, the body bytes are copied
                ' unchanged.
                fileIO.writeSolutionPlaintext(ms, fs)
            End If
        Else
            fileIO.writeSolutionPlaintext(ms, fs)
        End If

        ' Closing msWriter also closes ms, and closing sWriter also closes fs, so the two Close
        ' calls that follow have no further effect.
        msWriter.Close()
        sWriter.Close()
        ms.Close()
        fs.Close()
        Return True
    End Function

    ''' <summary>
    ''' Copies the bytes written to ms into fs at fs's current position. GetBuffer returns the whole
    ''' internal buffer, which can be larger than the data, so the count is limited to ms.Length.
    ''' Resetting Position does not affect what GetBuffer returns.
    ''' </summary>
    Public Shared Function writeSolutionPlaintext(ByRef ms As IO.MemoryStream, ByRef fs As FileStream) As Boolean
        ms.Position = 0
        fs.Write(ms.GetBuffer, 0, ms.Length)
        Return True
    End Function

    ''' <summary>
    ''' Appends one CSV row of date, time, report path, user name and computer name to logFile. The
    ''' first time it also creates the folder and writes a header row. Every field is wrapped in
    ''' double quotes. Returns True; I/O errors surface as exceptions.
    ''' </summary>
    Public Shared Function writeLogFile(ByVal logFile As String, ByVal reportPath As String) As Boolean
        ' Date and time use the current culture's short formats, so rows written under different
        ' regional settings can differ in layout.
        Dim lineToWrite As String = """" + Date.Today.ToShortDateString + """,""" + Date.Now.ToShortTimeString + """,""" + reportPath + """,""" + systemFunctions.GetUserName + """,""" + Dns.GetHostName + """"
        Dim fi As New FileInfo(logFile)
        ' The folder is created first because StreamWriter cannot create a file in a missing
        ' directory.
        If Not Directory.Exists(fi.DirectoryName) Then
            Directory.CreateDirectory(fi.DirectoryName)
        End If
        ' The header row is written only when the file did not exist when fi was created.
        If fi.Exists Then
            ' The True argument opens the existing file in append mode.
            Dim sWriter As StreamWriter = New StreamWriter(logFile, True)
            sWriter.WriteLine(lineToWrite)
            sWriter.Flush()
            sWriter.Close()
        Else
            Dim sWriter As StreamWriter = New StreamWriter(logFile)
            sWriter.WriteLine("""Date"",""Time"",""File Name"",""User Name"",""Computer Name""")
            sWriter.WriteLine(lineToWrite)
            sWriter.Flush()
            sWriter.Close()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Parses the body text into actions, one per line that does not start with ';' and is at least
    ''' two characters long. Each action's ID is its position among those lines (0, 1, 2…), the same
    ''' count readSolutionV1_getParameters and readSolutionV1_getAuth use as actionID. Keys that are
    ''' missing keep the defaults set at the top of each pass. With no action lines it returns a
    ''' one-element array holding Nothing.
    ''' </summary>
    Public Shared Function readSolutionV1(ByVal ms As MemoryStream) As Array
        Dim sReader As StreamReader
        ' The reader is never closed, because closing it would also close ms, which readSolution
        ' passes on to the other readers.
        sReader = New StreamReader(ms)
        Dim inputLine As String
        ' The array starts with one empty slot and grows through ReDim Preserve as actions are
        ' found.
        Dim tempActionList(0) As actionList ' Empty temp action list
        Dim tempEmailOptions() As emailOptionList
        Dim tempSaveOptions() As saveOptionList
        Dim tempPrintOptions() As printOptionList
        Dim tempViewerOptions(0) As viewerOptionList

        tempEmailOptions = New emailOptionList(0) {}
        tempSaveOptions = New saveOptionList(0) {}
        tempPrintOptions = New printOptionList(0) {}

        Dim field As String
        Dim value As String
        Dim savePathParts As Array
        Dim logPathParts As Array

        '' Viewer Variables
        Dim ViewerNavigationControls As Boolean
        Dim ViewerGroupTree As Boolean
        Dim ViewerZoomControl As Boolean
        Dim ViewerCloseButton As Boolean
        Dim ViewerDrillDown As Boolean
        Dim ViewerExportButton As Boolean
        Dim ViewerGoToPageButton As Boolean
        Dim ViewerSearchButton As Boolean
        Dim ViewerPrintButton As Boolean
        Dim ViewerRefreshButton As Boolean
        Dim ViewerDefaultZoomLevel As Integer
        Dim ViewerOpenAsXLS As Boolean
        Dim ViewerOpenAsPDF As Boolean
        Dim ViewerSendAsEmail As Boolean
        Dim ViewerSendAsHTMLEmail As Boolean
        Dim ViewerViewFullscreen As Boolean
        Dim ViewerTimedRefresh As Boolean
        Dim ViewerTimedRefreshSpeed As Integer


        '' E-mail Variables
        Dim EmailRecipients As String
        Dim EmailAttachementFormat As String
        Dim EmailBody As String
        Dim EmailBCC As String
        Dim EmailCC As String
        Dim EmailSubject As String
        Dim EmailSupressIfNoRecords As Boolean
        Dim EmailSMTPServer As String
        Dim EmailSMTPPort As Integer
        Dim EmailSMTPAuthentication As Boolean
        Dim EmailSMTPUser As String
        Dim EmailSMTPPassword As String
        Dim EmailFromAddress As String
        Dim EmailAttachmentFileName As String
        Dim UseSSL As Boolean

        '' Print Variables
        Dim PrintPrinterName As String
        Dim PrintOrientation As String
        Dim PrintSupressIfNoRecords As Boolean

        '' Save Variables
        Dim SaveDestDir As String
        Dim SaveFileFormat As String
        Dim SaveFileName As String
        Dim SaveSupressIfNoRecords As Boolean

        '' Logging Variables
        Dim LoggingEnabled As Boolean
        Dim LogDirectory As String
        Dim LogFileName As String

        '' Action Variables
        Dim actionAction As String
        Dim actionDisplayName As String
        Dim actionFileName As String
        Dim actionFileType As String
        Dim actionDatabaseLogin As Boolean
        Dim actionDatabaseServer As String
        Dim actionDatabaseDB As String
        Dim actionDatabasePassword As String
        Dim actionDatabaseUser As String
        Dim actionDatabaseMulti As Boolean
        Dim actionParameters As Boolean
        Dim actionDiscardSavedData As Boolean
        Dim PDFPassword As String
        Dim RequestReadReceipt As String


        Dim i As Integer
        Dim actionIndex As Integer = 0

        ' The shared stream may have been left at its end by an earlier write or reader, so it is
        ' rewound. A new StreamReader per call also means no stale buffered text.
        sReader.BaseStream.Seek(0, SeekOrigin.Begin)


        While (sReader.Peek > -1)
            '' Load defaults

            actionAction = "View"
            actionFileType = "Crystal Report"
            EmailAttachementFormat = "Adobe Acrobat (PDF)"
            EmailBody = ""
            EmailRecipients = ""
            EmailCC = ""
            EmailBCC = ""
            EmailSubject = ""
            EmailSupressIfNoRecords = True
            SaveDestDir = ""
            SaveFileName = ""
            SaveFileFormat = "Adobe Acrobat (PDF)"
            SaveSupressIfNoRecords = True
            PrintPrinterName = ""
            PrintOrientation = ""
            PrintSupressIfNoRecords = True
            ViewerNavigationControls = True
            ViewerGroupTree = True
            ViewerZoomControl = True
            ViewerCloseButton = True
            ViewerDrillDown = True
            ViewerExportButton = True
            ViewerGoToPageButton = True
            ViewerSearchButton = True
            ViewerPrintButton = True
            ViewerRefreshButton = True
            ViewerDefaultZoomLevel = 1
            ViewerOpenAsXLS = True
            ViewerOpenAsPDF = True
            ViewerSendAsEmail = True
            ViewerSendAsHTMLEmail = True
            actionParameters = False
            actionDiscardSavedData = True
            actionDatabaseLogin = False
            actionDisplayName = ""
            actionDatabaseServer = ""
            actionDatabaseDB = ""
            actionDatabasePassword = ""
            actionDatabaseUser = ""
            actionDatabaseMulti = False
            EmailSMTPServer = ""
            EmailSMTPPort = 25
            EmailSMTPAuthentication = False
            EmailSMTPUser = ""
            EmailSMTPPassword = ""
            EmailFromAddress = ""
            EmailAttachmentFileName = ""
            LoggingEnabled = False
            LogDirectory = ""
            LogFileName = ""
            UseSSL = False
            ' RequestReadReceipt is a String, so this stores "False", which Boolean.Parse accepts
            ' later when the key is absent.
            RequestReadReceipt = False
            ViewerViewFullscreen = False
            ViewerTimedRefresh = False
            ViewerTimedRefreshSpeed = 0

            PDFPassword = String.Empty

            inputLine = sReader.ReadLine

            ' VB's And evaluates every operand, so this relies on ReadLine returning text whenever
            ' Peek has just found a character.
            If Not inputLine Is Nothing And Not Trim(inputLine) = "" And inputLine.Length > 1 Then
                ' Lines starting with ';' hold settings and are read by readSolutionV1_getSettings
                ' instead.
                If Not inputLine.StartsWith(";") Then
                    '  Load action details

                    If inputLine.Split("=")(0).IndexOf("[") > 0 Then
                        actionDisplayName = inputLine.Split("=")(0).Split("[")(1).Trim(New Char() {"]"c}) ' Get the action's display name
                    End If


                    ' The file name is the text between the first '=' and the first '?'.
                    actionFileName = inputLine.Split("=")(1).Split("?")(0)


                    '  Load action type details

                    Select Case inputLine.Split("=")(0).Split("[")(0)
                        Case "ViewReport"
                            actionAction = "View"
                            actionFileType = "Crystal Report"

                        Case "EmailReport"
                            actionAction = "E-mail"
                            actionFileType = "Crystal Report"
                        Case "SaveReport"
                            actionAction = "Save"
                            actionFileType = "Crystal Report"
                        Case "PrintReport"
                            actionAction = "Print"
                            actionFileType = "Crystal Report"
                        Case "ViewReportEnc"
                            actionAction = "View"
                            actionFileType = "Encrypted Report"
                        Case "EmailReportEnc"
                            actionAction = "E-mail"
                            actionFileType = "Encrypted Report"
                        Case "SaveReportEnc"
                            actionAction = "Save"
                            actionFileType = "Encrypted Report"
                        Case "PrintReportEnc"
                            actionAction = "Print"
                            actionFileType = "Encrypted Report"
                        ' A custom action always comes back as View with file type Custom,
                        ' whatever action it was saved with.
                        Case "CustomAction"
                            actionAction = "View"
                            actionFileType = "Custom"
                    End Select



                    '  Load action parameter details

                    For i = 0 To inputLine.Split("?")(1).Split("&").GetUpperBound(0)
                        field = inputLine.Split("?")(1).Split("&")(i).Split("=")(0)
                        Select Case field
                            Case "dbserver"
                                actionDatabaseServer = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                                ' Any of dbserver, dbdb or dbuser turns database login on; dbpass
                                ' alone does not.
                                actionDatabaseLogin = True
                            Case "dbdb"
                                actionDatabaseDB = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                                actionDatabaseLogin = True
                            Case "dbuser"
                                actionDatabaseUser = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                                actionDatabaseLogin = True
                            Case "dbpass"
                                actionDatabasePassword = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                            Case "dbmulti"
                                actionDatabaseMulti = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerCloseButton"
                                ViewerCloseButton = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerDefaultZoomLevel"
                                ViewerDefaultZoomLevel = CInt(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                                ' A stored zoom level of 0 becomes 1, the same value used when the
                                ' key is missing.
                                If ViewerDefaultZoomLevel = 0 Then ViewerDefaultZoomLevel = 1
                            Case "ViewerDrillDown"
                                ViewerDrillDown = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerExportButton"
                                ViewerExportButton = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerGroupTree"
                                ViewerGroupTree = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerGoToPageButton"
                                ViewerGoToPageButton = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerNavigationControls"
                                ViewerNavigationControls = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerPrintButton"
                                ViewerPrintButton = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerRefreshButton"
                                ViewerRefreshButton = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerSearchButton"
                                ViewerSearchButton = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerZoomControl"
                                ViewerZoomControl = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerOpenAsPDF"
                                ViewerOpenAsPDF = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerOpenAsXLS"
                                ViewerOpenAsXLS = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerSendAsEmail"
                                ViewerSendAsEmail = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerSendAsHTMLEmail"
                                ViewerSendAsHTMLEmail = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerViewFullscreen"
                                ViewerViewFullscreen = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerTimedRefresh"
                                ViewerTimedRefresh = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "ViewerTimedRefreshSpeed"
                                ViewerTimedRefreshSpeed = CInt(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "recip"
                                EmailRecipients = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                            Case "subj"
                                EmailSubject = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                            Case "CC"
                                EmailCC = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                            Case "BCC"
                                EmailBCC = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                            Case "EmailSupressIfNoRecords"
                                EmailSupressIfNoRecords = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "UseSSL"
                                UseSSL = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            ' One "export" key fills both the e-mail attachment format and the
                            ' save format, mirroring the writer.
                            Case "export"
                                EmailAttachementFormat = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                                SaveFileFormat = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                            Case "msg"
                                ' Reverses the writer's replacement, turning each literal "\n"
                                ' back into CR/LF.
                                EmailBody = inputLine.Split("?")(1).Split("&")(i).Split("=")(1).Replace("\n", vbCrLf)
                            Case "smtpserver"
                                EmailSMTPServer = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                            Case "smtpport"
                                EmailSMTPPort = CInt(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "smtpauthentication"
                                EmailSMTPAuthentication = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "smtpuser"
                                EmailSMTPUser = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                            Case "smtppassword"
                                EmailSMTPPassword = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                            Case "fromaddress"
                                EmailFromAddress = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                            Case "attachmentfilename"
                                EmailAttachmentFileName = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                            Case "DiscardSavedData"
                                actionDiscardSavedData = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            ' Splits at the last '\'. "C:\out\r.pdf" (12 characters) gives the
                            ' file name "r.pdf" (5); the first 7 characters "C:\out\" with the
                            ' trailing '\' trimmed give "C:\out".
                            Case "saveas"
                                value = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                                savePathParts = value.Split("\")
                                SaveFileName = savePathParts(savePathParts.Length - 1)
                                SaveDestDir = value.Substring(0, value.Length - SaveFileName.Length).TrimEnd(CChar("\"))
                            Case "SaveSupressIfNoRecords"
                                SaveSupressIfNoRecords = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "printername"
                                PrintPrinterName = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                            Case "printorientation"
                                PrintOrientation = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                            Case "PrintSupressIfNoRecords"
                                PrintSupressIfNoRecords = CBool(inputLine.Split("?")(1).Split("&")(i).Split("=")(1))
                            Case "logfile"
                                ' In the free version the logfile key is ignored and logging stays
                                ' off.
                                If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                                    LoggingEnabled = True
                                    value = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                                    logPathParts = value.Split("\")
                                    LogFileName = logPathParts(logPathParts.Length - 1)
                                    LogDirectory = value.Substring(0, value.Length - LogFileName.Length).TrimEnd(CChar("\"))
                                End If
                            Case "pdfPassword"
                                PDFPassword = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                            Case "requestreadreceipt"
                                RequestReadReceipt = inputLine.Split("?")(1).Split("&")(i).Split("=")(1)
                            Case Else
                                ' Any other key containing "param" only marks that the action has
                                ' parameters; the values are collected separately by
                                ' readSolutionV1_getParameters.
                                If inputLine.Split("?")(1).Split("&")(i).Split("=")(0).IndexOf("param") <> -1 Then
                                    actionParameters = True
                                End If
                        End Select
                    Next

                    ' Fresh option objects are built for every action line from constructor
                    ' defaults; the blocks below then overwrite their properties with the parsed
                    ' values.
                    tempViewerOptions(0) = New viewerOptionList(True, True, True, True, True, True, True, True, True, True, 1, True, True, True, True, False, False, 0)

                    tempEmailOptions(0) = New emailOptionList("", "", "", "", "", "", "", "", 25, False, "", "", "", False, "", True, False)
                    tempSaveOptions(0) = New saveOptionList("", "", "", "", True)
                    tempPrintOptions(0) = New printOptionList("", "Portrait", True)

                    '  Redim temp action list dynamic array
                    '------------------------------------------
                    ReDim Preserve tempActionList(actionIndex)

                    ' ReDim Preserve has just grown the array to actionIndex+1 slots, keeping
                    ' earlier actions, and the new slot gets a default action that is filled in
                    ' below.
                    tempActionList(actionIndex) = New actionList(0, "", "", "", True, False, "", "", "", "", False, False, "", tempViewerOptions(0), tempEmailOptions(0), tempSaveOptions(0), tempPrintOptions(0), False, "", "")


                    ' Populate Viewer Options Properties
                    '------------------------------------------
                    If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                        ' Parsed viewer settings are applied only outside the free version;
                        ' otherwise the constructor values stay, whatever the file contains.
                        With tempViewerOptions(0)
                            .CloseButton = ViewerCloseButton
                            .DefaultZoomLevel = ViewerDefaultZoomLevel
                            .DrillDown = ViewerDrillDown
                            .ExportButton = ViewerExportButton
                            .GoToPageButton = ViewerGoToPageButton
                            .GroupTree = ViewerGroupTree
                            .NavigationControls = ViewerNavigationControls
                            .PrintButton = ViewerPrintButton
                            .RefreshButton = ViewerRefreshButton
                            .SearchButton = ViewerSearchButton
                            .ZoomControl = ViewerZoomControl
                            .OpenAsPDF = ViewerOpenAsPDF
                            .OpenAsXLS = ViewerOpenAsXLS
                            .SendAsEmail = ViewerSendAsEmail
                            .SendAsHTMLEmail = ViewerSendAsHTMLEmail
                            .ViewFullscreen = ViewerViewFullscreen
                            .TimedRefresh = ViewerTimedRefresh
                            .TimedRefreshSpeed = ViewerTimedRefreshSpeed
                        End With
                    End If

                    ' Populate E-mail Options Properties
                    '------------------------------------------
                    With tempEmailOptions(0)
                        .AttachmentFormat = EmailAttachementFormat
                        .Body = EmailBody
                        .Recipients = EmailRecipients
                        .Subject = EmailSubject
                        .CC = EmailCC
                        .BCC = EmailBCC
                        .SMTPServer = EmailSMTPServer
                        .SMTPPort = EmailSMTPPort
                        .SMTPAuthentication = EmailSMTPAuthentication
                        .SMTPUser = EmailSMTPUser
                        .SMTPPassword = EmailSMTPPassword
                        .FromAddress = EmailFromAddress
                        .AttachmentFileName = EmailAttachmentFileName
                        ' Boolean.Parse accepts "True" or "False" in any case; any other text
                        ' stored under requestreadreceipt throws here.
                        .RequestReadReceipt = Boolean.Parse(RequestReadReceipt)
                        .pdfPassword = PDFPassword
                        .EmailSupressIfNoRecords = EmailSupressIfNoRecords
                        .UseSSL = UseSSL
                    End With

                    ' Populate Save Options Properties
                    '------------------------------------------
                    With tempSaveOptions(0)
                        .DestinationDirectory = SaveDestDir
                        .FileFormat = SaveFileFormat
                        .FileName = SaveFileName
                        ' The single pdfPassword value feeds both the e-mail and the save options,
                        ' matching the writer's shared key.
                        .pdfPassword = PDFPassword
                        .SaveSupressIfNoRecords = SaveSupressIfNoRecords
                    End With

                    ' Populate Print Options Properties
                    '------------------------------------------
                    With tempPrintOptions(0)
                        .PrinterName = PrintPrinterName
                        .PrintOrientation = PrintOrientation
                        .PrintSupressIfNoRecords = PrintSupressIfNoRecords
                    End With

                    ' Populate properties
                    '------------------------------------------
                    With tempActionList(actionIndex)
                        ' The ID is the action's position among the action lines, which is the
                        ' number the parameter and login readers store as actionID.
                        .ID = actionIndex
                        .Action = actionAction
                        .DatabaseLogin = actionDatabaseLogin
                        .DatabaseServer = actionDatabaseServer
                        .DatabaseDB = actionDatabaseDB
                        .DatabasePassword = actionDatabasePassword
                        .DatabaseUser = actionDatabaseUser
                        .DatabaseMulti = actionDatabaseMulti
                        .DisplayName = actionDisplayName
                        .FileName = actionFileName
                        .FileType = actionFileType
                        .DiscardSavedData = actionDiscardSavedData
                        .ParametersSpecified = actionParameters
                        .ViewerOptions = tempViewerOptions(0)
                        .EmailOptions = tempEmailOptions(0)
                        .SaveOptions = tempSaveOptions(0)
                        .PrintOptions = tempPrintOptions(0)
                        .LoggingEnabled = LoggingEnabled
                        .LogDirectory = LogDirectory
                        .LogFileName = LogFileName
                    End With
                    ' Only lines that pass the same length and ';' checks as in the other readers
                    ' advance the index, which keeps the IDs aligned across all three.
                    actionIndex = actionIndex + 1
                End If
                '  End loading action details
            End If
            '  End ReadLine If statement
        End While

        ' If the stream had no action lines, this is still the initial one-slot array holding
        ' Nothing.
        readSolutionV1 = tempActionList
    End Function

    ''' <summary>
    ''' Collects every "param[Name]=Value" field from the action lines into parameterList entries.
    ''' The actionID of each entry is the line's position among the action lines. If the stream
    ''' holds no parameters, the result is a one-element array holding Nothing, which
    ''' writeSolutionV1 treats as an empty list.
    ''' </summary>
    Public Shared Function readSolutionV1_getParameters(ByVal ms As MemoryStream) As Array
        Dim sReader As StreamReader
        Dim inputLine As String
        Dim j As Integer
        Dim tempParam(0) As parameterList
        Dim paramPointer As String
        Dim paramPointerFrom As Integer
        Dim paramPointerTo As Integer

        Dim actCounter As Integer = 0
        Dim paramCounter As Integer = 0


        sReader = New StreamReader(ms)
        ' Rewinds the shared stream, because earlier readers have left it at or near its end.
        sReader.BaseStream.Seek(0, SeekOrigin.Begin)


        While (sReader.Peek > -1)
            inputLine = sReader.ReadLine
            '' If you have some parameters of text then process them                
            If Not inputLine Is Nothing And Not Trim(inputLine) = "" And inputLine.Length > 1 Then
                If Not inputLine.StartsWith(";") Then
                    '' for the first sub-action how many parameters we have?
                    For j = 0 To inputLine.Split("?")(1).Split("&").GetUpperBound(0)
                        '' scan through the item until we find a parameter list
                        If inputLine.Split("?")(1).Split("&")(j).Split("=")(0).StartsWith("param") Then
                            ' if you find reset the pointer for the start of the parameter value
                            paramPointerFrom = inputLine.Split("?")(1).Split("&")(j).Split("=")(0).IndexOf("[")
                            ' if you find the reset the pointer for the end of the parameter value
                            paramPointerTo = inputLine.Split("?")(1).Split("&")(j).Split("=")(0).IndexOf("]")
                            ' parameterpointer holds the value of the parameter name
                            paramPointer = inputLine.Split("?")(1).Split("&")(j).Split("=")(0).Substring(paramPointerFrom + 1, paramPointerTo - paramPointerFrom - 1)

                            '  Redim temp action list dynamic array
                            '------------------------------------------
                            ReDim Preserve tempParam(paramCounter)

                            ' The name is cut from between the brackets. For "param[Region]", '['
                            ' is at 5 and ']' at 12, so Substring(6, 6) gives "Region". The value
                            ' is the text after the first '='. The other constructor arguments are
                            ' fixed values because the line does not carry them.
                            tempParam(paramCounter) = New parameterList(actCounter, paramPointer, "UNDEFINED", "0", False, inputLine.Split("?")(1).Split("&")(j).Split("=")(1))
                            paramCounter = paramCounter + 1
                        End If
                    Next

                    ' Counts every action line, including lines with no parameters, so actCounter
                    ' always equals that line's action ID in readSolutionV1.
                    actCounter = actCounter + 1

                End If
            End If
        End While


        ' The array grows by ReDim Preserve; earlier entries are kept in the order they were
        ' found.
        Return tempParam
    End Function

    ''' <summary>
    ''' Applies ';KEY=VALUE' lines to element 0 of TempSettingsList, changing that object in place
    ''' and returning the same array. The header line is already stripped by readSolution; any other
    ''' ';' key, and every action line, is ignored here.
    ''' </summary>
    Public Shared Function readSolutionV1_getSettings(ByRef ms As MemoryStream, ByRef TempSettingsList As Array) As Array
        Dim sReader As New StreamReader(ms)
        Dim settingLine As String
        Dim settingProp As String

        ' Rewinds the shared stream before scanning, like the other readers.
        sReader.BaseStream.Seek(0, SeekOrigin.Begin)

        While sReader.Peek() > -1
            settingLine = sReader.ReadLine

            ' ReadLine returns "" for a blank line, which simply fails this test.
            If settingLine.StartsWith(";") Then
                ' Drops the leading ';' from the key: ";WORKSPACE_MODELARGEICONS=TRUE" gives
                ' "WORKSPACE_MODELARGEICONS".
                settingProp = settingLine.Split("=")(0).Substring(1, settingLine.Split("=")(0).Length - 1)
                Select Case settingProp
                    ' The writer emits WORKSPACE_MODE=FALSE when no mode is set, and that FALSE is
                    ' stored in the details flag, switching it off.
                    Case "WORKSPACE_MODE"
                        If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                            ' The text "TRUE" or "FALSE" is converted to the property's type at
                            ' assignment through late binding.
                            TempSettingsList(0).workspaceModeDetails = settingLine.Split("=")(1)
                        End If
                    Case "WORKSPACE_MODEDETAILS"
                        If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                            TempSettingsList(0).workspaceModeDetails = settingLine.Split("=")(1)
                        End If
                    Case "WORKSPACE_MODELARGEICONS"
                        If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                            TempSettingsList(0).workspaceModeLargeIcons = settingLine.Split("=")(1)
                        End If
                    Case "WORKSPACE_MODESMALLICONS"
                        If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                            TempSettingsList(0).workspaceModeSmallIcons = settingLine.Split("=")(1)
                        End If
                End Select
            End If
        End While

        ' Returns the same array it was given, now holding the workspace flags read from the file.
        Return TempSettingsList
    End Function

    ''' <summary>
    ''' Collects every "multidb[Database]=user~password" field into MultiDbAuthentication entries,
    ''' keyed by the action line's position. In the free version the stream is not read at all. With
    ''' no entries, or in the free version, it returns a one-element array holding Nothing.
    ''' </summary>
    Public Shared Function readSolutionV1_getAuth(ByVal ms As MemoryStream) As Array

        Dim i As Integer
        Dim j As Integer
        Dim sReader As StreamReader
        Dim inputLine As String
        Dim tempMultiDBAuth(0) As MultiDbAuthentication
        Dim authPointer As String
        Dim authPointerFrom As Integer
        Dim authPointerTo As Integer

        If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
            sReader = New StreamReader(ms)
            ' i counts the collected entries and sizes the array, while authCounter counts action
            ' lines and becomes each entry's action number.
            i = 0

            Dim authCounter As Integer = 0

            ' Rewinds the shared stream before scanning, like the other readers.
            sReader.BaseStream.Seek(0, SeekOrigin.Begin)

            While (sReader.Peek > -1)
                inputLine = sReader.ReadLine

                '' If you have some parameters of text then process them                
                If Not inputLine Is Nothing And Not Trim(inputLine) = "" And inputLine.Length > 1 Then
                    If Not inputLine.StartsWith(";") Then
                        '' for the first sub-action how many parameters we have?
                        For j = 0 To inputLine.Split("?")(1).Split("&").GetUpperBound(0)
                            '' scan through the item until we find a parameter list

                            If inputLine.Split("?")(1).Split("&")(j).Split("=")(0).StartsWith("multidb") Then
                                ' if you find reset the pointer for the start of the parameter value
                                authPointerFrom = inputLine.Split("?")(1).Split("&")(j).Split("=")(0).IndexOf("[")
                                ' if you find the reset the pointer for the end of the parameter value
                                authPointerTo = inputLine.Split("?")(1).Split("&")(j).Split("=")(0).IndexOf("]")
                                ' parameterpointer holds the value of the parameter name
                                authPointer = inputLine.Split("?")(1).Split("&")(j).Split("=")(0).Substring(authPointerFrom + 1, authPointerTo - authPointerFrom - 1)

                                '  Redim temp action list dynamic array
                                '------------------------------------------
                                ReDim Preserve tempMultiDBAuth(i)

                                ' For "multidb[Sales]=u1~p1", '[' is at 7 and ']' at 13, so
                                ' Substring(8, 5) gives "Sales". The value is split on '~' into
                                ' user "u1" and password "p1".
                                tempMultiDBAuth(i) = New MultiDbAuthentication(authCounter, authPointer, inputLine.Split("?")(1).Split("&")(j).Split("=")(1).Split("~")(0), inputLine.Split("?")(1).Split("&")(j).Split("=")(1).Split("~")(1))
                                i = i + 1
                            End If
                        Next
                        ' Advances once per action line, with or without login entries, to stay
                        ' equal to readSolutionV1's action ID for that line.
                        authCounter = authCounter + 1
                    End If
                End If
            End While
        End If

        Return tempMultiDBAuth
    End Function


    ''' <summary>
    ''' Loads a solution file. It reads the header line, cuts it off the raw bytes, and decrypts the
    ''' body when the header asks for it. It then fills the four ByRef outputs by running each
    ''' reader over the same stream. It returns True; a missing file or a decryption error surfaces
    ''' as an exception.
    ''' </summary>
    Public Shared Function readSolution(ByVal filePath As String, ByRef actList As Array, ByRef parmList As Array, ByRef setList As Array, ByRef authList As Array) As Boolean

        ' The settings start with every flag off and an empty password; the header may set
        ' Encrypted or Password, and readSolutionV1_getSettings fills the workspace flags.
        Dim tempSettings(0) As settingsList
        tempSettings(0) = New settingsList(False, False, False, False, False, "")


        Dim solutionFile As New FileStream(filePath, FileMode.Open, FileAccess.Read)

        Dim isEncrypted As String
        ' Sized for the whole file and shrunk below when a header is present; an empty file gives
        ' a zero-length buffer and skips the header check.
        Dim bytesRead(solutionFile.Length - 1) As Byte


        Dim sReader As StreamReader

        sReader = New StreamReader(solutionFile)

        '' now detect type of file

        '' get the file encryption details
        If sReader.Peek > -1 Then
            ' StreamReader reads ahead into its buffer, so the file position after this call is
            ' not the end of the line, which is why each case sets Position explicitly.
            isEncrypted = sReader.ReadLine
            Select Case isEncrypted
                Case ";ENCRYPTED"
                    ' ";ENCRYPTED" plus CR/LF is 12 bytes, so the body starts at offset 12. ReDim
                    ' to upper bound Length-13 gives Length-12 slots: a 112-byte file yields a
                    ' 100-byte body.
                    ReDim Preserve bytesRead(solutionFile.Length - 13)
                    solutionFile.Position = 12
                    solutionFile.Read(bytesRead, 0, solutionFile.Length - 12)
                    If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                        tempSettings(0).Encrypted = True
                    End If
                Case ";PASSWORD"
                    ' ";PASSWORD" plus CR/LF is 11 bytes, so the body starts at offset 11 and
                    ' fills Length-11 slots.
                    ReDim Preserve bytesRead(solutionFile.Length - 12)
                    solutionFile.Position = 11
                    solutionFile.Read(bytesRead, 0, solutionFile.Length - 11)
                    If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                        ' The password comes from Crypt.GetPassword(False) and is used below to
                        ' decrypt the body; in the free version it stays empty, and the stripped
                        ' bytes are parsed as text.
                        tempSettings(0).Password = Crypt.GetPassword(False)
                    End If
                Case Else
                    ' With no recognised header, the whole file is the body.
                    solutionFile.Position = 0
                    solutionFile.Read(bytesRead, 0, solutionFile.Length)
            End Select
        End If

        ' The bytes are copied into memory and the file is closed at once, so it is not held open
        ' while the text is parsed.
        Dim ms As New IO.MemoryStream(bytesRead.Length)
        ms.Write(bytesRead, 0, bytesRead.Length)
        solutionFile.Close()

        '' Save stream to an active memorystream


        If tempSettings(0).Encrypted Then
            ' The Encrypted case decrypts with the same fixed key writeSolutionV1 uses; the new
            ' MemoryStream is replaced by the stream that DecryptSolution returns.
            Dim ms2 As New IO.MemoryStream
            ms2 = Crypt.DecryptSolution(ms, "SOLUTION_KEY_PLACEHOLDER")
            ' Settings, actions, parameters and logins are read in turn; each reader rewinds the
            ' stream itself, so they can share ms2.
            setList = readSolutionV1_getSettings(ms2, tempSettings)
            actList = readSolutionV1(ms2)
            parmList = readSolutionV1_getParameters(ms2)
            authList = readSolutionV1_getAuth(ms2)
            ms2.Close()
        ElseIf Not tempSettings(0).Password = "" Then
            Dim ms2 As New IO.MemoryStream
            ms2 = Crypt.DecryptSolution(ms, tempSettings(0).Password)
            setList = readSolutionV1_getSettings(ms2, tempSettings)
            actList = readSolutionV1(ms2)
            parmList = readSolutionV1_getParameters(ms2)
            authList = readSolutionV1_getAuth(ms2)
            ms2.Close()

        Else
            ' In the plain-text path ms sits at its end after Write, and each reader seeks back to
            ' the start before parsing.
            setList = readSolutionV1_getSettings(ms, tempSettings)
            actList = readSolutionV1(ms)
            parmList = readSolutionV1_getParameters(ms)
            authList = readSolutionV1_getAuth(ms)
        End If
        ' The outputs are already assigned, so the local settings array is dropped before the
        ' stream is closed.
        tempSettings = Nothing

        ms.Close()

        Return True
    End Function

    ''' <summary>
    ''' Returns the Setting column of the first row of the table named ExportFormatType in
    ''' Formats.xml, which sits next to the executing assembly. DefaultValue is returned in the free
    ''' version, when the table has no rows, and when reading the file or looking up the table or
    ''' column throws. If the license check itself throws, the result stays the empty string.
    ''' </summary>
    Public Shared Function readFormatsConfigFile(ByVal ExportFormatType As String, ByVal Setting As String, ByVal DefaultValue As String) As String

        Dim result As String = ""

        Try
            If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                Dim readFormats As New System.Data.DataSet
                Try
                    readFormats.ReadXml(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\Formats.xml")

                    ' An unknown table name gives Nothing, so Rows throws, and the inner Catch
                    ' returns DefaultValue.
                    If readFormats.Tables(ExportFormatType).Rows.Count > 0 Then
                        result = readFormats.Tables(ExportFormatType).Rows(0)(Setting).ToString
                    Else
                        result = DefaultValue
                    End If

                Catch ex As Exception
                    result = DefaultValue
                End Try
            Else
                result = DefaultValue
            End If
        Catch ex As Exception

        End Try


        Return result
    End Function

    ''' <summary>
    ''' Runs stringReplace over a fixed set of text fields of every non-Nothing action, changing
    ''' those objects in place and returning the same array. In the free version the array comes
    ''' back untouched.
    ''' </summary>
    Public Shared Function replaceVariables(ByVal ActiveActionList As Array, ByVal replacements As String)
        If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
            For j As Integer = 0 To ActiveActionList.GetUpperBound(0)
                If Not ActiveActionList(j) Is Nothing Then
                    ActiveActionList(j).DisplayName = stringReplace(ActiveActionList(j).DisplayName, replacements)
                    ActiveActionList(j).DatabasePassword = stringReplace(ActiveActionList(j).DatabasePassword, replacements)
                    ActiveActionList(j).DatabaseUser = stringReplace(ActiveActionList(j).DatabaseUser, replacements)
                    ActiveActionList(j).FileName = stringReplace(ActiveActionList(j).FileName, replacements)
                    ActiveActionList(j).LogDirectory = stringReplace(ActiveActionList(j).LogDirectory, replacements)
                    ActiveActionList(j).LogFileName = stringReplace(ActiveActionList(j).LogFileName, replacements)
                    ActiveActionList(j).EmailOptions.Body = stringReplace(ActiveActionList(j).EmailOptions.Body, replacements)
                    ActiveActionList(j).EmailOptions.FromAddress = stringReplace(ActiveActionList(j).EmailOptions.FromAddress, replacements)
                    ActiveActionList(j).EmailOptions.Recipients = stringReplace(ActiveActionList(j).EmailOptions.Recipients, replacements)
                    ActiveActionList(j).EmailOptions.SMTPPassword = stringReplace(ActiveActionList(j).EmailOptions.SMTPPassword, replacements)
                    ' SMTPPort is numeric, so it is converted to text for stringReplace and back
                    ' again on assignment; a substitution that produces non-numeric text throws
                    ' here.
                    ActiveActionList(j).EmailOptions.SMTPPort = stringReplace(ActiveActionList(j).EmailOptions.SMTPPort, replacements)
                    ActiveActionList(j).EmailOptions.SMTPServer = stringReplace(ActiveActionList(j).EmailOptions.SMTPServer, replacements)
                    ActiveActionList(j).EmailOptions.SMTPUser = stringReplace(ActiveActionList(j).EmailOptions.SMTPUser, replacements)
                    ActiveActionList(j).EmailOptions.Subject = stringReplace(ActiveActionList(j).EmailOptions.Subject, replacements)
                    ActiveActionList(j).EmailOptions.AttachmentFileName = stringReplace(ActiveActionList(j).EmailOptions.AttachmentFileName, replacements)
                    ActiveActionList(j).SaveOptions.DestinationDirectory = stringReplace(ActiveActionList(j).SaveOptions.DestinationDirectory, replacements)
                    ActiveActionList(j).SaveOptions.FileName = stringReplace(ActiveActionList(j).SaveOptions.FileName, replacements)
                    ActiveActionList(j).SaveOptions.FileName = stringReplace(ActiveActionList(j).SaveOptions.FileName, replacements)
                    ActiveActionList(j).PrintOptions.PrinterName = stringReplace(ActiveActionList(j).PrintOptions.PrinterName, replacements)
                End If

            Next

        End If
        Return ActiveActionList
    End Function
    ''' <summary>
    ''' Runs stringReplace over the Value of every non-Nothing parameter in place and returns the
    ''' same array; in the free version nothing changes.
    ''' </summary>
    Public Shared Function replaceVariables_Parameters(ByVal ActiveParameterList As Array, ByVal replacements As String)
        If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
            For i As Integer = 0 To ActiveParameterList.GetUpperBound(0)
                If Not ActiveParameterList(i) Is Nothing Then
                    ActiveParameterList(i).Value = stringReplace(ActiveParameterList(i).Value, replacements)
                End If
            Next
        End If
        Return ActiveParameterList
    End Function

    ''' <summary>
    ''' Works in one of two modes. If the text contains "%{", each "%{expression}%" is replaced by
    ''' the result of Evaluator.Evaluate and nothing else is substituted. Otherwise the built-in
    ''' %TOKEN% variables are replaced first, then the caller's name=value pairs.
    ''' </summary>
    Public Shared Function stringReplace(ByVal inputString As String, ByVal replacements As String)

        If inputString.Contains("%{") Then
            Dim evaluation As String

            evaluation = inputString
            inputString = ""

            ' Split drops each "%{" marker. "Q%{1+1}%.pdf" gives the pieces "Q" and "1+1}%.pdf",
            ' which become "Q", then the evaluation of "1+1", then ".pdf".
            For Each evaluated As String In Split(evaluation, "%{", -1, CompareMethod.Text)
                If evaluated.Contains("}%") Then
                    ' The expression is the text up to the first '}', so an expression cannot
                    ' contain '}' itself; the text after "}%" is kept as literal text.
                    inputString += Evaluator.Evaluate(Left(evaluated, evaluated.IndexOf("}")))
                    inputString += evaluated.Substring(evaluated.IndexOf("}%") + 2)
                Else
                    ' Pieces with no "}%", including any text before the first "%{", are copied
                    ' unchanged.
                    inputString += evaluated
                End If
            Next

        Else

            '' Implement standard variables
            inputString = inputString.Replace("%CURRENT_DATE%", DateTime.Now.Month.ToString + "-" + DateTime.Now.Day.ToString + "-" + DateTime.Now.Year.ToString)
            ' The line above builds the date as month-day-year without leading zeros: month 3 and
            ' day 7 give "3-7-" followed by the year. Each token is matched whole, including its
            ' closing '%', so %CURRENT_DATE% does not touch %CURRENT_DATE_TIME%.
            inputString = inputString.Replace("%CURRENT_DATE_TIME%", CStr(DateTime.Now))
            ' No leading zero here: day 7 gives "7", while the LEADING_ZERO token uses "dd" and
            ' gives "07".
            inputString = inputString.Replace("%CURRENT_DAY_NUMBER%", DateTime.Now.Day)
            inputString = inputString.Replace("%CURRENT_DAY_NUMBER_LEADING_ZERO%", DateTime.Now.ToString("dd"))
            inputString = inputString.Replace("%CURRENT_DAY_OF_WEEK%", DateTime.Now.DayOfWeek)
            inputString = inputString.Replace("%CURRENT_HOUR%", DateTime.Now.Hour)
            inputString = inputString.Replace("%CURRENT_MINUTE%", DateTime.Now.Minute)
            ' "MMMM" gives the full month name in the current culture's language.
            inputString = inputString.Replace("%CURRENT_MONTH_NAME%", DateTime.Now.ToString("MMMM"))
            inputString = inputString.Replace("%CURRENT_MONTH_NUMBER%", DateTime.Now.Month)
            inputString = inputString.Replace("%CURRENT_MONTH_NUMBER_LEADING_ZERO%", DateTime.Now.ToString("MM"))
            inputString = inputString.Replace("%CURRENT_SECOND%", DateTime.Now.Second)
            ' "t" is the current culture's short time pattern.
            inputString = inputString.Replace("%CURRENT_TIME%", DateTime.Now.ToString("t"))
            inputString = inputString.Replace("%CURRENT_YEAR%", DateTime.Now.ToString("yyyy"))
            inputString = inputString.Replace("%COMPUTER_NAME%", Dns.GetHostName)
            inputString = inputString.Replace("%USER_NAME%", systemFunctions.GetUserName)

            '' Implement author created variables
            '----------------------------------
            If Not replacements = "" Then
                ' A result above 0 means the text holds at least one ';', so it is treated as a
                ' list such as "a=1;b=2", which replaces %a% with 1 and %b% with 2.
                If replacements.Split(";").GetUpperBound(0) > 0 Then
                    For Each replacement As String In replacements.Split(";")
                        Try
                            If replacement.Split("=").Length > 1 Then
                                ' The replacement is only the text between the first and second
                                ' '=': "k=a=b" replaces %k% with "a". Entries without '=' are
                                ' skipped, and any error in one entry is ignored.
                                inputString = inputString.Replace("%" + replacement.Split("=")(0) + "%", replacement.Split("=")(1))
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                Else
                    ' A single pair with no ';', such as "a=1", follows the same rules as one list
                    ' entry.
                    Try
                        If replacements.Split("=").Length > 1 Then
                            inputString = inputString.Replace("%" + replacements.Split("=")(0) + "%", replacements.Split("=")(1))
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If

        End If

        ' Returns the text with substitutions applied; text containing neither "%{" nor any known
        ' token comes back unchanged.
        Return inputString
    End Function

    ''' <summary>
    ''' Serializes obj with BinaryFormatter into memory and deserializes it into a new, independent
    ''' object graph. Every object reachable from obj must be marked serializable, or Serialize
    ''' throws.
    ''' </summary>
    Public Shared Function DeepCopy(ByVal obj As Object) As Object

        ' Serialize an object into an in-memory stream 
        ' and construct a copy from that stream. 
        Dim ser As BinaryFormatter
        Dim ms As MemoryStream

        ' Serialize the objects into the stream.
        ms = New MemoryStream()
        ser = New BinaryFormatter()
        ser.Serialize(ms, obj)
        ' Flush does nothing for a MemoryStream; the data is already in the stream.
        ms.Flush()

        ' Reposition to the start of the data in the 
        ' stream and construct a copy from the stream. 
        ms.Position = 0
        ' Serialize leaves the position at the end of the data, so the rewind just above is needed
        ' before Deserialize can read the data back.
        DeepCopy = CType(ser.Deserialize(ms), Object)

        ' Close the stream. 
        ms.Close()

    End Function


End Class
End Namespace
