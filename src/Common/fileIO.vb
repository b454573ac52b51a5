' Reads and writes solution files, which are text in which each non-comment line describes one
' action as "Prefix[DisplayName]=FileName?key=value&key=value&" and lines starting with ';' carry
' a header marker or a workspace setting. writeSolutionV1 writes an optional plaintext header
' straight to the file, builds the body in a MemoryStream, and then appends that body either as is
' or through Crypt. readSolution strips the header and decrypts when needed, then runs four
' parsers over one shared MemoryStream; each parser seeks back to the start itself. Action IDs,
' parameter actionIDs and multi-database actionIDs all come from the position of each action line,
' counted from 0. The class also writes a debug dump and a CSV usage log, looks up export settings
' in Formats.xml, expands %NAME% and %{expression}% tokens, and deep-copies objects. Many steps
' are skipped when licenseFunctions.getLicensedVersion returns the free-version string.
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Formatters.Binary
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine

Namespace Common
    ''' <summary>
    ''' A stateless helper class: it has no fields, every member is Shared, and callers pass in the
    ''' arrays it works on, whose elements are reached by late binding.
    ''' </summary>
    Public Class fileIO

        ''' <summary>
        ''' Writes a readable dump of the actions and parameters: a "[Action List]" header, one
        ''' '&amp;'-joined line for each non-Nothing action, then an optional "[Parameter List]"
        ''' section. The layout differs from the solution format, and no reader in this class parses
        ''' it. It always returns True when it finishes; any I/O or member-access exception reaches
        ''' the caller.
        ''' </summary>
        Public Shared Function writeDebugUnload(ByVal ActiveActionList As Array, ByVal ActiveParameterList As Array, ByVal filePath As String) As Boolean
            ' FileMode.Create truncates an existing file, so the dump always replaces any earlier
            ' content.
            Dim fs As New FileStream(filePath, FileMode.Create, FileAccess.Write)
            Dim sw As New StreamWriter(fs)
            ' The stream was just truncated, so seeking to the end leaves the position at 0 and
            ' the writes start at the beginning.
            sw.BaseStream.Seek(0, SeekOrigin.End)

            sw.WriteLine("[Action List]")

            Dim i, y As Integer
            For i = 0 To ActiveActionList.GetUpperBound(0)
                ' Both password positions are written as the literal "********" so each line keeps
                ' its field count without holding either secret. Members are resolved at run time,
                ' so an element lacking one of these members throws here.
                If Not ActiveActionList(i) Is Nothing Then sw.WriteLine(ActiveActionList(i).ID.ToString + "&" & ActiveActionList(i).DisplayName + "&" & ActiveActionList(i).FileName + "&" & ActiveActionList(i).FileType + "&" & ActiveActionList(i).DatabaseLogin.ToString + "&" & ActiveActionList(i).DatabaseUser + "&" & "********&" & ActiveActionList(i).DatabaseDB + "&" & ActiveActionList(i).DatabaseServer + "&" & ActiveActionList(i).ParametersSpecified.ToString + "&" & ActiveActionList(i).Action + "&" & ActiveActionList(i).ViewerOptions.NavigationControls.ToString + "&" & ActiveActionList(i).ViewerOptions.PrintButton.ToString + "&" & ActiveActionList(i).ViewerOptions.ExportButton.ToString + "&" & ActiveActionList(i).ViewerOptions.ZoomControl.ToString + "&" & ActiveActionList(i).ViewerOptions.CloseButton.ToString + "&" & ActiveActionList(i).ViewerOptions.RefreshButton.ToString + "&" & ActiveActionList(i).ViewerOptions.SearchButton.ToString + "&" & ActiveActionList(i).ViewerOptions.DrillDown.ToString + "&" & ActiveActionList(i).ViewerOptions.GroupTree.ToString + "&" & ActiveActionList(i).ViewerOptions.OpenAsPDF.ToString + "&" & ActiveActionList(i).ViewerOptions.OpenAsXLS.ToString + "&" & ActiveActionList(i).ViewerOptions.SendAsEmail.ToString + "&" & ActiveActionList(i).ViewerOptions.SendAsHTMLEmail.ToString + "&" & ActiveActionList(i).ViewerOptions.ViewFullscreen.ToString + "&" & ActiveActionList(i).ViewerOptions.TimedRefresh.ToString + "&" & ActiveActionList(i).ViewerOptions.TimedRefreshSpeed.ToString + "&" & ActiveActionList(i).EmailOptions.Recipients + "&" & ActiveActionList(i).EmailOptions.Subject + "&" & ActiveActionList(i).EmailOptions.AttachmentFormat + "&" & ActiveActionList(i).EmailOptions.Body + "&" & ActiveActionList(i).EmailOptions.SMTPServer + "&" & ActiveActionList(i).EmailOptions.SMTPPort.ToString + "&" & ActiveActionList(i).EmailOptions.SMTPAuthentication.ToString + "&" & ActiveActionList(i).EmailOptions.SMTPUser + "&" & "********&" & ActiveActionList(i).EmailOptions.FromAddress + "&" & ActiveActionList(i).EmailOptions.EmailSupressIfNoRecords.ToString + "&" & ActiveActionList(i).EmailOptions.UseSSL.ToString + "&" & ActiveActionList(i).SaveOptions.FileFormat + "&" & ActiveActionList(i).SaveOptions.DestinationDirectory + "&" & ActiveActionList(i).SaveOptions.FileName + "&" & ActiveActionList(i).SaveOptions.SaveSupressIfNoRecords.ToString + "&" & ActiveActionList(i).PrintOptions.PrinterName + "&" & ActiveActionList(i).PrintOptions.PrintOrientation + "&" & ActiveActionList(i).PrintOptions.PrintSupressIfNoRecords.ToString + "&" & ActiveActionList(i).LoggingEnabled.ToString + "&" & ActiveActionList(i).LogDirectory + "&" & ActiveActionList(i).LogFileName)
            Next
            ' The parameter array is optional, and Nothing skips the whole section; the action
            ' array, by contrast, must not be Nothing because GetUpperBound is called on it
            ' directly.
            If Not ActiveParameterList Is Nothing Then
                sw.WriteLine("[Parameter List]")
                For y = 0 To ActiveParameterList.GetUpperBound(0)
                    ' Each parameter line is actionID&name&prompt&type&multiple&value, so the
                    ' first field ties the parameter to the action with that ID.
                    If Not ActiveParameterList(y) Is Nothing Then sw.WriteLine(ActiveParameterList(y).actionID.ToString + "&" & ActiveParameterList(y).ParameterName + "&" & ActiveParameterList(y).ParameterPrompt + "&" & ActiveParameterList(y).ParameterType + "&" & ActiveParameterList(y).ParameterMultiple.ToString + "&" & ActiveParameterList(y).Value)
                Next
            End If

            ' Closing the StreamWriter flushes its buffer and also closes fs; the fs.Close that
            ' follows is a second close, which FileStream accepts.
            sw.Close()
            fs.Close()

            writeDebugUnload = True
        End Function

        ''' <summary>
        ''' Serialises the actions, parameters, settings and multi-database logins into a solution
        ''' file. The header is written to the file first and the body goes to a MemoryStream so
        ''' that the body can be encrypted as one block and then appended. Slot 0 of the settings,
        ''' parameter and multi-DB arrays is read directly, so each of those arrays needs at least
        ''' one slot, although that slot may be Nothing.
        ''' </summary>
        Public Shared Function writeSolutionV1(ByVal ActiveActionList As Array, ByVal ActiveParameterList As Array, ByVal ActiveSettingsList As Array, ByVal ActiveMultiDBAuthList As Array, ByVal filePath As String) As Boolean
            ' Create truncates any existing file, so the file ends up holding only the header and
            ' body written below.
            Dim outfile As New FileStream(filePath, FileMode.Create, FileAccess.Write)
            Dim outStream As New StreamWriter(outfile)
            ' The body is held in memory because the choice between plaintext and encryption is
            ' made only after every action line has been built.
            Dim ms As New MemoryStream()
            Dim msWriter As New StreamWriter(ms)
            outfile.Position = 0
            ' Header markers are written only outside the free version; without a marker,
            ' readSolution treats the whole file as plaintext body.
            If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                If Not ActiveSettingsList(0) Is Nothing Then
                    ' These two marker lines are exactly the strings that readSolution compares
                    ' against the first line of the file. Encrypted takes precedence over a
                    ' non-empty Password.
                    If ActiveSettingsList(0).Encrypted = True Then
                        outStream.WriteLine(";ENCRYPTED")
                    ElseIf Not ActiveSettingsList(0).Password = "" Then
                        outStream.WriteLine(";PASSWORD")
                    End If
                End If
            End If
            outStream.Flush()
            ' Nothing has been written to ms yet, so this just confirms that the body starts at
            ' offset 0.
            ms.Position = 0
            ' At most one workspace line is written. Details wins over large icons, which wins
            ' over small icons, and when none is set the line is ";WORKSPACE_MODE=FALSE", which
            ' readSolutionV1_getSettings maps back to WorkspaceModeDetails.
            If Not ActiveSettingsList(0) Is Nothing Then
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
            ' actionPrefix is reassigned at the start of each action's branch below, so nothing
            ' from one action's line carries into the next.
            Dim i, y As Integer, actionPrefix As String = ""
            For i = 0 To ActiveActionList.GetUpperBound(0)
                If Not ActiveActionList(i) Is Nothing Then

                    ' The line prefix is chosen from FileType and Action. An unknown Action falls
                    ' back to the View prefix, and any FileType other than the two report kinds
                    ' becomes "CustomAction" whatever its Action is.
                    If ActiveActionList(i).FileType = "Crystal Report" Then
                        Select Case ActiveActionList(i).Action
                            Case "View"
                                actionPrefix = "ViewReport"
                            Case "E-mail"
                                actionPrefix = "EmailReport"
                            Case "Print"
                                actionPrefix = "PrintReport"
                            Case "Save"
                                actionPrefix = "SaveReport"
                            Case Else
                                actionPrefix = "ViewReport"
                        End Select
                    ElseIf ActiveActionList(i).FileType = "Encrypted Report" Then
                        Select Case ActiveActionList(i).Action
                            Case "View"
                                actionPrefix = "ViewReportEnc"
                            Case "E-mail"
                                actionPrefix = "EmailReportEnc"
                            Case "Print"
                                actionPrefix = "PrintReportEnc"
                            Case "Save"
                                actionPrefix = "SaveReportEnc"
                            Case Else
                                actionPrefix = "ViewReportEnc"
                        End Select
                    Else
                        actionPrefix = "CustomAction"
                    End If
                    ' For example, a Crystal Report with Action "Save", DisplayName "Sales" and
                    ' FileName "C:\r\sales.rpt" starts its line as
                    ' "SaveReport[Sales]=C:\r\sales.rpt?". readSolutionV1 splits the line at '='
                    ' and '?', so these two values read back intact only if they contain neither
                    ' character.
                    actionPrefix = actionPrefix + "[" + ActiveActionList(i).DisplayName + "]="
                    actionPrefix = actionPrefix + ActiveActionList(i).FileName + "?"

                    ' Every action line starts its query with DiscardSavedData, so the text after
                    ' '?' is never empty. The readers index element 1 of the split on '?' and rely
                    ' on it being there.
                    actionPrefix = actionPrefix + "DiscardSavedData=" + ActiveActionList(i).DiscardSavedData.ToString + "&"

                    ' The server, database and user keys appear only when DatabaseLogin is True.
                    ' On reading, any one of dbserver, dbdb or dbuser sets DatabaseLogin back to
                    ' True, while dbpass alone does not. The password is written as stored, in the
                    ' same body that may later be encrypted.
                    If ActiveActionList(i).DatabaseLogin = True Then
                        actionPrefix = actionPrefix + "dbserver=" + ActiveActionList(i).DatabaseServer + "&"
                        actionPrefix = actionPrefix + "dbdb=" + ActiveActionList(i).DatabaseDB + "&"
                        actionPrefix = actionPrefix + "dbuser=" + ActiveActionList(i).DatabaseUser + "&"
                        actionPrefix = actionPrefix + "dbpass=" + ActiveActionList(i).DatabasePassword + "&"
                    End If

                    ' Only the option group that matches the action is written. The reader starts
                    ' each line from defaults, so the groups that are left out come back with
                    ' those defaults.
                    Select Case ActiveActionList(i).Action
                        Case "View"
                            ' Viewer options are left out of the file in the free version, and
                            ' readSolutionV1 also ignores them in that version, so free builds
                            ' always show the default viewer settings.
                            If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                                actionPrefix = actionPrefix + "ViewerCloseButton=" + ActiveActionList(i).ViewerOptions.CloseButton.ToString + "&"
                                ' The reader turns a zoom level of 0 into 1, so a stored 0 does
                                ' not survive a save and reload.
                                actionPrefix = actionPrefix + "ViewerDefaultZoomLevel=" + ActiveActionList(i).ViewerOptions.DefaultZoomLevel.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerDrillDown=" + ActiveActionList(i).ViewerOptions.DrillDown.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerExportButton=" + ActiveActionList(i).ViewerOptions.ExportButton.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerGoToPageButton=" + ActiveActionList(i).ViewerOptions.GoToPageButton.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerGroupTree=" + ActiveActionList(i).ViewerOptions.GroupTree.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerNavigationControls=" + ActiveActionList(i).ViewerOptions.NavigationControls.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerPrintButton=" + ActiveActionList(i).ViewerOptions.PrintButton.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerRefreshButton=" + ActiveActionList(i).ViewerOptions.RefreshButton.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerSearchButton=" + ActiveActionList(i).ViewerOptions.SearchButton.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerZoomControl=" + ActiveActionList(i).ViewerOptions.ZoomControl.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerOpenAsPDF=" + ActiveActionList(i).ViewerOptions.OpenAsPDF.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerOpenAsXLS=" + ActiveActionList(i).ViewerOptions.OpenAsXLS.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerSendAsEmail=" + ActiveActionList(i).ViewerOptions.SendAsEmail.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerSendAsHTMLEmail=" + ActiveActionList(i).ViewerOptions.SendAsHTMLEmail.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerViewFullscreen=" + ActiveActionList(i).ViewerOptions.ViewFullscreen.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerTimedRefresh=" + ActiveActionList(i).ViewerOptions.TimedRefresh.ToString + "&"
                                actionPrefix = actionPrefix + "ViewerTimedRefreshSpeed=" + ActiveActionList(i).ViewerOptions.TimedRefreshSpeed.ToString + "&"
                            End If
                        Case "E-mail"
                            actionPrefix = actionPrefix + "recip=" + ActiveActionList(i).EmailOptions.Recipients + "&"
                            actionPrefix = actionPrefix + "subj=" + ActiveActionList(i).EmailOptions.Subject + "&"
                            actionPrefix = actionPrefix + "CC=" + ActiveActionList(i).EmailOptions.CC + "&"
                            actionPrefix = actionPrefix + "BCC=" + ActiveActionList(i).EmailOptions.BCC + "&"
                            ' Each CR+LF pair in the body is replaced by the two characters
                            ' backslash and 'n' so the whole message stays on one line. The "msg"
                            ' case in readSolutionV1 turns them back into CR+LF.
                            actionPrefix = actionPrefix + "msg=" + ActiveActionList(i).EmailOptions.Body.ToString.Replace(ControlChars.CrLf, "\n") + "&"
                            ' E-mail and Save both use the key "export". The reader copies its
                            ' value into both AttachmentFormat and the save FileFormat, whichever
                            ' action wrote it.
                            actionPrefix = actionPrefix + "export=" + ActiveActionList(i).EmailOptions.AttachmentFormat + "&"
                            actionPrefix = actionPrefix + "smtpserver=" + ActiveActionList(i).EmailOptions.SMTPServer + "&"
                            actionPrefix = actionPrefix + "smtpport=" + ActiveActionList(i).EmailOptions.SMTPPort.ToString + "&"
                            actionPrefix = actionPrefix + "smtpauthentication=" + ActiveActionList(i).EmailOptions.SMTPAuthentication.ToString + "&"
                            actionPrefix = actionPrefix + "smtpuser=" + ActiveActionList(i).EmailOptions.SMTPUser + "&"
                            actionPrefix = actionPrefix + "smtppassword=" + ActiveActionList(i).EmailOptions.SMTPPassword + "&"
                            actionPrefix = actionPrefix + "fromaddress=" + ActiveActionList(i).EmailOptions.FromAddress + "&"
                            actionPrefix = actionPrefix + "attachmentfilename=" + ActiveActionList(i).EmailOptions.AttachmentFileName + "&"
                            ' The reader turns this value back into a Boolean with Boolean.Parse,
                            ' so it must stay the "True"/"False" text that Boolean.ToString
                            ' produces.
                            actionPrefix = actionPrefix + "requestreadreceipt=" + ActiveActionList(i).EmailOptions.requestreadreceipt.ToString + "&"
                            ' The reader stores pdfPassword into both the e-mail options and the
                            ' save options, whichever of the two wrote it.
                            actionPrefix = actionPrefix + "pdfPassword=" + ActiveActionList(i).EmailOptions.pdfPassword + "&"
                            actionPrefix = actionPrefix + "EmailSupressIfNoRecords=" + ActiveActionList(i).EmailOptions.EmailSupressIfNoRecords.ToString + "&"
                            actionPrefix = actionPrefix + "UseSSL=" + ActiveActionList(i).EmailOptions.UseSSL.ToString + "&"
                        Case "Print"
                            actionPrefix = actionPrefix + "printername=" + ActiveActionList(i).PrintOptions.PrinterName + "&"
                            actionPrefix = actionPrefix + "printorientation=" + ActiveActionList(i).PrintOptions.PrintOrientation + "&"
                            actionPrefix = actionPrefix + "PrintSupressIfNoRecords=" + ActiveActionList(i).PrintOptions.PrintSupressIfNoRecords.ToString + "&"
                        Case "Save"
                            ' The directory and file name are joined with a backslash, and the
                            ' reader splits them again at the last backslash. For example,
                            ' "D:\out" and "x.pdf" give "saveas=D:\out\x.pdf", which reads back as
                            ' directory "D:\out" and file "x.pdf".
                            actionPrefix = actionPrefix + "saveas=" + ActiveActionList(i).SaveOptions.DestinationDirectory + "\" + ActiveActionList(i).SaveOptions.FileName + "&"
                            actionPrefix = actionPrefix + "export=" + ActiveActionList(i).SaveOptions.FileFormat + "&"
                            actionPrefix = actionPrefix + "pdfPassword=" + ActiveActionList(i).SaveOptions.pdfPassword + "&"
                            actionPrefix = actionPrefix + "SaveSupressIfNoRecords=" + ActiveActionList(i).SaveOptions.SaveSupressIfNoRecords.ToString + "&"
                    End Select

                    ' The log file key is written only outside the free version and only when
                    ' logging is enabled. Directory and file name are joined here and split again
                    ' at the last backslash on reading.
                    If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                        If ActiveActionList(i).LoggingEnabled = True Then
                            actionPrefix = actionPrefix + "logfile=" + ActiveActionList(i).LogDirectory + "\" + ActiveActionList(i).LogFileName + "&"
                        End If
                    End If

                    ' Only slot 0 is tested for Nothing, so when slot 0 is Nothing no parameter is
                    ' written for any action. A parameter is attached to the action whose ID
                    ' equals its actionID, and parameters with an empty Value are left out.
                    If Not ActiveParameterList(0) Is Nothing Then
                        For y = 0 To ActiveParameterList.GetUpperBound(0)
                            ' VB's And evaluates both sides, so actionID and Value are read for
                            ' every parameter in the loop, not only the matching ones.
                            If ActiveParameterList(y).actionID = ActiveActionList(i).ID And ActiveParameterList(y).Value <> "" Then
                                ' Each parameter is written as "param[Name]=Value&".
                                ' readSolutionV1_getParameters takes the name from between the
                                ' brackets, and readSolutionV1 only notes that some key containing
                                ' "param" is present.
                                actionPrefix = actionPrefix + "param" + "[" + ActiveParameterList(y).ParameterName + "]=" + ActiveParameterList(y).Value + "&"
                            End If
                        Next y
                    End If
                    ' dbmulti is written only when slot 0 of the multi-DB list is set; otherwise
                    ' the key is absent and the reader defaults DatabaseMulti to False.
                    If Not ActiveMultiDBAuthList(0) Is Nothing Then
                        actionPrefix = actionPrefix + "dbmulti=" + ActiveActionList(i).DatabaseMulti.ToString + "&"
                        For y = 0 To ActiveMultiDBAuthList.GetUpperBound(0)
                            If Not ActiveMultiDBAuthList(y) Is Nothing Then
                                If ActiveMultiDBAuthList(y).actionID = ActiveActionList(i).ID And ActiveMultiDBAuthList(y).DatabaseName <> "" Then
                                    ' Each entry is written as "multidb[DB]=user~pass&".
                                    ' readSolutionV1_getAuth splits the value at '~', taking the
                                    ' first part as the user and the second as the password.
                                    actionPrefix = actionPrefix + "multidb[" + ActiveMultiDBAuthList(y).DatabaseName + "]=" + ActiveMultiDBAuthList(y).DatabaseUser + "~" + ActiveMultiDBAuthList(y).DatabasePass + "&"
                                End If
                            End If
                        Next y
                    End If
                    ' WriteLine ends every action with CR+LF, which is how the readers separate
                    ' one action from the next.
                    msWriter.WriteLine(actionPrefix)
                End If
            Next i

            ' The flush moves all buffered body text into ms before ms is copied or encrypted;
            ' without it the tail of the body could be lost.
            msWriter.Flush()
            ' outfile is positioned just past the header, or at 0 when there is no header, so
            ' seeking to the end makes the body follow the header directly.
            outfile.Seek(0, SeekOrigin.End)
            If Not ActiveSettingsList(0) Is Nothing Then
                ' The same rule as the header applies: Encrypted uses a fixed built-in key string,
                ' a non-empty Password uses that password, and otherwise the body is copied as
                ' plain text. readSolution makes the same three-way choice when it reads the file
                ' back.
                If ActiveSettingsList(0).Encrypted = True Then
                    'encrypt the ms stream and write it to the end of the file
                    Crypt.WriteSolutionEncrypted(ms, "SOLUTION_KEY_PLACEHOLDER", outfile)
                ElseIf Not ActiveSettingsList(0).Password = "" Then
                    Crypt.WriteSolutionEncrypted(ms, ActiveSettingsList(0).Password, outfile)
                Else
                    writeSolutionPlaintext(ms, outfile)
                End If
            Else
                writeSolutionPlaintext(ms, outfile)
            End If

            ' Closing msWriter also closes ms, and closing outStream also closes outfile, so the
            ' later Close calls on ms and outfile find streams that are already closed.
            msWriter.Close()
            outStream.Close()
            ms.Close()
            outfile.Close()

            Return True
        End Function

        ''' <summary>
        ''' Copies the bytes written to ms into fs at fs's current position and returns True.
        ''' </summary>
        Public Shared Function writeSolutionPlaintext(ByRef ms As MemoryStream, ByRef fs As FileStream) As Boolean
            ms.Position = 0
            ' GetBuffer returns the whole internal buffer, which can be longer than the data, so
            ' the count is taken from ms.Length to write only the bytes actually written.
            ' GetBuffer ignores Position, so the reset on the line above has no effect on what is
            ' copied.
            fs.Write(ms.GetBuffer, 0, ms.Length)
            Return True
        End Function

        ''' <summary>
        ''' Adds one quoted CSV row to logFile with the date, time, report path, user name and host
        ''' name. It creates the folder first and writes a header row when the file is new. It
        ''' returns True; I/O errors reach the caller.
        ''' </summary>
        Public Shared Function writeLogFile(ByVal logFile As String, ByVal reportPath As String) As Boolean
            Dim logString As String
            ' Today and Now are read separately and formatted with the current culture's short
            ' date and time patterns.
            logString = """" + DateTime.Today.ToShortDateString + """,""" + DateTime.Now.ToShortTimeString + """,""" + reportPath + """,""" + systemFunctions.GetUserName + """,""" + Dns.GetHostName + """"
            Dim LogFileInfo As New System.IO.FileInfo(logFile)
            ' The directory is created first because StreamWriter cannot create a file in a folder
            ' that does not exist.
            If Not System.IO.Directory.Exists(LogFileInfo.DirectoryName) Then System.IO.Directory.CreateDirectory(LogFileInfo.DirectoryName)
            ' An existing file is opened in append mode and gets only the data row. A new file
            ' gets the column header row first, so the header appears exactly once.
            If LogFileInfo.Exists = True Then
                Dim Ostream As New StreamWriter(logFile, True)
                Ostream.WriteLine(logString)
                Ostream.Flush()
                Ostream.Close()
            Else
                Dim OStream As New StreamWriter(logFile)
                OStream.WriteLine("""Date"",""Time"",""File Name"",""User Name"",""Computer Name""")
                OStream.WriteLine(logString)
                OStream.Flush()
                OStream.Close()
            End If
            Return True
        End Function

        ''' <summary>
        ''' Parses every action line in ms into an actionList object and returns the array. When ms
        ''' holds no action lines, the result is the one-slot array declared below, with that slot
        ''' still Nothing. Lines starting with ';' are left to readSolutionV1_getSettings.
        ''' </summary>
        Public Shared Function readSolutionV1(ByVal ms As MemoryStream) As Array
            ' Dim X(0) makes an array with one slot, and ReDim Preserve later grows it so that its
            ' upper bound equals the current actionindex.
            Dim TempActionList(0) As actionList
            Dim viewerOptions(0) As viewerOptionList
            Dim emailOptions(0) As emailOptionList
            Dim saveOptions(0) As saveOptionList
            Dim printOptions(0) As printOptionList
            ' The reader is not closed here because closing it would also close ms, and
            ' readSolution passes the same ms on to the other parsers.
            Dim InStream As New StreamReader(ms)
            Dim str As String, reportAction As String, dispName As String, filename As String, filetype As String, dbserver As String, dbdb As String, dbuser As String, dbpass As String
            Dim dbmulti As Boolean, discardSavedData As Boolean, dbauth As Boolean, actionParameters As Boolean
            Dim ViewerNavigationControls As Boolean, ViewerGoToPageButton As Boolean, ViewerPrintButton As Boolean, ViewerExportButton As Boolean, ViewerZoomControl As Boolean, ViewerCloseButton As Boolean, ViewerRefreshButton As Boolean, ViewerSearchButton As Boolean, ViewerDrillDown As Boolean, ViewerGroupTree As Boolean
            Dim ViewerOpenAsPDF As Boolean, ViewerOpenAsXLS As Boolean, ViewerSendAsEmail As Boolean, ViewerSendAsHTMLEmail As Boolean, ViewerViewFullscreen As Boolean, ViewerTimedRefresh As Boolean
            Dim ViewerTimedRefreshSpeed As Integer, ViewerDefaultZoomLevel As Integer
            Dim recip As String, subj As String, ccmail As String, bccmail As String, exportAs As String, msgBody As String, smtpServer As String, smtpUser As String, smtpPass As String, emailFrom As String, attachmentfilename As String
            Dim smtpPort As Integer
            Dim smtpAuth As Boolean, useSSL As Boolean
            Dim tempPath As String, saveFormat As String, saveAs As String, saveFileName As String, printerName As String, printOrientation As String
            Dim tempLogging As Boolean
            Dim logDir As String, logFil As String, requestReadReciept As String, tempPDFPass As String
            Dim emailSuppressIfNoRecords As Boolean, saveSupressIfNoRecords As Boolean, printSupressIfNoRecords As Boolean
            Dim DelimArray As Array
            Dim i As Integer
            Dim actionindex As Integer = 0
            ' Each parser rewinds the shared stream itself, because the parser before it leaves
            ' the stream at the end.
            InStream.BaseStream.Seek(0, SeekOrigin.Begin)
            While (InStream.Peek() > -1)
                ' All fields are reset for every line, so a key that is missing from one line
                ' takes its default and not the value from the previous line. The defaults match
                ' what the writer leaves out for actions that do not use an option group.
                dispName = ""
                exportAs = "Adobe Acrobat (PDF)"
                msgBody = ""
                recip = ""
                subj = ""
                ccmail = ""
                bccmail = ""
                emailSuppressIfNoRecords = True
                useSSL = False
                saveAs = ""
                saveFileName = ""
                saveFormat = "Adobe Acrobat (PDF)"
                saveSupressIfNoRecords = True
                printerName = ""
                printOrientation = ""
                printSupressIfNoRecords = True
                reportAction = "View"
                dbserver = ""
                dbdb = ""
                dbpass = ""
                dbuser = ""
                dbmulti = False
                filetype = "Crystal Report"
                discardSavedData = True
                logDir = ""
                logFil = ""
                dbauth = False
                tempLogging = False
                actionParameters = False
                smtpServer = ""
                smtpPort = 25
                smtpAuth = False
                smtpUser = ""
                smtpPass = ""
                emailFrom = ""
                attachmentfilename = ""
                ViewerCloseButton = True
                ViewerDefaultZoomLevel = 1
                ViewerDrillDown = True
                ViewerExportButton = True
                ViewerGroupTree = True
                ViewerGoToPageButton = True
                ViewerNavigationControls = True
                ViewerPrintButton = True
                ViewerRefreshButton = True
                ViewerSearchButton = True
                ViewerZoomControl = True
                ViewerOpenAsPDF = True
                ViewerOpenAsXLS = True
                ViewerSendAsEmail = True
                ViewerSendAsHTMLEmail = True
                ViewerViewFullscreen = False
                ViewerTimedRefresh = False
                ViewerTimedRefreshSpeed = 0
                ' The read-receipt flag is kept as text, starting as "False", and turned into a
                ' Boolean with Boolean.Parse when the e-mail options are filled.
                requestReadReciept = CStr(False)
                tempPDFPass = String.Empty


                str = InStream.ReadLine()
                ' Blank lines and lines of one character are skipped. Peek returning a value above
                ' -1 means ReadLine has a line to return, so str is not Nothing here.
                If Not str Is Nothing And Trim(str) <> "" And str.Length > 1 Then
                    If Not str.StartsWith(";") Then

                        ' A display name is read only when '[' comes after at least one prefix
                        ' character before the first '='. For example, "ViewReport[Sales]" splits
                        ' at '[' into "Sales]", and trimming ']' leaves "Sales".
                        If str.Split(CChar("="))(0).IndexOf("[") > 0 Then
                            dispName = str.Split(CChar("="))(0).Split(CChar("["))(1).Trim(CChar("]"))
                        End If


                        ' The file name is the text between the first '=' and the first '?'. For
                        ' example, "ViewReport[Sales]=C:\r\a.rpt?DiscardSavedData=True&" gives
                        ' "C:\r\a.rpt".
                        filename = str.Split(CChar("="))(1).Split(CChar("?"))(0)

                        ' The prefix before '[' chooses the action and the file type. An
                        ' unrecognised prefix keeps the defaults, View and "Crystal Report".
                        Select Case str.Split(CChar("="))(0).Split(CChar("["))(0)
                            Case "ViewReport"
                                reportAction = "View"
                                filetype = "Crystal Report"
                            Case "EmailReport"
                                reportAction = "E-mail"
                                filetype = "Crystal Report"
                            Case "SaveReport"
                                reportAction = "Save"
                                filetype = "Crystal Report"
                            Case "PrintReport"
                                reportAction = "Print"
                                filetype = "Crystal Report"
                            Case "ViewReportEnc"
                                reportAction = "View"
                                filetype = "Encrypted Report"
                            Case "EmailReportEnc"
                                reportAction = "E-mail"
                                filetype = "Encrypted Report"
                            Case "SaveReportEnc"
                                reportAction = "Save"
                                filetype = "Encrypted Report"
                            Case "PrintReportEnc"
                                reportAction = "Print"
                                filetype = "Encrypted Report"
                            Case "CustomAction"
                                reportAction = "View"
                                filetype = "Custom"
                        End Select

                        ' The query after the first '?' is split at '&'. The writer's trailing '&'
                        ' leaves a final empty item, which matches no case and does not contain
                        ' "param", so it has no effect. Each item is split at '=' and element 1 is
                        ' taken as the value, so only the text up to a second '=' counts.
                        For i = 0 To (str.Split(CChar("?"))(1).Split(CChar("&")).GetUpperBound(0))
                            Select Case str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(0)
                                Case "DiscardSavedData"
                                    ' CBool accepts the "True"/"False" text that the writer
                                    ' produces.
                                    discardSavedData = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "dbserver"
                                    dbserver = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                    ' dbserver, dbdb and dbuser each turn on database login, while
                                    ' dbpass below does not. This mirrors the writer, which emits
                                    ' all four keys together only when DatabaseLogin is True.
                                    dbauth = True
                                Case "dbdb"
                                    dbdb = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                    dbauth = True
                                Case "dbuser"
                                    dbuser = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                    dbauth = True
                                Case "dbpass"
                                    dbpass = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "dbmulti"
                                    dbmulti = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerCloseButton"
                                    ViewerCloseButton = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerDefaultZoomLevel"
                                    ' The text is converted to Integer implicitly, and a stored 0
                                    ' becomes 1.
                                    ViewerDefaultZoomLevel = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                    If ViewerDefaultZoomLevel = 0 Then ViewerDefaultZoomLevel = 1
                                Case "ViewerDrillDown"
                                    ViewerDrillDown = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerExportButton"
                                    ViewerExportButton = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerGroupTree"
                                    ViewerGroupTree = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerGoToPageButton"
                                    ViewerGoToPageButton = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerNavigationControls"
                                    ViewerNavigationControls = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerPrintButton"
                                    ViewerPrintButton = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerRefreshButton"
                                    ViewerRefreshButton = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerSearchButton"
                                    ViewerSearchButton = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerZoomControl"
                                    ViewerZoomControl = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerOpenAsPDF"
                                    ViewerOpenAsPDF = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerOpenAsXLS"
                                    ViewerOpenAsXLS = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerSendAsEmail"
                                    ViewerSendAsEmail = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerSendAsHTMLEmail"
                                    ViewerSendAsHTMLEmail = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerViewFullscreen"
                                    ViewerViewFullscreen = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerTimedRefresh"
                                    ViewerTimedRefresh = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "ViewerTimedRefreshSpeed"
                                    ' The refresh interval text is converted to Integer
                                    ' implicitly.
                                    ViewerTimedRefreshSpeed = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "recip"
                                    recip = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "subj"
                                    subj = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "CC"
                                    ccmail = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "BCC"
                                    bccmail = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "EmailSupressIfNoRecords"
                                    emailSuppressIfNoRecords = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "UseSSL"
                                    useSSL = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                ' The writer's "export" key is shared by the e-mail and save
                                ' actions, so its value fills both formats, whichever action wrote
                                ' it.
                                Case "export"
                                    exportAs = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                    saveFormat = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "msg"
                                    'replace \n with vbcrlf when reading in the messagebody
                                    msgBody = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1).Replace("\n", vbCrLf)
                                Case "smtpserver"
                                    smtpServer = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "smtpport"
                                    ' The port text is converted to Integer implicitly; when the
                                    ' key is missing, the port stays at the default of 25 set
                                    ' above.
                                    smtpPort = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "smtpauthentication"
                                    smtpAuth = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "smtpuser"
                                    smtpUser = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "smtppassword"
                                    smtpPass = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "fromaddress"
                                    emailFrom = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "attachmentfilename"
                                    attachmentfilename = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "requestreadreceipt"
                                    requestReadReciept = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "pdfPassword"
                                    ' tempPDFPass is later copied into both the e-mail options and
                                    ' the save options.
                                    tempPDFPass = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "saveas"
                                    ' The path is split at its last backslash, with everything
                                    ' before it as the directory. For example, "D:\out\x.pdf"
                                    ' gives file "x.pdf" and directory "D:\out". A value with no
                                    ' backslash becomes the file name and leaves the directory
                                    ' empty.
                                    tempPath = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                    DelimArray = tempPath.Split(CChar("\"))
                                    saveFileName = DelimArray(DelimArray.Length - 1)
                                    saveAs = tempPath.Substring(0, tempPath.Length - saveFileName.Length).TrimEnd(CChar("\"))
                                Case "SaveSupressIfNoRecords"
                                    saveSupressIfNoRecords = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "printername"
                                    printerName = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "printorientation"
                                    printOrientation = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                Case "PrintSupressIfNoRecords"
                                    printSupressIfNoRecords = CBool(str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                Case "logfile"
                                    ' In the free version the logfile key is ignored, so
                                    ' LoggingEnabled stays False and the log path stays empty.
                                    If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                                        tempLogging = True
                                        tempPath = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1)
                                        DelimArray = tempPath.Split(CChar("\"))
                                        logFil = DelimArray(DelimArray.Length - 1)
                                        logDir = tempPath.Substring(0, tempPath.Length - logFil.Length).TrimEnd(CChar("\"))
                                    End If
                                Case Else
                                    ' Any other key containing "param" marks the action as having
                                    ' parameters. Their names and values are read separately by
                                    ' readSolutionV1_getParameters.
                                    If str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(0).IndexOf("param") <> -1 Then
                                        actionParameters = True
                                    End If
                            End Select 'END actions
                        Next i
                        ' Fresh option objects are built with fixed constructor values for each
                        ' action line, so no object is shared between actions. The values parsed
                        ' from the line are copied in below.
                        viewerOptions(0) = New viewerOptionList(True, True, True, True, True, True, True, True, True, True, 1, True, True, True, True, False, False, 0)
                        emailOptions(0) = New emailOptionList("", "", "", "", "", "", "", "", 25, False, "", "", "", False, "", True, False)
                        saveOptions(0) = New saveOptionList("", "", "", "", True)
                        printOptions(0) = New printOptionList("", "Portrait", True)
                        ' The array grows so that its last slot is this action's index, and the
                        ' slots already filled are kept.
                        ReDim Preserve TempActionList(actionindex)
                        TempActionList(actionindex) = New actionList(0, "", "", "", True, False, "", "", "", "", False, False, "", viewerOptions(0), emailOptions(0), saveOptions(0), printOptions(0), False, "", "")
                        If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                            With viewerOptions(0)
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
                        With emailOptions(0)
                            .AttachmentFormat = exportAs
                            .Body = msgBody
                            .Recipients = recip
                            .Subject = subj
                            .CC = ccmail
                            .BCC = bccmail
                            .SMTPServer = smtpServer
                            .SMTPPort = smtpPort
                            .SMTPAuthentication = smtpAuth
                            .SMTPUser = smtpUser
                            .SMTPPassword = smtpPass
                            .FromAddress = emailFrom
                            .AttachmentFileName = attachmentfilename
                            ' Boolean.Parse accepts "True" or "False" in any letter case; any
                            ' other stored text throws here and ends the whole parse.
                            .requestreadreceipt = Boolean.Parse(requestReadReciept)
                            .pdfPassword = tempPDFPass
                            .EmailSupressIfNoRecords = emailSuppressIfNoRecords
                            .UseSSL = useSSL
                        End With
                        With saveOptions(0)
                            .DestinationDirectory = saveAs
                            .FileFormat = saveFormat
                            .FileName = saveFileName
                            ' The save options get the same pdfPassword as the e-mail options,
                            ' since the file keeps only one.
                            .pdfPassword = tempPDFPass
                            .SaveSupressIfNoRecords = saveSupressIfNoRecords
                        End With
                        With printOptions(0)
                            .PrinterName = printerName
                            .PrintOrientation = printOrientation
                            .PrintSupressIfNoRecords = printSupressIfNoRecords
                        End With

                        With TempActionList(actionindex)
                            ' The ID is the position of this line among the action lines, counted
                            ' from 0, whatever ID the action had when it was saved.
                            ' readSolutionV1_getParameters and readSolutionV1_getAuth count lines
                            ' the same way, so their actionID values match these IDs.
                            .ID = actionindex
                            .Action = reportAction
                            .DatabaseLogin = dbauth
                            .DatabaseServer = dbserver
                            .DatabaseDB = dbdb
                            .DatabasePassword = dbpass
                            .DatabaseUser = dbuser
                            .DatabaseMulti = dbmulti
                            .DisplayName = dispName
                            .FileName = filename
                            .FileType = filetype
                            .DiscardSavedData = discardSavedData
                            .ParametersSpecified = actionParameters
                            .ViewerOptions = viewerOptions(0)
                            .EmailOptions = emailOptions(0)
                            .SaveOptions = saveOptions(0)
                            .PrintOptions = printOptions(0)
                            .LoggingEnabled = tempLogging
                            .LogDirectory = logDir
                            .LogFileName = logFil
                        End With
                        actionindex = actionindex + 1
                    End If
                End If
            End While
            ' The returned array always has at least one slot.
            Return TempActionList
        End Function

        ''' <summary>
        ''' Collects every "param[Name]=Value" pair from the action lines. Each pair becomes a
        ''' parameterList tied to the position of its line, with prompt "UNDEFINED", type "0" and
        ''' multiple False. When no parameter is found, the one-slot array comes back with its slot
        ''' still Nothing.
        ''' </summary>
        Public Shared Function readSolutionV1_getParameters(ByVal ms As MemoryStream) As Array
            Dim TempParameterList(0) As parameterList
            Dim InStream As New StreamReader(ms)
            Dim str As String
            Dim actionindex As Integer = 0, paramindex As Integer = 0, leftParan As Integer, rightParan As Integer, paramName As String
            ' The shared stream is rewound because readSolutionV1 has just read it to the end.
            InStream.BaseStream.Seek(0, SeekOrigin.Begin)
            While (InStream.Peek() > -1)
                str = InStream.ReadLine()
                If Not str Is Nothing And Trim(str) <> "" And str.Length > 1 Then
                    If Not str.StartsWith(";") Then
                        For i As Integer = 0 To (str.Split(CChar("?"))(1).Split(CChar("&")).GetUpperBound(0))
                            ' StartsWith is used here, so keys such as "pdfPassword" that only
                            ' contain "param" further along are not taken as parameters.
                            If str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(0).StartsWith("param") Then
                                ' The name lies between the first '[' and the first ']' of the
                                ' key. For example, "param[Region]=West" gives the name "Region"
                                ' and the value "West".
                                leftParan = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(0).IndexOf("[")
                                rightParan = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(0).IndexOf("]")
                                paramName = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(0).Substring(leftParan + 1, rightParan - leftParan - 1)
                                ' The array grows by one slot for each parameter found, and
                                ' earlier entries are kept.
                                ReDim Preserve TempParameterList(paramindex)
                                TempParameterList(paramindex) = New parameterList(actionindex, paramName, "UNDEFINED", "0", False, str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1))
                                paramindex = paramindex + 1
                            End If
                        Next i
                        ' The counter moves on for every action line, even lines without
                        ' parameters, so actionindex matches the ID that readSolutionV1 gives the
                        ' same line.
                        actionindex = actionindex + 1
                    End If
                End If
            End While
            Return TempParameterList
        End Function

        ''' <summary>
        ''' Reads the ";NAME=value" lines and sets the workspace flags on TempSettingsList(0),
        ''' changing the caller's settings object and returning the same array. Slot 0 must already
        ''' hold a settings object. Lines without '=', such as the header markers, give names that
        ''' match no case and are ignored.
        ''' </summary>
        Public Shared Function readSolutionV1_getSettings(ByRef ms As MemoryStream, ByRef TempSettingsList As Array) As Array
            Dim InStream As New StreamReader(ms)
            Dim str As String, commentLine As String, settingName As String
            InStream.BaseStream.Seek(0, SeekOrigin.Begin)
            While (InStream.Peek() > -1)
                str = InStream.ReadLine()
                If str.StartsWith(";") Then
                    ' The setting name is the text after the leading ';' and before the first '='.
                    commentLine = str.Split(CChar("="))(0)
                    settingName = commentLine.Substring(1, commentLine.Length - 1)
                    Select Case settingName
                        ' The writer emits ";WORKSPACE_MODE=FALSE" when no view mode is set, and
                        ' this case stores that value in WorkspaceModeDetails, so all three mode
                        ' flags end up False.
                        Case "WORKSPACE_MODE"
                            If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                                ' The text after '=' ("TRUE" or "FALSE") is converted to Boolean
                                ' implicitly. In the free version every workspace line is ignored.
                                TempSettingsList(0).WorkspaceModeDetails = str.Split(CChar("="))(1)
                            End If
                        Case "WORKSPACE_MODEDETAILS"
                            If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                                TempSettingsList(0).WorkspaceModeDetails = str.Split(CChar("="))(1)
                            End If
                        Case "WORKSPACE_MODELARGEICONS"
                            If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                                TempSettingsList(0).WorkspaceModeLargeIcons = str.Split(CChar("="))(1)
                            End If
                        Case "WORKSPACE_MODESMALLICONS"
                            If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                                TempSettingsList(0).WorkspaceModeSmallIcons = str.Split(CChar("="))(1)
                            End If
                    End Select
                End If
            End While
            Return TempSettingsList
        End Function

        ''' <summary>
        ''' Parses the "multidb[DB]=user~pass" entries into MultiDbAuthentication objects tied to
        ''' the position of their action line. In the free version the stream is not read, and a
        ''' one-slot array holding Nothing is returned, which is the same result as a file with no
        ''' entries.
        ''' </summary>
        Public Shared Function readSolutionV1_getAuth(ByVal ms As MemoryStream) As Array
            Dim tmpMultiDBAuth(0) As MultiDbAuthentication
            If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                Dim InStream As New StreamReader(ms)
                Dim str As String
                Dim multiDBindex As Integer = 0, leftParan As Integer, rightParan As Integer, paramName As String
                Dim actionindex As Integer = 0
                ' The shared stream is rewound because the earlier parsers leave it at the end.
                InStream.BaseStream.Seek(0, SeekOrigin.Begin)
                While (InStream.Peek() > -1)
                    str = InStream.ReadLine()
                    If Not str Is Nothing And Trim(str) <> "" And str.Length > 1 Then
                        If Not str.StartsWith(";") Then

                            For i As Integer = 0 To (str.Split(CChar("?"))(1).Split(CChar("&")).GetUpperBound(0))
                                'multidb[DB1]=user~pass&
                                If str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(0).StartsWith("multidb") Then
                                    leftParan = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(0).IndexOf("[")
                                    rightParan = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(0).IndexOf("]")
                                    ' The database name lies between the first '[' and the first
                                    ' ']' of the key.
                                    paramName = str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(0).Substring(leftParan + 1, rightParan - leftParan - 1)
                                    ReDim Preserve tmpMultiDBAuth(multiDBindex)
                                    ' The value must contain '~': the text before it becomes the
                                    ' user and the text after it becomes the password.
                                    tmpMultiDBAuth(multiDBindex) = New MultiDbAuthentication(actionindex, paramName, str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1).Split(CChar("~"))(0), str.Split(CChar("?"))(1).Split(CChar("&"))(i).Split(CChar("="))(1).Split(CChar("~"))(1))
                                    multiDBindex = multiDBindex + 1
                                End If
                            Next i
                            ' The counter moves on for each action line, in step with the IDs that
                            ' readSolutionV1 assigns.
                            actionindex = actionindex + 1

                        End If
                    End If
                End While
            End If
            Return tmpMultiDBAuth
        End Function

        ''' <summary>
        ''' Loads a solution file into the four ByRef arrays. It reads the first line to detect a
        ''' header, copies the bytes after the header into memory, decrypts them when the header
        ''' calls for it, and runs the settings, action, parameter and auth parsers on the same
        ''' stream. It returns True; a missing file, decryption errors and parse errors reach the
        ''' caller as exceptions.
        ''' </summary>
        Public Shared Function readSolution(ByVal filePath As String, ByRef actList As Array, ByRef parmList As Array, ByRef setList As Array, ByRef authList As Array) As Boolean
            'Read the file into a memorystream and get the solution data
            Dim settingsFromReader(0) As settingsList


            'setting values to default
            settingsFromReader(0) = New settingsList(False, False, False, False, False, "")

            ' Open mode makes a missing file throw here.
            Dim solutionFile As New FileStream(filePath, FileMode.Open, FileAccess.Read)
            Dim ms As MemoryStream
            ' The buffer starts at the size of the whole file. An empty file gives a zero-length
            ' array, no first line, and an empty body.
            Dim actionLines(CInt(solutionFile.Length - 1)) As Byte
            ' The StreamReader is used only to read the first line. Its buffering moves the
            ' FileStream position by an unknown amount, so each branch below sets Position
            ' explicitly before reading.
            Dim inStream As New StreamReader(solutionFile)
            If inStream.Peek() > -1 Then
                Dim setLine As String = ""
                setLine = inStream.ReadLine
                Select Case setLine
                    Case ";ENCRYPTED"
                        ' ";ENCRYPTED" plus CR+LF is 12 bytes, so the buffer shrinks to Length-12
                        ' bytes and is filled from offset 12. For example, a 112-byte file yields
                        ' a 100-byte body.
                        ReDim Preserve actionLines(CInt(solutionFile.Length - 13))
                        solutionFile.Position = 12
                        solutionFile.Read(actionLines, 0, CInt(solutionFile.Length - 12))
                        If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                            settingsFromReader(0).Encrypted = True
                        End If
                    Case ";PASSWORD"
                        ' ";PASSWORD" plus CR+LF is 11 bytes, so the body is the remaining
                        ' Length-11 bytes starting at offset 11.
                        ReDim Preserve actionLines(CInt(solutionFile.Length - 12))
                        solutionFile.Position = 11
                        solutionFile.Read(actionLines, 0, CInt(solutionFile.Length - 11))
                        If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                            ' The password comes from Crypt.GetPassword. In the free version
                            ' Password stays empty, so the body is not decrypted and is parsed as
                            ' it is.
                            settingsFromReader(0).Password = Crypt.GetPassword(False)
                        End If
                    Case Else
                        ' With no header the first line is part of the body, so the read starts
                        ' again from byte 0 and copies the whole file.
                        solutionFile.Position = 0
                        solutionFile.Read(actionLines, 0, CInt(solutionFile.Length))
                End Select
            End If
            ' After Write, ms is positioned at its end, which is why every parser seeks to the
            ' start before reading.
            ms = New MemoryStream(actionLines.Length)
            ms.Write(actionLines, 0, actionLines.Length)
            solutionFile.Close()
            Dim sMem As MemoryStream
            ' The fixed built-in key is the same string that writeSolutionV1 passes to
            ' Crypt.WriteSolutionEncrypted for Encrypted solutions.
            If settingsFromReader(0).Encrypted = True Then
                sMem = Crypt.DecryptSolution(ms, "SOLUTION_KEY_PLACEHOLDER")
                ' Each parser rewinds the stream and none of them closes it, so all four can read
                ' the same decrypted data one after another.
                setList = readSolutionV1_getSettings(sMem, settingsFromReader)
                actList = readSolutionV1(sMem)
                parmList = readSolutionV1_getParameters(sMem)
                authList = readSolutionV1_getAuth(sMem)
                sMem.Close()
            ElseIf settingsFromReader(0).Password <> "" Then
                sMem = Crypt.DecryptSolution(ms, settingsFromReader(0).Password)
                setList = readSolutionV1_getSettings(sMem, settingsFromReader)
                actList = readSolutionV1(sMem)
                parmList = readSolutionV1_getParameters(sMem)
                authList = readSolutionV1_getAuth(sMem)
                sMem.Close()
            Else
                ' Plaintext bodies are parsed straight from ms, without a second stream.
                setList = readSolutionV1_getSettings(ms, settingsFromReader)
                actList = readSolutionV1(ms)
                parmList = readSolutionV1_getParameters(ms)
                authList = readSolutionV1_getAuth(ms)
            End If
            settingsFromReader = Nothing
            ' ms is closed in every branch here; the decrypted stream was already closed inside
            ' its branch.
            ms.Close()
            Return True
        End Function

        ''' <summary>
        ''' Looks up a single setting in Formats.xml next to the executing assembly, reading the
        ''' column named Setting from the first row of the table named ExportFormatType. It returns
        ''' DefaultValue in the free version, when the table has no rows, or when loading or lookup
        ''' throws. If the license check itself throws, it returns an empty string.
        ''' </summary>
        Public Shared Function readFormatsConfigFile(ByVal ExportFormatType As String, ByVal Setting As String, ByVal DefaultValue As String) As String
            Dim ReturnString As String = ""
            Try
                If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                    Dim xmlDataset As New DataSet
                    Try
                        ' The file path is built from the folder of the running assembly, not from
                        ' the current directory.
                        xmlDataset.ReadXml(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\Formats.xml")
                        ' A missing table makes Tables(name) return Nothing, and the
                        ' NullReferenceException that follows is caught, so DefaultValue is
                        ' returned.
                        If xmlDataset.Tables(ExportFormatType).Rows.Count > 0 Then
                            ' A missing column throws and falls back to DefaultValue, but a DBNull
                            ' cell becomes an empty string, not the default.
                            ReturnString = xmlDataset.Tables(ExportFormatType).Rows(0).Item(Setting).ToString
                        Else
                            ReturnString = DefaultValue
                        End If
                    Catch ex As Exception
                        ReturnString = DefaultValue
                    End Try
                Else
                    ReturnString = DefaultValue
                End If
            Catch ex As Exception

            End Try
            Return ReturnString
        End Function

        'searches for text of the form %MYVARIABLE% and replaces with the relevant replacement string passed in
        Public Shared Function replaceVariables(ByVal ActiveActionList As Array, ByVal replacements As String) As Object
            ' In the free version the array is returned unchanged. Otherwise stringReplace is
            ' applied in place to the listed text fields of each non-Nothing action, and the same
            ' array is returned.
            If Not licenseFunctions.getLicensedVersion = "Selroro (Free Version)" Then
                Dim i As Integer
                For i = 0 To ActiveActionList.GetUpperBound(0)
                    If Not ActiveActionList(i) Is Nothing Then
                        ActiveActionList(i).DisplayName = stringReplace(ActiveActionList(i).DisplayName, replacements)
                        ActiveActionList(i).DatabasePassword = stringReplace(ActiveActionList(i).DatabasePassword, replacements)
                        ActiveActionList(i).DatabaseUser = stringReplace(ActiveActionList(i).DatabaseUser, replacements)
                        ActiveActionList(i).FileName = stringReplace(ActiveActionList(i).FileName, replacements)
                        ActiveActionList(i).LogDirectory = stringReplace(ActiveActionList(i).LogDirectory, replacements)
                        ActiveActionList(i).LogFileName = stringReplace(ActiveActionList(i).LogFileName, replacements)
                        ActiveActionList(i).EmailOptions.Body = stringReplace(ActiveActionList(i).EmailOptions.Body, replacements)
                        ActiveActionList(i).EmailOptions.FromAddress = stringReplace(ActiveActionList(i).EmailOptions.FromAddress, replacements)
                        ActiveActionList(i).EmailOptions.Recipients = stringReplace(ActiveActionList(i).EmailOptions.Recipients, replacements)
                        ActiveActionList(i).EmailOptions.SMTPPassword = stringReplace(ActiveActionList(i).EmailOptions.SMTPPassword, replacements)
                        ' The numeric port is passed to stringReplace as text, and the result is
                        ' converted back implicitly, so a token that does not expand to a number
                        ' throws here.
                        ActiveActionList(i).EmailOptions.SMTPPort = stringReplace(ActiveActionList(i).EmailOptions.SMTPPort, replacements)
                        ActiveActionList(i).EmailOptions.SMTPServer = stringReplace(ActiveActionList(i).EmailOptions.SMTPServer, replacements)
                        ActiveActionList(i).EmailOptions.SMTPUser = stringReplace(ActiveActionList(i).EmailOptions.SMTPUser, replacements)
                        ActiveActionList(i).EmailOptions.Subject = stringReplace(ActiveActionList(i).EmailOptions.Subject, replacements)
                        ActiveActionList(i).EmailOptions.AttachmentFileName = stringReplace(ActiveActionList(i).EmailOptions.AttachmentFileName, replacements)
                        ActiveActionList(i).SaveOptions.DestinationDirectory = stringReplace(ActiveActionList(i).SaveOptions.DestinationDirectory, replacements)
                        ActiveActionList(i).SaveOptions.FileName = stringReplace(ActiveActionList(i).SaveOptions.FileName, replacements)
                        ' FileName goes through stringReplace a second time, so any %NAME% token
                        ' produced by the first pass is expanded as well.
                        ActiveActionList(i).SaveOptions.FileName = stringReplace(ActiveActionList(i).SaveOptions.FileName, replacements)
                        ActiveActionList(i).PrintOptions.PrinterName = stringReplace(ActiveActionList(i).PrintOptions.PrinterName, replacements)
                    End If
                Next
            End If
            Return ActiveActionList
        End Function

        'replaces variables in the parameter values with the relevant replacement strings passed in
        Public Shared Function replaceVariables_Parameters(ByVal ActiveParameterList As Array, ByVal replacements As String) As Object
            ' In the free version parameter values are left as they are. Otherwise each
            ' non-Nothing parameter's Value is expanded in place with the same rules as the action
            ' fields.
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
        ''' Expands tokens in inputString in one of two modes. If the text contains "%{", it is
        ''' treated as expression mode and only the %{...}% parts are evaluated; otherwise the
        ''' built-in %NAME% tokens are replaced first, then the caller's name=value pairs. The two
        ''' modes never run on the same call.
        ''' </summary>
        Public Shared Function stringReplace(ByVal inputString As String, ByVal replacements As String) As Object
            If inputString.Contains("%{") Then
                Dim tempString As String = inputString
                inputString = ""
                ' The split removes the "%{" markers. For example, "Rep_%{1+1}%.pdf" gives the
                ' pieces "Rep_" and "1+1}%.pdf", and the second piece becomes the evaluated result
                ' of "1+1" followed by ".pdf".
                Dim aTokens() As String = Split(tempString, "%{", , CompareMethod.Text)
                For Each s As String In aTokens

                    If s.Contains("}%") Then
                        inputString = inputString + Evaluator.Evaluate(Left(s, s.IndexOf("}"))).Replace("/", "-")
                        inputString = inputString + s.Substring(s.IndexOf("}%") + 2)
                    Else
                        inputString = inputString + s
                    End If

                Next
            Else
                ' The month, day and year are joined without padding, so month 3 and day 5 give
                ' "3-5-" followed by the four-digit year.
                inputString = inputString.Replace("%CURRENT_DATE%", DateTime.Now.Month.ToString + "-" + DateTime.Now.Day.ToString + "-" + DateTime.Now.Year.ToString)
                ' The current-culture date and time text has each '/' replaced by '-'.
                inputString = inputString.Replace("%CURRENT_DATE_TIME%", CStr(DateTime.Now).Replace("/", "-"))
                ' Token order does not cause clashes: "%CURRENT_DAY_NUMBER%" ends in '%', so it is
                ' never found inside "%CURRENT_DAY_NUMBER_LEADING_ZERO%", and the same holds for
                ' the month tokens.
                inputString = inputString.Replace("%CURRENT_DAY_NUMBER%", DateTime.Now.Day)
                inputString = inputString.Replace("%CURRENT_DAY_NUMBER_LEADING_ZERO%", DateTime.Now.ToString("dd"))
                ' The DayOfWeek value is converted to text implicitly, which in VB gives its
                ' number: 0 for Sunday up to 6 for Saturday.
                inputString = inputString.Replace("%CURRENT_DAY_OF_WEEK%", DateTime.Now.DayOfWeek)
                ' The hour, minute and second are written without leading zeros; the hour runs
                ' from 0 to 23.
                inputString = inputString.Replace("%CURRENT_HOUR%", DateTime.Now.Hour)
                inputString = inputString.Replace("%CURRENT_MINUTE%", DateTime.Now.Minute)
                inputString = inputString.Replace("%CURRENT_MONTH_NAME%", DateTime.Now.ToString("MMMM"))
                inputString = inputString.Replace("%CURRENT_MONTH_NUMBER%", DateTime.Now.Month)
                inputString = inputString.Replace("%CURRENT_MONTH_NUMBER_LEADING_ZERO%", DateTime.Now.ToString("MM"))
                inputString = inputString.Replace("%CURRENT_SECOND%", DateTime.Now.Second)
                ' "t" is the current culture's short time pattern, and "MMMM" gives the culture's
                ' full month name.
                inputString = inputString.Replace("%CURRENT_TIME%", DateTime.Now.ToString("t"))
                inputString = inputString.Replace("%CURRENT_YEAR%", DateTime.Now.ToString("yyyy"))
                inputString = inputString.Replace("%COMPUTER_NAME%", Dns.GetHostName)
                inputString = inputString.Replace("%USER_NAME%", systemFunctions.GetUserName)

                ' replacements holds "name=value" entries joined by ';', and each entry replaces
                ' "%name%" with its value. For example, "REGION=West;TEAM=Blue" turns
                ' "%REGION%-%TEAM%" into "West-Blue". Entries without '=' are skipped, and text
                ' after a second '=' in an entry is dropped.
                If replacements <> "" Then
                    ' More than one entry is handled by the loop; a single entry, with no ';',
                    ' goes to the Else branch below, which does the same replacement.
                    If replacements.Split(CChar(";")).GetUpperBound(0) > 0 Then
                        Dim replacement As String = ""
                        For Each replacement In replacements.Split(CChar(";"))
                            ' Any error in one entry is ignored, and the loop moves on to the next
                            ' entry.
                            Try
                                If replacement.Split(CChar("=")).Length > 1 Then
                                    inputString = inputString.Replace("%" + replacement.Split(CChar("="))(0) + "%", replacement.Split(CChar("="))(1))
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    Else
                        Try
                            If replacements.Split(CChar("=")).Length > 1 Then
                                inputString = inputString.Replace("%" + replacements.Split(CChar("="))(0) + "%", replacements.Split(CChar("="))(1))
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
            Return inputString
        End Function

        ''' <summary>
        ''' Makes an independent copy by serialising obj to memory with BinaryFormatter and
        ''' deserialising it again. obj and every object it references must be marked serializable,
        ''' or Serialize throws.
        ''' </summary>
        Public Shared Function DeepCopy(ByVal obj As Object) As Object
            Dim m As New System.IO.MemoryStream()
            Dim b As New BinaryFormatter()
            b.Serialize(m, obj)
            m.Flush()
            ' The position must go back to 0 after Serialize leaves it at the end; otherwise
            ' Deserialize would start reading past the data.
            m.Position = 0L

            DeepCopy = b.Deserialize(m)
            m.Close()
        End Function
    End Class
End Namespace
