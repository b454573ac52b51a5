' The solution file, variables, log, encryption and licence jobs of fileIO, Crypt and
' licenseFunctions, run as the free edition.
Public Class SolutionFileTests
    ''' <summary>
    ''' Builds three actions, one each of the "E-mail", "Save" and "Print" kinds, all sharing one
    ''' viewer option object. Only the first has a user, password, database and host, so the round
    ''' trip and the masking have values to check. Each call makes new objects, so a test can change
    ''' them without touching another.
    ''' </summary>
    Private Shared Function Actions() As actionList()
        Dim viewer As New viewerOptionList(True, True, True, True, True, True, True, True, True, True, 1, True, True, True, True, False, False, 0)
        Return {
            New actionList(0, "Mail", "C:\Reports\orders.rpt", "Crystal Report", True, True, "reader", "secret", "sales", "dbhost", True, True, "E-mail", viewer,
                           New emailOptionList("to@example.com", "Monthly", "cc@example.com", "bcc@example.com", "Line one" & vbCrLf & "Line two", "Separated Values (CSV)",
                                               "127.0.0.1", "from@example.com", 2525, True, "mailer", "mailpass", "orders.csv", True, "pdfpass", False, True),
                           New saveOptionList("Separated Values (CSV)", "", "", "pdfpass", True), New printOptionList("", "Portrait", True), False, "", ""),
            New actionList(1, "Keep", "C:\Reports\stock.rpt", "Crystal Report", False, False, "", "", "", "", False, False, "Save", viewer,
                           New emailOptionList("", "", "", "", "", "Text (TXT)", "", "", 25, False, "", "", "", False, "", True, False),
                           New saveOptionList("Text (TXT)", "C:\Out", "stock.txt", "", False), New printOptionList("", "Portrait", True), False, "", ""),
            New actionList(2, "Paper", "C:\Reports\stock.rpt", "Crystal Report", False, False, "", "", "", "", True, True, "Print", viewer,
                           New emailOptionList("", "", "", "", "", "Adobe Acrobat (PDF)", "", "", 25, False, "", "", "", False, "", True, False),
                           New saveOptionList("Adobe Acrobat (PDF)", "", "", "", True), New printOptionList("Office", "Landscape", False), False, "", "")}
    End Function

    ''' <summary>
    ''' Compares each public field of expected and actual through reflection. Fields whose type is
    ''' in the Selroro.Common namespace are skipped, which is why the nested option lists are
    ''' compared by separate calls.
    ''' </summary>
    Private Shared Sub AssertSameValues(ByVal expected As Object, ByVal actual As Object)
        For Each field In expected.GetType().GetFields()
            If field.FieldType.Namespace <> "Selroro.Common" Then Assert.Equal(field.GetValue(expected), field.GetValue(actual))
        Next
    End Sub

    <Fact>
    Public Sub WriteSolutionV1ThenReadSolutionGivesEveryFieldBack()
        ' A new folder per test keeps this solution file apart from the files of other tests.
        Dim folder As String = NewFolder()
        Dim written As actionList() = Actions()
        Dim parameters As parameterList() = {New parameterList(0, "Region", "Region", "0", True, "North,South"), New parameterList(2, "From", "From", "0", False, "2026-01-01:2026-03-31")}
        Dim auth As MultiDbAuthentication() = {New MultiDbAuthentication(0, "sales", "salesuser", "salespass")}
        ' One settings entry and one per-database login are written along with the actions and
        ' parameters.
        fileIO.writeSolutionV1(written, parameters, {New settingsList(False, True, False, False, False, "")}, auth, Path.Combine(folder, "solution.txt"))

        ' readSolution fills these ByRef arrays, so they start as Nothing.
        Dim actionsRead As Array = Nothing, parametersRead As Array = Nothing, settingsRead As Array = Nothing, authRead As Array = Nothing
        fileIO.readSolution(Path.Combine(folder, "solution.txt"), actionsRead, parametersRead, settingsRead, authRead)

        Assert.Equal(3, actionsRead.Length)
        For i As Integer = 0 To 2
            AssertSameValues(written(i), actionsRead(i))
        Next
        ' AssertSameValues skips nested option lists, so the one list each action kind depends on
        ' is compared here.
        AssertSameValues(written(0).EmailOptions, actionsRead(0).EmailOptions)
        AssertSameValues(written(1).SaveOptions, actionsRead(1).SaveOptions)
        AssertSameValues(written(2).PrintOptions, actionsRead(2).PrintOptions)
        ' Parameters are compared as action id, name and value joined by spaces. The second
        ' parameter keeps action id 2, which ties it to the print action.
        Assert.Equal({"0 Region North,South", "2 From 2026-01-01:2026-03-31"}, parametersRead.Cast(Of parameterList).Select(Function(p) p.actionID & " " & p.ParameterName & " " & p.Value))
        ' The free edition reads no per-database logins.
        Assert.Null(authRead(0))
    End Sub

    <Fact>
    Public Sub WriteDebugUnloadListsActionsWithPasswordsMasked()
        Dim dumpFile As String = Path.Combine(NewFolder(), "debug.txt")
        fileIO.writeDebugUnload(Actions(), {New parameterList(0, "Region", "Region", "0", True, "North")}, dumpFile)
        Dim lines As String() = File.ReadAllLines(dumpFile)
        Assert.Equal("[Action List]", lines(0))
        ' The dump joins a subset of the action's fields with "&" in its own order. The database
        ' password is shown as eight asterisks.
        Assert.StartsWith("0&Mail&C:\Reports\orders.rpt&Crystal Report&True&reader&********&sales&dbhost&True&E-mail&", lines(1))
        Assert.DoesNotContain("secret", lines(1))
        ' Parameters appear on lines of their own in the same "&"-joined form. Contains on the
        ' array needs the whole line to match exactly.
        Assert.Contains("0&Region&Region&0&True&North", lines)
    End Sub

    <Fact>
    Public Sub ReadSolutionOfAPasswordFileAsksNothingInTheFreeEdition()
        Dim folder As String = NewFolder()
        ' The file starts with a ";PASSWORD" line, followed by one SaveReport line whose saveas
        ' value gives the folder and the file name.
        File.WriteAllText(Path.Combine(folder, "solution.txt"), ";PASSWORD" & vbCrLf & "SaveReport[Keep]=C:\Reports\stock.rpt?saveas=C:\Out\stock.txt&" & vbCrLf)
        Dim actionsRead As Array = Nothing, parametersRead As Array = Nothing, settingsRead As Array = Nothing, authRead As Array = Nothing

        ' HandlingWindows counts the windows opened while the file is read. Zero means no prompt
        ' or message box appeared, and the stored password stays empty.
        Assert.Equal(0, HandlingWindows(Sub() fileIO.readSolution(Path.Combine(folder, "solution.txt"), actionsRead, parametersRead, settingsRead, authRead)))
        Assert.Equal("", settingsRead(0).Password)
        Assert.Equal("stock.txt", actionsRead(0).SaveOptions.FileName)
    End Sub

    <Fact>
    Public Sub StringReplaceFillsVariablesAndExpressions()
        ' %CURRENT_YEAR% and %USER_NAME% come from the clock and the environment. %Client% comes
        ' from the name=value list, and its slash is kept as it is.
        Assert.Equal("Acme/West " & Date.Now.ToString("yyyy") & " " & Environment.UserName, fileIO.stringReplace("%Client% %CURRENT_YEAR% %USER_NAME%", "Client=Acme/West"))
        ' Pairs are separated by ";", and the trailing space after %Count% survives the
        ' replacement.
        Assert.Equal("Acme 2 ", fileIO.stringReplace("%Client% %Count% ", "Client=Acme;Count=2"))
        ' A %{...}% pair holds an expression that is evaluated. A broken one such as "2+" becomes
        ' an empty string, not an error.
        Assert.Equal("Total 5 items", fileIO.stringReplace("Total %{2+3}% items", ""))
        Assert.Equal("Total  items", fileIO.stringReplace("Total %{2+}% items", ""))
        ' Only a closed %{...}% pair counts as an expression. The lone "%" before " {x}" stays
        ' literal text.
        Assert.Equal("5 of 100% {x}", fileIO.stringReplace("%{2+3}% of 100% {x}", ""))
    End Sub

    <Fact>
    Public Sub ReplaceVariablesLeavesActionsInTheFreeEdition()
        Dim list As actionList() = Actions()
        list(0).DisplayName = "%Client%"
        ' In the free edition the variable is left unreplaced, both in actions and in parameters.
        Assert.Equal("%Client%", fileIO.replaceVariables(list, "Client=Acme")(0).DisplayName)
        Dim parameters As parameterList() = {New parameterList(0, "Region", "Region", "0", False, "%Client%")}
        Assert.Equal("%Client%", fileIO.replaceVariables_Parameters(parameters, "Client=Acme")(0).Value)
    End Sub

    <Fact>
    Public Sub WriteLogFileWritesHeaderThenOneLinePerCall()
        ' The logs subfolder does not exist yet, so writeLogFile has to create it for this test to
        ' pass.
        Dim logFile As String = NewFolder() & "\logs\run.csv"
        fileIO.writeLogFile(logFile, "C:\Reports\orders.rpt")
        fileIO.writeLogFile(logFile, "C:\Reports\stock.rpt")
        Dim lines As String() = File.ReadAllLines(logFile)
        ' Two calls give three lines: the header once, then one line per call.
        Assert.Equal(3, lines.Length)
        Assert.Equal("""Date"",""Time"",""File Name"",""User Name"",""Computer Name""", lines(0))
        ' Each line is quoted CSV. The date and time at the start vary, so only the end is
        ' checked, with the user and host names.
        Assert.EndsWith(""",""C:\Reports\stock.rpt"",""" & Environment.UserName & """,""" & Net.Dns.GetHostName() & """", lines(2))
    End Sub

    <Fact>
    Public Sub ReadFormatsConfigFileGivesTheDefaultInTheFreeEdition()
        ' Formats.xml is placed beside the assembly that holds fileIO. The file asks for 5, but
        ' the free edition returns the given default "1".
        Dim formats As String = Path.Combine(Path.GetDirectoryName(GetType(fileIO).Assembly.Location), "Formats.xml")
        File.WriteAllText(formats, "<Formats><PortableDocFormat><FirstPageNumber>5</FirstPageNumber></PortableDocFormat></Formats>")
        Try
            Assert.Equal("1", fileIO.readFormatsConfigFile("PortableDocFormat", "FirstPageNumber", "1"))
        Finally
            ' Deleting in Finally removes the file even when the assertion fails. Test
            ' parallelization is off, so no other test reads it in the meantime.
            File.Delete(formats)
        End Try
    End Sub

    <Fact>
    Public Sub DeepCopyGivesAnEqualSeparateCopy()
        Dim original As actionList() = Actions()
        ' NotSame on the nested email options shows that the copy reaches below the top level. The
        ' field checks then show that the values are equal.
        Dim copy As actionList() = fileIO.DeepCopy(original)
        Assert.NotSame(original(0).EmailOptions, copy(0).EmailOptions)
        AssertSameValues(original(0), copy(0))
        AssertSameValues(original(0).EmailOptions, copy(0).EmailOptions)
    End Sub

    <Fact>
    Public Sub EncryptedSolutionDecryptsWithItsPassword()
        Dim folder As String = NewFolder()
        Dim plain As New MemoryStream
        ' 38 is the byte length of this text in UTF-8, one byte per ASCII character.
        plain.Write(Text.Encoding.UTF8.GetBytes("SaveReport[Keep]=C:\Reports\stock.rpt?"), 0, 38)
        Using output As New FileStream(Path.Combine(folder, "solution.enc"), FileMode.Create)
            ' Using closes the file stream before the encrypted bytes are read back.
            Crypt.WriteSolutionEncrypted(plain, "open sesame", output)
        End Using
        Dim encrypted As New MemoryStream(File.ReadAllBytes(Path.Combine(folder, "solution.enc")))
        ' Decrypting with the same password gives back exactly the written text.
        Assert.Equal("SaveReport[Keep]=C:\Reports\stock.rpt?", New StreamReader(Crypt.DecryptSolution(encrypted, "open sesame")).ReadToEnd())
        ' DecryptFile, given only the path, returns an empty string for this file.
        Assert.Equal("", Crypt.DecryptFile(Path.Combine(folder, "solution.enc")))
    End Sub

    <Fact>
    Public Sub LicenceStaysTheFreeEdition()
        ' A key for another product name is rejected, and the version and company stay those of
        ' the free edition.
        Assert.False(licenseFunctions.validateLicense("1", "A", "Other product"))
        Assert.Equal("Selroro (Free Version)", licenseFunctions.getLicensedVersion())
        Assert.Equal("", licenseFunctions.getLicensedCompany())
    End Sub
End Class

Public Class PasswordDialogTests
    <Fact>
    Public Sub GetPasswordGivesTheTypedTextOnOkAndEmptyOnCancel()
        Dim password As String = Nothing
        ' The handler runs on the dialog once. It checks that the OK button has an image, types
        ' the password and clicks OK, so GetPassword returns the typed text.
        HandlingWindows(Sub() password = Crypt.GetPassword(False),
                        Sub(window)
                            Assert.NotNull(CType(window.Controls.Find("OK_Button", True)(0), Button).Image)
                            window.Controls.Find("txtPassword", True)(0).Text = "s3cret"
                            CType(window.Controls.Find("OK_Button", True)(0), Button).PerformClick()
                        End Sub)
        Assert.Equal("s3cret", password)
        ' With True passed and Cancel clicked, GetPassword returns an empty string, not Nothing.
        HandlingWindows(Sub() password = Crypt.GetPassword(True), Sub(window) CType(window.Controls.Find("Cancel_Button", True)(0), Button).PerformClick())
        Assert.Equal("", password)
    End Sub
End Class
