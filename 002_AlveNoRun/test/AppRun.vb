Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' AlveNoRun.exe started as a user starts it, under mono on the test display, from a folder of its
''' own with the stand-ins beside it. HOME, the Mono registry and the temp folders are its own, and
''' an installation folder is registered.
''' </summary>
Public Class AppRun
    Implements IDisposable

    ''' <summary>
    ''' Each instance works in its own folder under the system temp path, named by a GUID without
    ''' dashes, so runs do not share files. Every other path below is derived from it, and Dispose
    ''' deletes it as a whole.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath, "alvenorun-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Collects the program's standard output line by line. It is shared by consecutive Start calls
    ''' on the same instance, so a test that runs the program several times sees every run unless it
    ''' clears it first. Writes happen on the event thread under a lock on this builder.
    ''' </summary>
    Public ReadOnly Output As New Text.StringBuilder
    ''' <summary>
    ''' The process of the latest Start. HasExited, Press, report and Finish all act on it, so Start
    ''' must come first.
    ''' </summary>
    Private p_process As Process
    ''' <summary>
    ''' The latest arguments joined by spaces; used only to prefix failure messages.
    ''' </summary>
    Private p_args As String = ""

    Public ReadOnly Property Home As String = Path.Combine(Root, "home")
    Public ReadOnly Property RunDir As String = Path.Combine(Root, "run")
    Public ReadOnly Property InstallDir As String = Path.Combine(Root, "inst")
    Public ReadOnly Property TempDir As String = Path.Combine(Root, "tmp")
    ''' <summary>
    ''' The per-user folder under Home where the tests expect the installed user file and
    ''' ben_user.ini.
    ''' </summary>
    Public ReadOnly Property AlveNoDir As String = Path.Combine(Home, ".local", "share", "AlveNo")
    ''' <summary>
    ''' Prepended to the inherited PATH exactly as given, with no separator added, so a caller must
    ''' end it with ":" itself.
    ''' </summary>
    Public Property PathPrefix As String = ""

    ''' <summary>
    ''' Lays out the folders, copies the program and its libraries from the test's output folder
    ''' into RunDir, and writes two registry values and an empty wm.xla. Passing withExcel False
    ''' leaves Excel.dll out, which the tests use to reach the "Excel could not be reached" path.
    ''' </summary>
    Public Sub New(Optional withExcel As Boolean = True)
        For Each folder As String In {Home, RunDir, InstallDir, TempDir}
            Directory.CreateDirectory(folder)
        Next
        For Each fileName As String In {"AlveNoRun.exe", "Trinet.Networking.dll", "WMSecure.dll", "Excel.dll"}
            ' Each file is copied unless withExcel is False and the file is Excel.dll. File.Copy
            ' throws if the target exists, which cannot happen in the freshly created RunDir.
            If withExcel Or fileName <> "Excel.dll" Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName), Path.Combine(RunDir, fileName))
        Next
        ' LocalMachine keys are stored under Root/registry, the folder that Start points
        ' MONO_REGISTRY_PATH at.
        SetValue("LocalMachine", "SOFTWARE\AlveNo\Bemessung Holzbau EN", "InstallDir", InstallDir)
        ' The Integer is stored with type "int". The warning tests delete this key's folder to get
        ' the message that the COM add-in is not installed.
        SetValue("CurrentUser", "Software\Microsoft\Office\Excel\Addins\WMExcel201316Addin", "LoadBehavior", 3)
        ' The workbook test's output shows this file opened before any workbook.
        File.WriteAllText(Path.Combine(InstallDir, "wm.xla"), "")
    End Sub

    ''' <summary>The values.xml that holds a key of the Mono registry.</summary>
    Public Function RegistryFile(hive As String, key As String) As String
        ' CurrentUser keys go under Home's .mono/registry, the per-user store Mono uses once HOME
        ' is Home. Every other hive goes under Root/registry.
        Dim hiveFolder As String = If(hive = "CurrentUser", Path.Combine(Home, ".mono", "registry", hive), Path.Combine(Root, "registry", hive))
        ' The key is lower-cased and split at backslashes into one folder per part. For example,
        ' ("CurrentUser", "Software\A\B") gives
        ' Home/.mono/registry/CurrentUser/software/a/b/values.xml.
        Return Path.Combine({hiveFolder}.Concat(key.ToLowerInvariant.Split("\"c)).Concat({"values.xml"}).ToArray)
    End Function

    Public Function GetValue(hive As String, key As String, name As String) As String
        ' A missing key file gives Nothing. A key file without a value of that name also gives
        ' Nothing, through FirstOrDefault.
        If Not File.Exists(RegistryFile(hive, key)) Then Return Nothing
        ' Returns the element's text and ignores its type attribute, so an int comes back as its
        ' digits and a Byte() as Base64 text.
        Return XDocument.Load(RegistryFile(hive, key)).Root.Elements("value").Where(Function(v) v.@name = name).Select(Function(v) v.Value).FirstOrDefault
    End Function

    ''' <summary>Sets a string, an Integer or a Byte() value, creating the key.</summary>
    Public Sub SetValue(hive As String, key As String, name As String, value As Object)
        Dim fileName As String = RegistryFile(hive, key)
        Dim values As New List(Of XElement)
        ' Keeps the key's other values and drops any earlier value with the same name, so setting
        ' a name twice replaces it instead of duplicating it.
        If File.Exists(fileName) Then values = XDocument.Load(fileName).Root.Elements("value").Where(Function(v) v.@name <> name).ToList
        ' Integer maps to "int", Byte() to "bytearray" and anything else to "string". For example,
        ' 3 gives type="int" with the text "3".
        Dim type As String = If(TypeOf value Is Integer, "int", If(TypeOf value Is Byte(), "bytearray", "string"))
        values.Add(<value name=<%= name %> type=<%= type %>><%= If(TypeOf value Is Byte(), Convert.ToBase64String(value), CStr(value)) %></value>)
        ' Creates the whole folder chain, so the first value written also creates the key.
        Directory.CreateDirectory(Path.GetDirectoryName(fileName))
        ' Rewrites the key file as a whole: one values root holding every value element, without
        ' indentation.
        File.WriteAllText(fileName, String.Concat(<values><%= values %></values>.ToString(SaveOptions.DisableFormatting)))
    End Sub

    ''' <summary>The saved user settings of the program, "" before any were saved.</summary>
    Public Function UserConfig() As String
        Dim folder As String = Path.Combine(Home, ".local", "share", "AlveNoRun")
        If Not Directory.Exists(folder) Then Return ""
        ' Concatenates every user.config found at any depth below the folder, so the tests'
        ' regular expressions match whichever subfolder holds it.
        Return String.Concat(Directory.GetFiles(folder, "user.config", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)))
    End Function

    Public Function Start(ParamArray args() As String) As AppRun
        p_args = String.Join(" ", args)
        ' Runs the copied exe through mono, with each argument wrapped in double quotes so names
        ' with spaces stay whole. The working directory is Root.
        Dim info As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(RunDir, "AlveNoRun.exe")}.Concat(args).Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Root}
        ' HOME moves Mono's user registry and the .local/share folders into Home.
        info.EnvironmentVariables("HOME") = Home
        ' Points the machine-wide hives at the folder that RegistryFile uses for hives other than
        ' CurrentUser.
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Root, "registry")
        ' MONO_IOMAP=all makes Mono map paths case-insensitively and accept backslashes, so
        ' Windows-style paths resolve on Linux.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("TMPDIR") = TempDir
        ' Both TMPDIR and temp point at TempDir; the debug test looks for the program's log there.
        info.EnvironmentVariables("temp") = TempDir
        ' The knowledge-base test places a forms file below this folder.
        info.EnvironmentVariables("appdata") = Path.Combine(Home, ".config")
        info.EnvironmentVariables("PATH") = PathPrefix & info.EnvironmentVariables("PATH")
        p_process = New Process With {.StartInfo = info}
        ' The handler runs on another thread. The Nothing that marks the end of the stream is
        ' skipped.
        AddHandler p_process.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then SyncLock Output : Output.AppendLine(e.Data) : End SyncLock
        p_process.Start()
        ' Must follow Start. Without it nothing drains the redirected pipe, and the program would
        ' block once the pipe is full.
        p_process.BeginOutputReadLine()
        ' Returns Me so calls can chain, as in Start(args).Finish(20).
        Return Me
    End Function

    ''' <summary>
    ''' Shared: the standard error and exit code of the most recent xdotool call. WaitWindow puts it
    ''' into its failure message.
    ''' </summary>
    Public Shared lastToolError As String = ""

    ''' <summary>What the run printed, with mono's thread dump when it is still running.</summary>
    Private Function report() As String
        If Not p_process.HasExited Then
            ' SIGQUIT makes the Mono runtime print every thread's stack to standard output, where
            ' the output handler collects it. The one-second pause lets those lines arrive before
            ' Output is read.
            Process.Start("kill", "-QUIT " & p_process.Id).WaitForExit()
            Threading.Thread.Sleep(1000)
        End If
        SyncLock Output
            Return "Output:" & vbLf & Output.ToString
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads standard output to the end before WaitForExit, so a full pipe cannot stall the tool.
    ''' The output is trimmed, so "" means nothing was found.
    ''' </summary>
    Public Shared Function xdotool(ParamArray args() As String) As String
        Using tool As Process = Process.Start(New ProcessStartInfo("xdotool", String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            Dim result As String = tool.StandardOutput.ReadToEnd
            tool.WaitForExit()
            lastToolError = tool.StandardError.ReadToEnd & " exit " & tool.ExitCode
            Return result.Trim
        End Using
    End Function

    ''' <summary>The id of a shown window (a control under Mono) whose text matches pattern.</summary>
    Public Function WaitWindow(pattern As String, Optional seconds As Integer = 30) As String
        Dim watch As Stopwatch = Stopwatch.StartNew
        Do
            ' Matches pattern as a regular expression against the names of visible windows. Under
            ' Mono each control is its own X window, so a label's text can be found this way.
            Dim found As String = xdotool("search", "--onlyvisible", "--name", pattern)
            ' Several matches come back one id per line, and the last one is taken.
            If found <> "" Then Return found.Split(ChrW(10)).Last
            ' Polls every 150 ms. The Do…Loop While form makes at least one search even when
            ' seconds is 0.
            Threading.Thread.Sleep(150)
        Loop While watch.Elapsed.TotalSeconds < seconds
        ' On timeout, fails the test with the arguments, the pattern, xdotool's last error, the
        ' output and the thread dump.
        Throw New Xunit.Sdk.XunitException(p_args & ": no window '" & pattern & "' (" & lastToolError & "). " & report())
    End Function

    ''' <summary>
    ''' Presses key in the window that holds the control matching pattern (its focused button), again
    ''' while that control stays shown: a window that has just appeared may miss the first key.
    ''' </summary>
    Public Sub Press(Optional pattern As String = "^OK$", Optional key As String = "space")
        Dim id As String = WaitWindow(pattern)
        ' Makes up to three attempts. Each one focuses the window, waits, sends the key, then
        ' watches for up to four seconds for the control to vanish or the program to end. If the
        ' control still shows after the third attempt, Press returns without failing, and the next
        ' Finish reports the hang.
        For attempt As Integer = 1 To 3
            xdotool("windowfocus", "--sync", id)
            Threading.Thread.Sleep(300)
            xdotool("key", key)
            Dim watch As Stopwatch = Stopwatch.StartNew
            Do
                ' Looks for this id among the current matches, so a different window matching the
                ' same pattern does not count as the pressed one still showing.
                If p_process.HasExited OrElse Not xdotool("search", "--onlyvisible", "--name", pattern).Split(ChrW(10)).Contains(id) Then Return
                Threading.Thread.Sleep(200)
            Loop While watch.Elapsed.TotalSeconds < 4
        Next
    End Sub

    ''' <summary>Clicks the starter window's OK button, which Mono's layout may leave out of view.</summary>
    Public Sub ClickOK()
        Click("^OK$", bringIntoView:=True)
    End Sub

    ''' <summary>Clicks the control matching pattern with the mouse, first moving it into view; gives the point.</summary>
    Public Function Click(pattern As String, Optional bringIntoView As Boolean = False, Optional button As String = "1") As Integer()
        Dim id As String = WaitWindow(pattern)
        ' Moves the window to 0,0 and raises it in one chained xdotool call.
        If bringIntoView Then xdotool("windowmove", id, "0", "0", "windowraise", id)
        Threading.Thread.Sleep(300)
        Dim info As String = xwininfo(id)
        ' Clicks 6 pixels right of and below the control's absolute top-left corner, just inside
        ' it. A control at 120,80 is clicked at 126,86.
        Dim x As Integer = CInt(Regex.Match(info, "Absolute upper-left X:\s+(\d+)").Groups(1).Value) + 6
        Dim y As Integer = CInt(Regex.Match(info, "Absolute upper-left Y:\s+(\d+)").Groups(1).Value) + 6
        xdotool("mousemove", CStr(x), CStr(y), "click", button)
        Threading.Thread.Sleep(300)
        ' Returns the clicked point, so the context-menu test can click relative to it.
        Return {x, y}
    End Function

    ''' <summary>
    ''' -stats yields the absolute position and size, and -children yields the parent and root
    ''' window ids; Click and Frame parse both.
    ''' </summary>
    Private Shared Function xwininfo(id As String) As String
        Return Process.Start(New ProcessStartInfo("xwininfo", "-children -stats -id " & id) With {.UseShellExecute = False, .RedirectStandardOutput = True}).StandardOutput.ReadToEnd
    End Function

    ''' <summary>X, Y, width and height of the top-level window that holds the control matching pattern.</summary>
    Public Function Frame(pattern As String) As Integer()
        Dim id As String = WaitWindow(pattern)
        ' Climbs through "Parent window id" until the parent is the root window, so the result
        ' describes the top-level window that holds the control.
        Do
            Dim info As String = xwininfo(id)
            Dim parent As String = Regex.Match(info, "Parent window id: (\S+)").Groups(1).Value
            If parent = Regex.Match(info, "Root window id: (\S+)").Groups(1).Value Then
                ' The pattern allows a minus sign, because a window partly off screen has negative
                ' coordinates. The array order is X, Y, width, height.
                Return {"Absolute upper-left X:", "Absolute upper-left Y:", "Width:", "Height:"}.Select(Function(f) CInt(Regex.Match(info, f & "\s+(-?\d+)").Groups(1).Value)).ToArray
            End If
            id = parent
        Loop
    End Function

    Public ReadOnly Property HasExited As Boolean
        Get
            Return p_process.HasExited
        End Get
    End Property

    ''' <summary>The exit code, once the program has ended by itself.</summary>
    Public Function Finish(Optional seconds As Integer = 60) As Integer
        ' On timeout the report, including the thread dump, is taken before Kill, which would end
        ' the process before it could print one. Then the test fails.
        If Not p_process.WaitForExit(seconds * 1000) Then
            Dim text As String = report()
            p_process.Kill()
            Throw New Xunit.Sdk.XunitException(p_args & ": still running after " & seconds & " s. " & text)
        End If
        ' The parameterless WaitForExit after the timed one also waits for the asynchronous output
        ' to be drained, so Output is complete when Finish returns.
        p_process.WaitForExit()
        Return p_process.ExitCode
    End Function

    Public Function Run(ParamArray args() As String) As Integer
        ' Uses Finish's default limit of 60 seconds.
        Return Start(args).Finish()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills a program still running, for example after a failed assertion, before its folder
        ' is deleted.
        If p_process IsNot Nothing AndAlso Not p_process.HasExited Then p_process.Kill()
        Try
            ' An IOException is swallowed so that cleanup does not replace the test's own result.
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
