''' <summary>The classes that COM and .NET callers use: c_multilang, c_wmUser, Basics, c_wmINI.</summary>
Public Class LibraryTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance creates a new folder, and Dispose deletes it along with everything
    ''' inside.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "alvenolib-" & Guid.NewGuid.ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>A language file line: "number.LANGUAGE.KEY" in 29 columns, then the text.</summary>
    Private Shared Function langLine(id As String, text As String) As String
        ' Pads the id to 29 columns. For example, "2.EN.SAVE" has 9 characters and gets 20 spaces
        ' before "Save".
        Return id.PadRight(29) & text
    End Function

    <Fact>
    Public Sub Multilang_TextsOfTheChosenLanguage_WithDefaults()
        Dim langFile As String = Path.Combine(folder, "lang.txt")
        File.WriteAllLines(langFile, {langLine("1.DE.SAVE", "Speichern"), langLine("2.EN.SAVE", "Save"), langLine("3.EN.TWO", "one\ntwo"), langLine("4.EN.COUNT", "{0} of {1}")})
        Dim ml As New c_multilang
        ' -1 for a readable file that holds the language, and 2 for a missing file. Keys are
        ' trimmed and case-insensitive, "\n" in a text becomes a line feed, and a missing key
        ' without a default gives "<KEY>".
        Assert.Equal(-1, ml.setFileAndLang(langFile, "en"))
        Assert.Equal("DE,EN", ml.getLangs)
        Assert.Equal("Save", ml.ml(" save "))
        Assert.Equal("Save", ml.keyLookup("SAVE"))
        Assert.Equal("one" & vbLf & "two", ml.ml("TWO"))
        Assert.Equal("fallback", ml.ml("MISSING", "fallback"))
        Assert.Equal("<MISSING>", ml.ml("MISSING"))
        ' valueLookup goes the other way, from a text pattern to its key.
        Assert.Equal("SAVE", ml.valueLookup("Sa*"))
        Assert.Equal("Save", ml.MLTag("ML:SAVE,x"))
        Assert.Equal("plain", ml.MLTag("plain"))
        Dim text As String = ml.ml("COUNT")
        Assert.Equal("3 of 5", ml.stringBuild(text, "3", {"5"}))
        ' stringBuild fills {0} and {1} and also changes the variable passed to it.
        Assert.Equal("3 of 5", text)
        ' An unknown language falls back to DE.
        Assert.Equal(0, ml.setLang("FR"))
        Assert.Equal("DE", ml.getLang)
        Assert.Equal("Speichern", ml.ml("SAVE"))
        Assert.Equal(2, New c_multilang().setFileAndLang(Path.Combine(folder, "none.txt")))
    End Sub

    <Fact>
    Public Sub Multilang_TxdFileSourceStringFormsAndLog()
        ' A .txd line is the .txt line with each character XORed with 3 + (length Mod 20).
        Dim line As String = langLine("1.EN.SAVE", "Save (txd)")
        ' The line has 29 + 10 = 39 characters, and 39 Mod 20 = 19, so each character is XORed
        ' with 22.
        File.WriteAllLines(Path.Combine(folder, "lang.txd"), {New String(line.Select(Function(c) ChrW(AscW(c) Xor (3 + line.Length Mod 20))).ToArray)})
        Dim ml As New c_multilang
        ' Only lang.txd exists in the folder, so given the .txt name, addLangFile reads the .txd
        ' beside it.
        Assert.True(ml.addLangFile(Path.Combine(folder, "lang.txt")))
        Assert.Equal(-1, ml.setLang("EN"))
        Assert.Equal("Save (txd)", ml.ml("SAVE"))

        ' sourceString supplies the lines directly. The resource name is set to one that does not
        ' exist.
        Dim fromSource As New c_multilang With {.sourceString = langLine("1.EN.OK", "Fine") & vbCrLf & langLine("2.EN.SAVE", "Store")}
        fromSource.ExecutingRessourceName = "no such resource"
        Assert.Equal(-1, fromSource.setLang("EN"))
        Assert.Equal("Store", fromSource.ml("SAVE"))

        Dim form As New Form
        Dim panel As New Panel
        Dim button As New Button With {.Tag = "[ml:SAVE]", .Text = "x"}
        Dim label As New Label With {.Tag = "[ml:MISSING| !]", .Text = "Default"}
        panel.Controls.Add(button)
        form.Controls.AddRange({panel, label})
        ' fillForm reaches controls nested in containers. "[ml:KEY]" replaces Text, while
        ' "[ml:MISSING| !]" keeps the existing Text and appends what follows the bar.
        fromSource.fillForm(form)
        Assert.Equal("Store", button.Text)
        Assert.Equal("Default !", label.Text)

        fromSource.logUsedKeys = True
        fromSource.logFilename = Path.Combine(folder, "keys.log")
        fromSource.ml("OK")
        fromSource.ml("NONE", "d")
        ' Each used key logs key; text; default; language. A missing key logs the language as
        ' "default".
        Assert.Equal({"OK; Fine; ; EN", "NONE; d; d; default"}, File.ReadAllLines(fromSource.logFilename))
    End Sub

    <Fact>
    Public Sub WmUser_ReadsHeadersAndLicence_AChangedFileIsCorrupt()
        Dim userFile As String = CommandLineTests.WriteUserFile(Path.Combine(folder, "user.wmuser"), "Licencee Test GmbH")
        Dim user As New c_wmUser(userFile)
        Assert.Equal(-1, user.Status)
        Assert.Equal({"Header one", "support@timber-design.example   www.timber-design.example"}, user.headers)
        Assert.Equal("Licencee Test GmbH", user.licence)
        Assert.Equal(userFile, user.filename_WithFolderNames)
        Assert.Equal(2, user.defaultHeaders.Length)

        Dim bytes As Byte() = File.ReadAllBytes(userFile)
        ' Byte 5 lies inside the first text, after its two-byte length, so the stored checksum no
        ' longer matches.
        bytes(5) = bytes(5) Xor CByte(1)
        File.WriteAllBytes(userFile, bytes)
        user = New c_wmUser(userFile)
        Assert.Equal(3, user.Status)
        Assert.Equal("-", user.licence)
        ' A missing file gives status 1, a changed one status 3 with the licence "-".
        Assert.Equal(1, New c_wmUser(Path.Combine(folder, "none.wmuser")).Status)
    End Sub

    <Fact>
    Public Sub Ini_UserFileFirst_WriteReplacesTheKey()
        Dim main As String = Path.Combine(folder, "ben_main.ini")
        Dim user As String = Path.Combine(folder, "ben_user.ini")
        File.WriteAllLines(main, {"[General]", "Language=DE", "Unit=mm"})
        File.WriteAllLines(user, {"[general]", "language = EN", "[Other]"})
        Dim ini As New c_wmINI With {.iniFileName = main, .userIniFileName = user}
        ' The user file is read first, with case-insensitive sections and keys and spaces around
        ' "=" allowed. True as the fourth argument reads the main file only.
        Assert.Equal("EN", ini.getINI("General", "Language", "x", False, False))
        Assert.Equal("DE", ini.getINI("General", "Language", "x", True, False))
        Assert.Equal("mm", ini.getINI("GENERAL", "unit", "x", False, False))
        Assert.Equal("x", ini.getINI("Other", "Language", "x", False, False))
        ' Writes go to the user file: an existing key is replaced within its section as written
        ' there, a new key is added to an existing section, and a new section is appended.
        ini.writeINI("General", "Language", "FR")
        ini.writeINI("Other", "file", "f")
        ini.writeINI("settings", "file", "g")
        Assert.Equal({"[general]", "Language=FR", "[Other]", "file=f", "[settings]", "file=g"}, File.ReadAllLines(user))
    End Sub

    <Fact>
    Public Sub Basics_SignificantFigures()
        ' The invariant culture fixes "." as the decimal separator in the strings.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Assert.Equal(1200.0, Basics.SetSigFigs(1234.5, 2))
        Assert.Equal(-0.00457, Basics.SetSigFigs(-0.004567, 3), 12)
        ' A value this small gives 0.
        Assert.Equal(0.0, Basics.SetSigFigs(0.00000000001, 3))
        Assert.Equal("12.00", Basics.SetSigFigsString(12, 4))
        Assert.Equal("3.14", Basics.SetSigFigsString(3.14159, 3))
        Assert.Equal("-3.14", Basics.SetSigFigsString(-3.14159, 3))
        Assert.Equal("0.00457", Basics.SetSigFigsString(0.004567, 3))
        Assert.Equal("0", Basics.SetSigFigsString(0.00001, 3))
    End Sub

    <Fact>
    Public Sub Basics_FilesFoldersAndPrograms()
        Dim nested As String = Path.Combine(folder, "a", "b")
        Assert.Equal(nested, Basics.Paths.createPath(nested))
        File.WriteAllText(Path.Combine(folder, "x.exd"), "")
        File.WriteAllText(Path.Combine(folder, "a", "y.exd"), "")
        File.WriteAllText(Path.Combine(nested, "z.exd"), "")
        ' Finds the files at all three depths.
        Assert.Equal(3, Basics.dirRecursively(folder, "*.exd").Count)

        Dim index As Integer = -1
        Assert.False(Basics.Paths.FilenameIsOK("ab/c", False, index))
        ' The slash is rejected at index 2 unless the second argument is True.
        Assert.Equal(2, index)
        Assert.True(Basics.Paths.FilenameIsOK("ab/c", True))
        Assert.Equal(nested, Basics.Paths.UNCPath(nested))

        Dim marker As String = Path.Combine(folder, "ran.txt")
        Assert.True(Basics.shellExecute("sh", "-c ""sleep 1; echo ran > '" & marker & "'"""))
        ' The marker is checked right after the call, so shellExecute returns only once the
        ' command has finished.
        Assert.True(File.Exists(marker))

        Assert.Matches("^.+, (32|64) Bit.* \(V[\d.]+\) auf (32|64) Bit-Prozessor$", Basics.OSInformation)
        ' The reported bitness must match the test process's own.
        Assert.Equal(If(Environment.Is64BitProcess, "64 Bit", "32 Bit"), Basics.ApplicationBits)
    End Sub
End Class
