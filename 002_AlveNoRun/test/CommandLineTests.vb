''' <summary>The command-line jobs, each run as a user runs AlveNoRun.exe.</summary>
Public Class CommandLineTests

    ''' <summary>
    ''' The per-user Excel options key. The add-in test reads and writes its OPEN, OPEN1 and OPEN2
    ''' values.
    ''' </summary>
    Private Const EXCEL_OPTIONS As String = "Software\Microsoft\Office\16.0\Excel\Options"

    ''' <summary>
    ''' A .wmuser file as c_wmUser reads it: random-access records of 128 bytes, each text followed
    ''' by its checksum from c_wmUser's own checksum_new.
    ''' </summary>
    Public Shared Function WriteUserFile(fileName As String, licence As String) As String
        ' checksum_new is a non-public instance method, so it is fetched by reflection and invoked
        ' on a c_wmUser for the same file name.
        Dim checksum As Reflection.MethodInfo = GetType(c_wmUser).GetMethod("checksum_new", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' Built before FileOpen writes the file; it serves only as the target of the checksum
        ' call.
        Dim user As New c_wmUser(fileName)
        Dim f As Integer = FreeFile()
        ' A record length of -1 takes the default length for random access.
        FileOpen(f, fileName, OpenMode.Random, OpenAccess.Write, OpenShare.LockWrite, -1)
        ' Records count from 1. Each text takes an odd record and its checksum the next even one:
        ' header 1 at 1 and 2, header 2 at 3 and 4, the licence at 5 and 6.
        Dim record As Integer = 1
        For Each text As String In {"Header one", "support@timber-design.example   www.timber-design.example", licence}
            ' In random mode a String is written as a two-byte length followed by its characters.
            ' That is why byte 5 in the library test lies inside the first text.
            FilePut(f, text, record)
            ' Invoke returns Object, so the result is converted to an Integer and written as four
            ' bytes.
            FilePut(f, CInt(checksum.Invoke(user, {text})), record + 1)
            record += 2
        Next
        FileClose(f)
        Return fileName
    End Function

    ''' <summary>A process named EXCEL, as Excel's processes are.</summary>
    Private Shared Function StartExcelProcess(app As AppRun) As Process
        Dim excel As String = Path.Combine(app.Root, "EXCEL")
        ' The copy lies in Root, so Dispose removes it, and its process name is EXCEL.
        File.Copy("/bin/sleep", excel)
        Process.Start("chmod", "+x """ & excel & """").WaitForExit()
        ' Sleeps 120 seconds, longer than any wait in these tests. Callers kill it in Finally if
        ' the program has not ended it.
        Return Process.Start(excel, "120")
    End Function

    <Fact>
    Public Sub Help_ShowsTheArgumentsAndEndsWith0()
        Using app As New AppRun
            app.Start("-?")
            ' Press waits for the arguments window and repeats Return until it has gone.
            app.Press("^AlveNoRun CommandLine - Arguments$", "Return")
            Assert.Equal(0, app.Finish())
        End Using
    End Sub

    <Fact>
    Public Sub WrongUse_ShowsTheErrorUntilOKAndEndsWith1()
        Using app As New AppRun
            app.Start("-zz")
            app.WaitWindow("^Syntax error in argument 2:'-zz'$")
            app.ClickOK()
            Assert.Equal(1, app.Finish())

            ' A second run on the same instance keeps Output, folders and registry. Running with
            ' no arguments also ends with 1.
            app.Start()
            app.WaitWindow("^No Arguments provided$")
            app.ClickOK()
            Assert.Equal(1, app.Finish())
        End Using
    End Sub

    <Fact>
    Public Sub OpenWorkbook_LoadsTheCoreAddinThenOpensTheSheet()
        Using app As New AppRun
            ' An empty file is enough, since only its name is resolved in InstallDir. The regular
            ' expression checks the order of the logged Excel calls: core add-in, caption, open,
            ' activate the sheet, then visible.
            File.WriteAllText(Path.Combine(app.InstallDir, "book.xlsm"), "")
            Assert.Equal(0, app.Run("book.xlsm!Sheet1"))
            Assert.Matches("Open .*wm\.xla\s+Excel: Caption = AlveNo\s+Excel: Workbooks\.Open .*book\.xlsm\s+Excel: Activate book\.xlsm!Sheet1\s+Excel: Visible = True", app.Output.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub OpenWorkbook_UnknownFileOrNoExcel_EndsWith2()
        Using app As New AppRun
            app.Start("missing.xlsx")
            app.WaitWindow("^File not found: missing.xlsx$")
            ' The second window lists the search path, which must contain InstallDir's folder
            ' name.
            app.WaitWindow("^Searchpath: .*" & IO.Path.GetFileName(app.InstallDir))
            app.ClickOK()
            Assert.Equal(2, app.Finish())
        End Using
        ' Without Excel.dll in RunDir, exit code 2 comes from not reaching Excel instead of from a
        ' missing file.
        Using app As New AppRun(withExcel:=False)
            File.WriteAllText(Path.Combine(app.InstallDir, "book.xlsm"), "")
            app.Start("book.xlsm")
            app.WaitWindow("^Excel could not be reached$")
            app.ClickOK()
            Assert.Equal(2, app.Finish())
        End Using
    End Sub

    <Fact>
    Public Sub WMDataFile_IsHandedToTheWorkbookMacro()
        Using app As New AppRun
            Dim project As String = Path.Combine(app.InstallDir, "project.wmdat")
            File.WriteAllText(project, "")
            Assert.Equal(0, app.Run("project.wmdat"))
            ' The macro receives the full path of the data file, not the name given on the command
            ' line.
            Assert.Contains("Excel: Run wmprojectLoadFromDOTNET(" & project & ")", app.Output.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub RequiredAddins_OpenBeforeTheWorkbook_KeptOpenWithKeep()
        Using app As New AppRun
            File.WriteAllText(Path.Combine(app.InstallDir, "wm.xlam"), "")
            File.WriteAllText(Path.Combine(app.InstallDir, "addin.xla"), "")
            ' As the assertions show, wm.xlam replaces wm.xla as the first file opened, the -r:
            ' add-in opens before the workbook, and -keep leaves everything open, since no Close
            ' line appears.
            Assert.Equal(0, app.Run("-xlam", "-keep", "-ni", "-r:addin.xla", "addin.xla"))
            Assert.Matches("Open .*wm\.xlam\s+Excel: Caption = AlveNo\s+Excel: Workbooks\.Open .*addin\.xla\s+Excel: Activate addin\.xla\s+Excel: Visible", app.Output.ToString)
            Assert.DoesNotContain("Close", app.Output.ToString)
            ' A forced new instance is no start-up method to store.
            Assert.DoesNotContain("startNewInstance", app.UserConfig)

            ' A missing required add-in also ends with 2.
            app.Start("-r:nothere.xla")
            app.WaitWindow("^File not found: nothere.xla$")
            app.ClickOK()
            Assert.Equal(2, app.Finish())
        End Using
    End Sub

    <Fact>
    Public Sub InstallAddin_AddsTheNextOpenEntryOrReplacesTheSameFile()
        Using app As New AppRun
            ' With OPEN and OPEN1 already taken, a new file gets the next free name, OPEN2, and
            ' the existing values stay.
            app.SetValue("CurrentUser", EXCEL_OPTIONS, "OPEN", """/a/first.xlam""")
            app.SetValue("CurrentUser", EXCEL_OPTIONS, "OPEN1", """/a/second.xlam""")
            app.Start("-instaddin:/b/new.xlam")
            app.WaitWindow("^Addin added as key OPEN2$")
            app.ClickOK()
            Assert.Equal(0, app.Finish())
            Assert.Equal("""/a/second.xlam""", app.GetValue("CurrentUser", EXCEL_OPTIONS, "OPEN1"))
            Assert.Equal("""/b/new.xlam""", app.GetValue("CurrentUser", EXCEL_OPTIONS, "OPEN2"))

            ' A file with the same name in another folder replaces OPEN1 in place, so entries are
            ' matched by file name and not by full path.
            app.Start("-instaddin:/c/second.xlam")
            app.WaitWindow("^Addin newly set as key OPEN1$")
            app.ClickOK()
            Assert.Equal(0, app.Finish())
            Assert.Equal("""/c/second.xlam""", app.GetValue("CurrentUser", EXCEL_OPTIONS, "OPEN1"))

            ' SetValue makes sure the key's folder exists. The file is then overwritten with an
            ' empty values element, so the key exists without values and the first name, OPEN, is
            ' used.
            app.SetValue("CurrentUser", EXCEL_OPTIONS, "OPEN", "x")
            File.WriteAllText(app.RegistryFile("CurrentUser", EXCEL_OPTIONS), "<values/>")
            app.Start("-instaddin:/b/new.xlam")
            app.WaitWindow("^Addin added as key OPEN$")
            app.ClickOK()
            Assert.Equal(0, app.Finish())
            Assert.Equal("""/b/new.xlam""", app.GetValue("CurrentUser", EXCEL_OPTIONS, "OPEN"))
        End Using
    End Sub

    <Fact>
    Public Sub UserFile_IsInstalledIntoTheAlveNoFolder()
        Using app As New AppRun
            ' Written in Root, outside the per-user folder, so installing it means copying it.
            Dim userFile As String = WriteUserFile(Path.Combine(app.Root, "user.wmuser"), "Licencee Test GmbH")
            app.Start(userFile)
            app.WaitWindow("^Userfile Installed$")
            app.ClickOK()
            Assert.Equal(0, app.Finish())
            Dim installed As String = Path.Combine(app.AlveNoDir, "user.wmuser")
            Assert.Equal(File.ReadAllBytes(userFile), File.ReadAllBytes(installed))
            ' ben_user.ini must hold exactly a settings section with the installed path.
            Assert.Equal({"[settings]", "file=" & installed}, File.ReadAllLines(Path.Combine(app.AlveNoDir, "ben_user.ini")))
        End Using
    End Sub

    <Fact>
    Public Sub UserFileInfo_ShowsTheInstalledOrTheGivenFile()
        Using app As New AppRun
            Directory.CreateDirectory(app.AlveNoDir)
            Dim installed As String = WriteUserFile(Path.Combine(app.AlveNoDir, "user.wmuser"), "Installed Licencee")
            ' Sets up the state the install step leaves behind, so -info on its own shows this
            ' file.
            File.WriteAllLines(Path.Combine(app.AlveNoDir, "ben_user.ini"), {"[settings]", "file=" & installed})
            app.Start("-info")
            app.WaitWindow("Installed Licencee")
            ' A control named "[OK]" must show before Return is pressed in the window holding
            ' "Userfile".
            app.WaitWindow("^\[OK\]$")
            app.Press("^Userfile$", "Return")
            Assert.Equal(0, app.Finish())

            Dim other As String = WriteUserFile(Path.Combine(app.Root, "other.wmuser"), "Other Licencee")
            ' A file given together with -info is shown instead of the installed one.
            app.Start(other, "-info")
            app.WaitWindow("Other Licencee")
            app.Press("^Userfile$", "Return")
            Assert.Equal(0, app.Finish())
        End Using
    End Sub

    <Fact>
    Public Sub CheckDLLs_CountsTheCheckedFiles()
        Using app As New AppRun
            app.Start("-debug", "-dll:wmcalc.dll", "-dll:wmdraw.dll", "-wmdlls")
            ' Each of the two Press calls closes one OK window.
            app.WaitWindow("^6 DLL Files checked OK$")
            app.Press()
            app.Press()
            Assert.Equal(0, app.Finish())
        End Using
    End Sub

    <Fact>
    Public Sub CloseExcel_AsksOrQuitsTheExcelProcesses()
        Using app As New AppRun
            Dim excel As Process = StartExcelProcess(app)
            Try
                ' No Excel matches this argument, so the message appears and the EXCEL process
                ' keeps running.
                app.Start("-x:123")
                app.WaitWindow("^No Excel found$")
                app.ClickOK()
                Assert.Equal(0, app.Finish())
                Assert.False(excel.HasExited)
                ' Plain -x ends the EXCEL process within five seconds.
                Assert.Equal(0, app.Run("-x"))
                Assert.True(excel.WaitForExit(5000))
                            Finally
                If Not excel.HasExited Then excel.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub QuitExcel_AndKillHidden_EndTheExcelProcesses()
        ' Each argument set gets its own AppRun and EXCEL process, because the first run ends the
        ' process.
        For Each args As String() In {New String() {"-xx:0"}, New String() {"-xh"}}
            Using app As New AppRun
                Dim excel As Process = StartExcelProcess(app)
                Try
                    Assert.Equal(0, app.Run(args))
                    Assert.True(excel.WaitForExit(5000))
                Finally
                    If Not excel.HasExited Then excel.Kill()
                End Try
            End Using
        Next
    End Sub

    <Fact>
    Public Sub StartupMethod_IsStoredAndResetByRsm()
        Using app As New AppRun
            File.WriteAllText(Path.Combine(app.InstallDir, "book.xlsm"), "")
            Assert.Equal(0, app.Run("book.xlsm"))
            ' The regular expression skips the setting element's remaining attributes up to its
            ' value element.
            Assert.Matches("ExcelStartupMethod""[^<]*>\s*<value>startNewInstance<", app.UserConfig)
            Assert.Equal(0, app.Run("-rsm"))
            Assert.Matches("ExcelStartupMethod""[^<]*>\s*<value>methodToBeDetermined<", app.UserConfig)
        End Using
    End Sub

    <Fact>
    Public Sub DisabledAddins_AreEnabledAgain()
        Using app As New AppRun
            Dim disabledItems As String = "Software\Microsoft\Office\16.0\Excel\Resiliency\DisabledItems"
            Dim item As New List(Of Byte)({1, 0, 0, 0, 36, 0, 0, 0})
            ' The value data is these eight bytes followed by the add-in path in UTF-16 with a
            ' closing null character. SetValue stores it as a bytearray.
            item.AddRange(Text.Encoding.Unicode.GetBytes("c:\addins\my.xlam" & ChrW(0)))
            app.SetValue("CurrentUser", disabledItems, "3F1A", item.ToArray)
            Assert.Equal(0, app.Run("-doaddincheck"))
            ' The check removes the value from the key.
            Assert.Null(app.GetValue("CurrentUser", disabledItems, "3F1A"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckFM20_ReplacesTheRegisteredFileThroughUACActions()
        Using app As New AppRun
            Dim offered As String = Path.Combine(app.InstallDir, "redist", "FM20", "1", "FM20.dll")
            Dim registered As String = Path.Combine(app.Root, "system", "FM20.dll")
            Directory.CreateDirectory(Path.GetDirectoryName(offered))
            Directory.CreateDirectory(Path.GetDirectoryName(registered))
            ' The offered and the registered files are copies of different libraries, so the byte
            ' comparisons can tell which content ended up where.
            File.Copy(Path.Combine(app.RunDir, "WMSecure.dll"), offered)
            ' Further DLLs of the version folder, before and after FM20.dll, leave the backup alone.
            File.Copy(Path.Combine(app.RunDir, "Excel.dll"), Path.Combine(app.InstallDir, "redist", "FM20", "1", "a.dll"))
            File.Copy(Path.Combine(app.RunDir, "Excel.dll"), Path.Combine(app.InstallDir, "redist", "FM20", "1", "z.dll"))
            File.Copy(Path.Combine(app.RunDir, "Trinet.Networking.dll"), registered)
            ' The registered path is the key's default value, the one with an empty name, in the
            ' ClassesRoot hive under Root/registry.
            app.SetValue("ClassesRoot", "TypeLib\{0D452EE1-E08F-101A-852E-02608C4D0BB4}\2.0\0\win32", "", registered)
            Dim uacActions As String = Path.Combine(app.InstallDir, "UAC_Actions.exe")
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UAC_Actions.exe"), uacActions)
            Process.Start("chmod", "+x """ & uacActions & """").WaitForExit()
            ' Puts InstallDir first on PATH, so the copied UAC_Actions.exe is the one found.
            app.PathPrefix = app.InstallDir & ":"

            ' Three dialogs come in order, each answered with Return: the status, overwriting the
            ' system file, and registering the new file.
            app.Start("-checkfm20", "-nofix")
            app.Press("^Status MS Forms Bibliothek$", "Return")
            app.Press("^Systemdatei .*berschreiben \?$", "Return")
            app.Press("^Neue Datei Registrieren \?$", "Return")
            Assert.Equal(0, app.Finish())
            Assert.Equal(File.ReadAllBytes(offered), File.ReadAllBytes(registered))
            ' The old content is kept beside the registered file with the extension ".ori".
            Assert.Equal(File.ReadAllBytes(Path.Combine(app.RunDir, "Trinet.Networking.dll")), File.ReadAllBytes(registered & ".ori"))
            Assert.Contains("registering " & registered & " is not possible here", app.Output.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub RegistrationWarning_IsShownForTheAppId()
        Using app As New AppRun
            File.WriteAllText(Path.Combine(app.InstallDir, "addin.xla"), "")
            ' With the -regwarn: id and a required add-in, the Registration window shows, and the
            ' output states that the id is not registered.
            app.Start("-regwarn:x", "-r:addin.xla")
            app.Press("^Registration$", "Return")
            Assert.Equal(0, app.Finish())
            Assert.Contains("WMSecure: x is not registered.", app.Output.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub KnowledgeBaseFix_DeletesTheTypeLibFilesUnlessNofix()
        Using app As New AppRun
            ' One file lies below TempDir and one below the appdata folder, matching the temp and
            ' appdata variables set by Start.
            Dim formsFiles As String() = {Path.Combine(app.TempDir, "excel8.0", "MSForms.exd"), Path.Combine(app.Home, ".config", "microsoft", "forms", "MSForms.exd")}
            For Each formsFile As String In formsFiles
                Directory.CreateDirectory(Path.GetDirectoryName(formsFile))
                File.WriteAllText(formsFile, "")
            Next
            ' With -nofix both files stay.
            Assert.Equal(0, app.Run("-nofix", "-rsm"))
            Assert.True(formsFiles.All(Function(f) File.Exists(f)))
            ' Without -nofix both files are deleted, and -debug reports the count in a window. The
            ' two Press calls close two OK windows.
            app.Start("-debug", "-rsm")
            app.WaitWindow("^Deleted 2 typeLib-extender-files$")
            app.Press()
            app.Press()
            Assert.Equal(0, app.Finish())
            Assert.False(formsFiles.Any(Function(f) File.Exists(f)))
        End Using
    End Sub

    <Fact>
    Public Sub Warning_WaitsForOK_AndTickedIsNotShownAgain()
        Using app As New AppRun
            ' Deleting the add-in key's folder removes the LoadBehavior value written by the
            ' constructor, so the warning appears.
            Directory.Delete(Path.GetDirectoryName(app.RegistryFile("CurrentUser", "Software\Microsoft\Office\Excel\Addins\WMExcel201316Addin")), True)
            File.WriteAllText(Path.Combine(app.InstallDir, "book.xlsm"), "")
            app.Start("book.xlsm")
            app.WaitWindow("^The AlveNo COM add-in is not installed$")
            ' The pause followed by the HasExited check shows that the program waits for OK
            ' instead of going on.
            Threading.Thread.Sleep(1000)
            Assert.False(app.HasExited)
            app.Click("^nicht mehr anzeigen$")
            app.ClickOK()
            Assert.Equal(0, app.Finish())
            Assert.Contains("Workbooks.Open", app.Output.ToString)
            ' After the tick, the second run ends within 20 seconds without anyone pressing
            ' anything, so the warning is not shown again.
            Assert.Equal(0, app.Start("book.xlsm").Finish(20))
        End Using
    End Sub

    <Fact>
    Public Sub Debug_LogsTheStatusLines_FindError_NamesTheStep()
        Using app As New AppRun
            File.WriteAllText(Path.Combine(app.InstallDir, "book.xlsm"), "")
            app.Start("-debug", "book.xlsm")
            app.Press()
            Assert.Equal(0, app.Finish())
            ' Concatenates every log matching AlveNoRun_*.log in TempDir.
            Dim log As String = String.Concat(Directory.GetFiles(app.TempDir, "AlveNoRun_*.log").Select(Function(f) File.ReadAllText(f)))
            Assert.Contains("Connecting to Excel", log)
            Assert.Contains("Opening book.xlsm", log)
        End Using
        Using app As New AppRun(withExcel:=False)
            File.WriteAllText(Path.Combine(app.InstallDir, "book.xlsm"), "")
            app.Start("-finderror", "book.xlsm")
            ' Without Excel, a window whose text is "h.4" comes first, then the usual OK window;
            ' the run ends with 2.
            app.Press("^h\.4$", "Return")
            app.ClickOK()
            Assert.Equal(2, app.Finish())
        End Using
    End Sub

    <Fact>
    Public Sub Silent_RunsTheTaskOnce_AndShowsWhatWaitsForOK()
        Using app As New AppRun
            Directory.Delete(Path.GetDirectoryName(app.RegistryFile("CurrentUser", "Software\Microsoft\Office\Excel\Addins\WMExcel201316Addin")), True)
            File.WriteAllText(Path.Combine(app.InstallDir, "book.xlsm"), "")
            ' Despite the missing add-in key, this run needs no window and ends within 30 seconds.
            Assert.Equal(0, app.Start("-s", "-skipcomaddincheck", "-imst", "book.xlsm").Finish(30))
            Assert.Contains("Visible = True", app.Output.ToString)

            ' The task closes the form itself.
            Assert.Equal(0, app.Run("-s", "-rsm"))
            Assert.Matches("ExcelStartupMethod""[^<]*>\s*<value>methodToBeDetermined<", app.UserConfig)

            ' Error messages still wait for OK under -s.
            app.Start("-s", "missing.xlsx")
            app.WaitWindow("^File not found: missing.xlsx$")
            app.ClickOK()
            Assert.Equal(2, app.Finish())

            ' Cleared so that the single-match check below sees only the next run.
            app.Output.Clear()
            app.Start("-s", "book.xlsm")
            app.WaitWindow("^The AlveNo COM add-in is not installed$")
            app.ClickOK()
            Assert.Equal(0, app.Finish())
            ' Exactly one Workbooks.Open, although the warning waited for OK before the task went
            ' on.
            Assert.Single(Text.RegularExpressions.Regex.Matches(app.Output.ToString, "Workbooks\.Open .*book\.xlsm"))
        End Using
    End Sub

    <Fact>
    Public Sub Language_TextsComeFromTheInstallationInTheIniLanguage()
        Using app As New AppRun
            ' Two texts for the same key, DE and EN, in the 29-column layout. Language=EN in
            ' ben_user.ini selects the EN one for the no-arguments message.
            File.WriteAllLines(Path.Combine(app.InstallDir, "ben_lang.txt"), {"1.DE.WMR_NoArgs".PadRight(29) & "Keine Argumente", "2.EN.WMR_NoArgs".PadRight(29) & "Nothing to do (EN)"})
            Directory.CreateDirectory(app.AlveNoDir)
            File.WriteAllLines(Path.Combine(app.AlveNoDir, "ben_user.ini"), {"[General]", "Language=EN"})
            app.Start()
            app.WaitWindow("^Nothing to do \(EN\)$")
            app.ClickOK()
            Assert.Equal(1, app.Finish())
        End Using
    End Sub

    <Fact>
    Public Sub Window_DragsUpAndDownAtItsFreeEdge_ContextMenuBeendenEnds()
        Using app As New AppRun
            app.Start("-zz")
            ' Gets the top-level frame of the error window. The mouse is pressed 2 pixels inside
            ' its right edge at half its height.
            Dim before As Integer() = app.Frame("^Wrong Arguments in command")
            Dim x As Integer = before(0) + before(2) - 2
            Dim y As Integer = before(1) + before(3) \ 2
            AppRun.xdotool("mousemove", CStr(x), CStr(y), "mousedown", "1")
            ' Drags upward in two steps to 100 pixels above the start and 50 pixels to the right.
            For Each up As Integer In {60, 100}
                Threading.Thread.Sleep(300)
                AppRun.xdotool("mousemove", CStr(x + 50), CStr(y - up))
            Next
            Threading.Thread.Sleep(300)
            AppRun.xdotool("mouseup", "1")
            Threading.Thread.Sleep(300)
            Dim after As Integer() = app.Frame("^Wrong Arguments in command")
            ' The frame must end at X 0 and exactly 100 pixels higher, so the sideways move is not
            ' followed. For example, a window whose Y is 300 ends at Y 200.
            Assert.Equal({0, before(1) - 100}, {after(0), after(1)})

            ' A right click opens the context menu. The left click 40 pixels right of and 12 below
            ' that point picks its entry, and the program ends with 1.
            Dim at As Integer() = app.Click("^Wrong Arguments in command", button:="3")
            AppRun.xdotool("mousemove", CStr(at(0) + 40), CStr(at(1) + 12), "click", "1")
            Assert.Equal(1, app.Finish())
        End Using
    End Sub
End Class
