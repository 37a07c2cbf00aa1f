' Shows a small splash form that reads the command line and acts on it in Excel: it opens a
' workbook, data file or add-ins, closes or kills Excel instances, registers add-ins under the
' Excel Options registry key, checks DLLs, or installs or inspects a .wmuser file. Load notes the
' silent flag and makes the form transparent, and Shown then calls ParseArguments once.
' ParseArguments fades the form in, collects one task and a set of option flags, runs the task
' through an ExcelLocator and returns an error level. The locator's events write to the two status
' labels and raise errors and warnings; an error sets p_errorOccured, which keeps the shadowed
' Close from closing until OK is clicked. Close pauses, fades the form out, sets the process exit
' code and saves the settings.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32

Public Class AppStarter

    Public Sub New()

        If p_debugModeActive Then
            p_log = New fileLog(Nothing)
        End If
        ' Only a click on PictureBox1 sets this flag; in debug mode Close reads it to decide
        ' whether to open the log in an editor.
        p_mouseClicked = False

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If My.Settings.DoNotShowAgain Is Nothing Then
            ' The warning handler calls Contains and Add on this collection without a null check,
            ' so it must exist before any warning arrives.
            My.Settings.DoNotShowAgain = New Specialized.StringCollection()
        End If

    End Sub

    ''' <summary>
    ''' Every option starts with this prefix. ParseArguments treats an argument without it as the
    ''' main file, and only the first such argument counts.
    ''' </summary>
    Const ARG_PREFIX = "-"

    '(not) run silent
    Const ARG_SILENT = "s"

    '(not)load required addins
    Const ARG_REQUIRE = "r"

    'install addin
    Const ARG_INST_ADDIN = "instaddin"

    'remove stored method
    Const ARG_REMOVESTOREDMETHOD = "rsm"

    '(not) check dll after loading
    Const ARG_CHECKDLL = "dll"

    '(not) fix with knowledge base
    Const ARG_NOFIX = "nofix"

    ''' <summary>
    ''' Runs the FM20 version check at once while parsing, then asks the application to exit.
    ''' </summary>
    Const ARG_FM20 = "checkfm20"

    'performance: ignore information about ms-store-installations
    Const ARG_IGNORE_MS_STORE = "imst"

    '(not) check dll after loading (no parameters accepted)
    Const ARG_CHECKWMDLLs = "wmdlls"

    '(not) check addins for disabled
    Const ARG_DO_ADDIN_CHECKREG = "doaddincheck"

    '(not) load em20.xlam instead of em20.xla
    Const ARG_LOAD_XLAM = "xlam"

    '(not) show help
    Const ARG_HELP = "?"

    '(not) skip checking of COM-ADDINS
    Const ARG_SKIP_COMADDIN_CHECK = "skipcomaddincheck"

    '(not) required dll-versions
    Const ARG_REQUIREDLLX = "dllx"

    'excel version (not) requested
    Const ARG_EXCELVERSION = "xlver"

    'excel bitness (not) requested
    Const ARG_EXCELBITNESS = "bitness"

    'excel (not) new instance
    Const ARG_EXCELNEWINSTANCE = "ni"

    'close excel
    Const ARG_EXCELCLOSE = "x"

    'kill excel
    Const ARG_EXCELKILL = "xx"

    'kill invisible (hidden) excel-instances
    Const ARG_EXCELKILLHIDDEN = "xh"

    'keep AlveNo Workbooks open
    Const ARG_KEEPWMOPEN = "keep"

    'information on wmUser-files
    Const ARG_INFO = "info"

    'debug
    Const ARG_DEBUG = "debug"

    ''' <summary>
    ''' Turns on find-error mode: ParseArguments records stage markers in newMilestone and shows
    ''' them in its failure messages.
    ''' </summary>
    Const ARG_FINDERROR = "finderror"

    'test
    Const ARG_TEST = "test"

    'test and send to url
    Const ARG_TESTURL = "testurl"

    'registration warning
    Const ARG_REGWARN = "regwarn"

    ''' <summary>
    ''' Separates an option from its value, as in -r:name.xla, -dll:name or -x:hwnd.
    ''' </summary>
    Const ARG_DELIMITER = ":"

    ''' <summary>
    ''' ParseArguments picks exactly one of these and its second Select runs the branch for it. The
    ''' file extension or -r:/-instaddin: chooses the opening and install tasks, and -x, -xx and -xh
    ''' choose the closing tasks.
    ''' </summary>
    Enum wmTasks
        doNothing = 0
        openExcelFile = 1
        openWMDataFile = 2
        handleWMUserFile = 3
        closeExcel = 4
        killExcel = 5
        killHiddenExcelInstances = 6
        installAddins = 7
    End Enum

    ''' <summary>
    ''' Bit flags combined with Or and tested with isBitSet.
    ''' </summary>
    Enum wmExcelOptions
        empty = 0
        forceNewInstance = 1
        requireAddins = 2
        checkDLLs = 4
        checkWMDLLs = 8
        showRegistrationWarning = 16
        requireVersion = 32
    End Enum

    ''' <summary>
    ''' Hold the text last written through line1 and line2; the setters compare against these to
    ''' skip redundant repaints.
    ''' </summary>
    Dim p_line1 As String
    Dim p_line2 As String


    ''' <summary>
    ''' True for -s. It halves the fade-in and fade-out opacity, and the form stays hidden while the
    ''' arguments are parsed.
    ''' </summary>
    Dim silent As Boolean
    Dim p_mouseClicked As Boolean
    ''' <summary>
    ''' drag is true between MouseDown and MouseUp. mousey keeps the cursor's offset from the form's
    ''' top edge during a drag.
    ''' </summary>
    Dim drag As Boolean
    Dim mousex As Integer
    Dim mousey As Integer
    ''' <summary>
    ''' The debug log. The XLLocator handlers write to it in debug mode; Close shows its file name,
    ''' the error dialogs can mail it, and Close opens it in an editor when Ctrl is held or
    ''' PictureBox1 was clicked.
    ''' </summary>
    Dim p_log As fileLog = New fileLog(Nothing)

    ''' <summary>
    ''' Sets both status lines through their property setters, so a line whose text has not changed
    ''' is not repainted.
    ''' </summary>
    Sub lines(Optional line1 As String = "", Optional line2 As String = "")
        Me.line1 = line1
        Me.line2 = line2
    End Sub
    Property line1() As String
        Get
            Return p_line1
        End Get
        Set(value As String)
            ' Only a change repaints. Refresh is needed because ParseArguments keeps the UI thread
            ' busy, so the label would otherwise not redraw until it returns.
            If p_line1 <> value Then
                AnimatedLabel1.Text = value
                Refresh()
                p_line1 = value
            End If
        End Set
    End Property

    Property line2() As String
        Get
            Return p_line2
        End Get
        Set(value As String)
            ' Same change check and immediate repaint as line1, for the second label.
            If p_line2 <> value Then
                AnimatedLabel2.Text = value
                Refresh()
                p_line2 = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents so the locator's errorOccured, warningOccured, statusTextUpdated and
    ''' commentUpdated events reach the handlers at the end of this class; it is created in
    ''' ParseArguments.
    ''' </summary>
    Private WithEvents XLLocator As ExcelLocator

    ''' <summary>
    ''' Load replaces this with the designer's Opacity. fadeIn and Close scale the form's opacity up
    ''' to and down from this value.
    ''' </summary>
    Dim OpacityAtStartup As Double = 0.8

    ''' <summary>
    ''' Records where on the form the cursor grabbed it, so MouseMove can keep that offset.
    ''' </summary>
    Private Sub AppStarter_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        drag = True
        mousex = Windows.Forms.Cursor.Position.X - Me.Left
        mousey = Windows.Forms.Cursor.Position.Y - Me.Top
    End Sub

    ''' <summary>
    ''' Moves the form vertically with the cursor. Left is pinned to 0, so the form stays against
    ''' the left screen edge.
    ''' </summary>
    Private Sub AppStarter_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If drag Then
            Me.Top = Windows.Forms.Cursor.Position.Y - mousey
            Me.Left = 0
        End If
    End Sub

    Private Sub AppStarter_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Me.Left = 0
        drag = False
    End Sub

    ''' <summary>
    ''' Scans for -s before the form is shown. fadeIn runs before the argument loop would set
    ''' silent, so this early scan lets it use half opacity already; LCase makes the match
    ''' case-insensitive.
    ''' </summary>
    Private Sub AppStarter_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        For Each s As String In My.Application.CommandLineArgs

            If LCase(s) = ARG_PREFIX & ARG_SILENT Then
                silent = True
            End If
        Next
        ' Keeps the designer's opacity as the target for the fades before Opacity is set to 0
        ' below, which leaves the form invisible until fadeIn raises it.
        OpacityAtStartup = Me.Opacity
        Me.CenterToScreen()
        ' Centred on screen first, then moved to the left edge, matching the drag handler.
        Me.Left = 0

        lines(vbML.ml("WMR_WMRun", "AlveNo Starter"), "")
        Me.Opacity = 0


    End Sub

    ''' <summary>
    ''' Set by the error handler and cleared by OK and the exit menu item. While it is true, Close
    ''' returns without closing, so the error stays on screen.
    ''' </summary>
    Dim p_errorOccured As Boolean = False
    ''' <summary>
    ''' True while a warning waits for OK; the warning handler spins on it and btnOK_Click clears
    ''' it.
    ''' </summary>
    Dim p_warningPending As Boolean = False
    ''' <summary>
    ''' Holds the return value of ParseArguments, which Close uses as the process exit code: 0 for
    ''' success or help, 1 for argument or DLL errors, 2 for missing files, Excel start failures or
    ''' unexpected exceptions.
    ''' </summary>
    Dim p_errorLevel As Integer = 0
    ''' <summary>
    ''' These start False; only -debug and -finderror switch them on while ParseArguments reads the
    ''' arguments.
    ''' </summary>
    Dim p_debugModeActive As Boolean = False
    Dim p_findErrorModeActive As Boolean = False

    Private Sub AppStarter_Shown(sender As Object, e As System.EventArgs) Handles MyBase.Shown
        ' Once per start: Mono raises Shown again each time the silent form is made visible.
        RemoveHandler MyBase.Shown, AddressOf AppStarter_Shown
        ' ParseArguments does the whole job; its result becomes the exit code once Close runs.
        p_errorLevel = ParseArguments()
        ' A task that closed the form already is done.
        If IsDisposed Then Exit Sub
        ' A task that left OK hidden has nothing for the user to confirm, so the form closes. When
        ' OK is shown (error, warning, registered add-in or user file), the form stays until OK is
        ' clicked.
        If Not btnOK.Visible Then Me.Close()

        ' A silent run was hidden by -s during parsing; it is made visible again if the form is
        ' still open.
        If silent And Not IsDisposed Then
            Me.Opacity = 100
            Me.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' True only when the current Windows identity is in the Administrators role. Under UAC without
    ''' elevation this is false, which makes the add-in code relaunch the program with the runas
    ''' verb.
    ''' </summary>
    Private Function IsRunAsAdmin() As Boolean
        Dim id = WindowsIdentity.GetCurrent()
        Dim principal = New WindowsPrincipal(id)

        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>
    ''' Reads the command line, then runs these steps in order: help, the no-argument check,
    ''' knowledge base fixes, add-in registration, locator creation and the disabled add-in check,
    ''' file resolution, DLL checks and finally the chosen task. Returns 0 on success, 1 on bad
    ''' arguments or failed DLL checks, and 2 on missing files, Excel failures or exceptions.
    ''' </summary>
    Public Function ParseArguments() As Integer

        Dim wmTask As wmTasks = wmTasks.doNothing
        Dim wmExcelOption As wmExcelOptions = wmExcelOptions.empty
        Dim wmUserFileInfo As Boolean = False
        ' addinsToRegister collects the -r: names, which are later opened in Excel. requiredAddins
        ' collects the -instaddin: names, which are written to the registry.
        Dim addinsToRegister As New List(Of String)
        Dim requiredAddins As New List(Of String)
        Dim dllsTocheck As New List(Of String)
        Dim firstArgument As Boolean = True
        ' The main file path, plus the part after ! when the file is given as file!table.
        Dim mainWorkbook As String = String.Empty
        Dim mainWorkbookTableName As String = String.Empty
        Dim doFixIt As Boolean = True
        Dim argumentCounter As Integer = 0
        ' Window handle taken from -x:hwnd or -xx:hwnd; it stays zero when no handle is given or
        ' the value is not a number.
        Dim hwnd As IntPtr = IntPtr.Zero
        Dim closingExcel As Boolean = False
        Dim secondaryString As String = String.Empty
        Dim checkAddinRegistry As Boolean = True
        Dim skipComAddinCheck As Boolean = False
        Dim loadXLAM As Boolean = False
        Dim showHelp As Boolean = False
        Dim keepWMOpen As Boolean = False
        Dim ignoreMSStoreinstallations As Boolean = False
        Dim RequiredVersion As String = ""
        ' Stage marker for find-error mode. It appears in the failure messages, so a report shows
        ' how far the start got.
        Dim newMilestone As String = String.Empty

        Try

            ' The mode flag starts False on each run, so milestones are recorded only after
            ' -finderror has been read in the loop below.
            If p_findErrorModeActive Then
                newMilestone = "a"
            End If

            lines(vbML.ml("WMR_WMRun", "AlveNo Starter"), vbML.ml("WMR_Parse", "Parsing Arguments"))
            fadeIn()

            firstArgument = True
            mainWorkbook = String.Empty
            Dim loopCounter As Long = 0
            If p_findErrorModeActive Then
                newMilestone = "b"
            End If

            ' Each prefixed argument is lowercased and tested against the options in turn. The
            ' first match wins, and an argument matching no option ends parsing with 1.
            For Each arg As String In My.Application.CommandLineArgs

                If p_findErrorModeActive Then
                    loopCounter += 1
                    newMilestone = "b." & loopCounter
                End If

                ' Only the first argument without the prefix is used; later ones are ignored.
                If Not arg.StartsWith(ARG_PREFIX) Then
                    If firstArgument Then
                        mainWorkbook = arg
                        firstArgument = False

                        ' Strips one pair of surrounding quotes.
                        If mainWorkbook.StartsWith("""") And mainWorkbook.EndsWith("""") Then
                            mainWorkbook = mainWorkbook.Substring(1, mainWorkbook.Length - 2)
                        End If

                        ' Splits file!table. For b.xls!T, InStr gives 6 (1-based), so the table
                        ' name is Substring(6) = T and the file is Substring(0, 5) = b.xls.
                        Dim i As Long = InStr(mainWorkbook, "!")
                        If i > 0 Then
                            mainWorkbookTableName = mainWorkbook.Substring(i)
                            mainWorkbook = mainWorkbook.Substring(0, i - 1)
                        End If

                        ' The extension picks the task. Any other extension leaves doNothing,
                        ' which an option may still change.
                        Select Case LCase(IO.Path.GetExtension(mainWorkbook))
                            Case ".wmuser"
                                wmTask = wmTasks.handleWMUserFile
                            Case ".wmdat"
                                wmTask = wmTasks.openWMDataFile
                            Case ".xls", ".xlsx", ".xlsm", ".xlsb", ".xla", ".xlam", ".xll", ".xlk"
                                wmTask = wmTasks.openExcelFile
                        End Select
                    End If

                Else
                    ' Reset for each option, so only a -x or -xx argument itself is split for a
                    ' window handle after this chain.
                    closingExcel = False
                    arg = LCase(arg)
                    If arg.StartsWith(ARG_PREFIX & ARG_REQUIRE & ARG_DELIMITER) Then
                        ' The add-in name keeps the lowercase form produced by LCase above.
                        addinsToRegister.Add(arg.Substring(Len(ARG_PREFIX & ARG_REQUIRE & ARG_DELIMITER)))
                        secondaryString += "requireAddins " + addinsToRegister.Last
                        ' -r: implies opening Excel unless the file already chose a task.
                        If wmTask = wmTasks.doNothing Then wmTask = wmTasks.openExcelFile
                        argumentCounter += 1
                    ElseIf arg.StartsWith(ARG_PREFIX & ARG_INST_ADDIN & ARG_DELIMITER) Then
                        requiredAddins.Add(arg.Substring(Len(ARG_PREFIX & ARG_INST_ADDIN & ARG_DELIMITER)))
                        secondaryString += "install Addins " + requiredAddins.Last
                        ' Overrides any task chosen from the file extension.
                        wmTask = wmTasks.installAddins
                        argumentCounter += 1
                    ElseIf arg.StartsWith(ARG_PREFIX & ARG_FM20) Then
                        ' The check runs immediately and the application is asked to exit; the
                        ' loop still goes on with the following arguments.
                        Basics.checkFM20Version(Nothing)
                        argumentCounter += 1
                        System.Windows.Forms.Application.Exit()
                    ElseIf arg.StartsWith(ARG_PREFIX & ARG_CHECKDLL & ARG_DELIMITER) Then
                        dllsTocheck.Add(arg.Substring(Len(ARG_PREFIX & ARG_CHECKDLL & ARG_DELIMITER)))
                        secondaryString += "checkDLL " + dllsTocheck.Last
                        ' Flags are combined with Or and read back with isBitSet.
                        wmExcelOption = wmExcelOption Or wmExcelOptions.checkDLLs
                        argumentCounter += 1

                    ElseIf arg.StartsWith(ARG_PREFIX & ARG_NOFIX) Then
                        ' Not counted in argumentCounter, so -nofix on its own still triggers the
                        ' no-arguments error.
                        doFixIt = False
                    ElseIf arg.Equals(ARG_PREFIX & ARG_SILENT) Then
                        silent = True
                        ' Hidden while parsing. Shown makes the form visible again afterwards, and
                        ' a warning shows it so it can be answered.
                        Me.Visible = False
                        argumentCounter += 1
                    ElseIf arg.Equals(ARG_PREFIX & ARG_CHECKWMDLLs) Then
                        secondaryString += "check AlveNo DLLs"
                        wmExcelOption = wmExcelOption Or wmExcelOptions.checkWMDLLs
                        argumentCounter += 1
                    ElseIf arg.StartsWith("-" & ARG_REGWARN & ARG_DELIMITER) Then
                        ' The value after the colon becomes the application id passed to the
                        ' registration tool; a plain -regwarn passes an empty id.
                        RequiredVersion = arg.Substring(Len("-" & ARG_REGWARN & ARG_DELIMITER))
                        secondaryString += "show registration warning for " & RequiredVersion
                        wmExcelOption = wmExcelOption Or wmExcelOptions.showRegistrationWarning
                        argumentCounter += 1
                    ElseIf arg.Equals("-" & ARG_REGWARN) Then
                        RequiredVersion = ""
                        secondaryString += "show registration warning for " & RequiredVersion
                        wmExcelOption = wmExcelOption Or wmExcelOptions.showRegistrationWarning
                        argumentCounter += 1
                    ElseIf arg.Equals(ARG_PREFIX & ARG_FINDERROR) Then
                        secondaryString += "Find-Error-Mode on"
                        p_findErrorModeActive = True
                        argumentCounter += 1
                    ElseIf arg.Equals(ARG_PREFIX & ARG_DEBUG) Then
                        secondaryString += "Debugmode on"
                        p_debugModeActive = True
                        argumentCounter += 1
                    ElseIf arg.Equals(ARG_PREFIX & ARG_TEST) Then
                        secondaryString += "test installation"
                        argumentCounter += 1
                    ElseIf arg.Equals(ARG_PREFIX & ARG_TESTURL) Then
                        secondaryString += "test installation+url "
                        argumentCounter += 1
                    ElseIf arg.Equals(ARG_PREFIX & ARG_INFO) Then
                        ' mainWorkbook holds only what earlier arguments have set, so the file
                        ' must come before -info to appear in this text.
                        secondaryString += "info about userfile " & mainWorkbook

                        wmUserFileInfo = True
                        wmTask = wmTasks.handleWMUserFile
                        argumentCounter += 1
                    ElseIf arg.StartsWith(ARG_PREFIX & ARG_EXCELBITNESS) Then
                        ' Accepted and counted, but only noted in secondaryString.
                        secondaryString += "excel bitness (depriciated)"
                        argumentCounter += 1
                    ElseIf arg.StartsWith(ARG_PREFIX & ARG_EXCELVERSION) Then
                        secondaryString += "require excel version (depriciated)"
                        wmExcelOption = wmExcelOption Or wmExcelOptions.requireVersion
                        argumentCounter += 1
                    ElseIf arg.Equals(ARG_PREFIX & ARG_EXCELCLOSE) Or arg.StartsWith(ARG_PREFIX & ARG_EXCELCLOSE & ARG_DELIMITER) Then
                        secondaryString += "close excel"
                        closingExcel = True
                        ' The close task is added to the current task value; starting from
                        ' doNothing (0), the result is closeExcel (4).
                        wmTask = wmTask + wmTasks.closeExcel
                        argumentCounter += 1
                    ElseIf arg.Equals(ARG_PREFIX & ARG_EXCELKILL) Or arg.StartsWith(ARG_PREFIX & ARG_EXCELKILL & ARG_DELIMITER) Then
                        secondaryString += "kill excel"
                        closingExcel = True
                        wmTask = wmTask + wmTasks.killExcel
                        argumentCounter += 1
                    ElseIf arg.Equals(ARG_PREFIX & ARG_EXCELKILLHIDDEN) Then
                        secondaryString += "kill hidden excel-instances"
                        ' Knowledge base fixes are skipped when hidden instances are killed.
                        doFixIt = False
                        wmTask = wmTask + wmTasks.killHiddenExcelInstances
                        argumentCounter += 1
                    ElseIf arg.Equals(ARG_PREFIX & ARG_REMOVESTOREDMETHOD) Then
                        secondaryString += "remove stored method"
                        ' The stored startup method is reset to methodToBeDetermined and saved at
                        ' once.
                        My.Settings.ExcelStartupMethod = c_WMExcel.eStartupMethod.methodToBeDetermined
                        My.Settings.Save()
                        argumentCounter += 1
                    ElseIf arg.Equals(ARG_PREFIX & ARG_EXCELNEWINSTANCE) Then
                        secondaryString += "force new excel instance"
                        wmExcelOption = wmExcelOption Or wmExcelOptions.forceNewInstance
                        argumentCounter += 1

                    ElseIf arg.Equals(ARG_PREFIX & ARG_DO_ADDIN_CHECKREG) Then
                        ' -doaddincheck clears this flag; the disabled add-in check after locator
                        ' creation runs only when it is False.
                        checkAddinRegistry = False
                        argumentCounter += 1

                    ElseIf arg.Equals(ARG_PREFIX & ARG_SKIP_COMADDIN_CHECK) Then
                        skipComAddinCheck = True
                        argumentCounter += 1

                    ElseIf arg.Equals(ARG_PREFIX & ARG_LOAD_XLAM) Then
                        loadXLAM = True
                        argumentCounter += 1

                    ElseIf arg.Equals(ARG_PREFIX & ARG_HELP) Then
                        showHelp = True
                        argumentCounter += 1

                    ElseIf arg.Equals(ARG_PREFIX & ARG_KEEPWMOPEN) Then

                        ' -keep and -imst are not counted in argumentCounter.
                        keepWMOpen = True

                    ElseIf arg.Equals(ARG_PREFIX & ARG_IGNORE_MS_STORE) Then
                        ignoreMSStoreinstallations = True

                    Else
                        ' Rebuilds the command line with the program path reduced to its file name
                        ' for the message; the position reported for the bad argument is
                        ' argumentCounter + 2.
                        Dim lineProg As String = Path.GetFileName(System.Environment.GetCommandLineArgs(0))
                        Dim lineFile As String = Replace(Environment.CommandLine, System.Environment.GetCommandLineArgs(0), lineProg)
                        XLLocator_errorOccured(String.Format(vbML.ml("WMR_WrongArgs", "Wrong Arguments in command: {0}"), lineFile),
                                               String.Format(vbML.ml("WMR_SyntaxError", "Syntax error in argument {0}:'{1}'"), argumentCounter + 2, arg))
                        Return 1
                    End If

                End If

                ' For -x:1234, Split gives {-x, 1234} and hwnd becomes 1234. A value CInt cannot
                ' convert leaves hwnd at zero.
                If closingExcel Then
                    Dim argArray() = Split(arg, ARG_DELIMITER)
                    If argArray.Length > 1 Then
                        Try
                            hwnd = New IntPtr(CInt(argArray(1)))
                        Catch ex As Exception
                            hwnd = IntPtr.Zero
                        End Try
                    End If

                End If
            Next

            ' Help only shows the option list and returns 0 without running any task. OK stays
            ' hidden, so Shown then closes the form.
            If showHelp Then
                MsgBox("Arguments" + vbCrLf +
                       "           -" & ARG_DEBUG & "          Create Debug Information" + vbCrLf +
                       "           -" & ARG_TEST & "           Test Installation and OS" + vbCrLf +
                       "           -" & ARG_IGNORE_MS_STORE & "           Ignore MS Store Installations" + vbCrLf +
                       "           -checkFM20      Test Installation and Version of FM20.DLL" + vbCrLf +
                       "           -" & ARG_NOFIX & "          do not run fixit-procedure to deal with knowledge-base-problems" + vbCrLf +
                       "           -" & ARG_TESTURL & "        Test Installation and OS and send to url silently !" + vbCrLf +
                       "           -" & ARG_REQUIRE & ":xxx          Require (load) xla files" + vbCrLf +
                       "           -" & ARG_CHECKDLL & ":xxx        Check for dll-registration of dll-files" + vbCrLf +
                       "           -" & ARG_CHECKWMDLLs & "         Check for all AlveNo dlls" + vbCrLf +
                       "           -" & ARG_REQUIREDLLX & "           Unregister and Re-register dlls" + vbCrLf +
                "           -" & ARG_EXCELNEWINSTANCE & "             Force new Instance of excel" + vbCrLf +
               "           -" & ARG_REGWARN & ":xxx    Show Registration Warning if required (xxx is the applicationId, Bemessung Holzbau as default)" + vbCrLf +
               "           -" & ARG_EXCELVERSION & ":>=10     Inform user if Excel Version is too low (conditions may be nothing or =, <=,>=,<,>,<>)" + vbCrLf +
               "           -" & ARG_EXCELBITNESS & ":xx     Inform user if Excel Version does not match required bitness of 32-bit (xx=32) or 64 bit (xx=64)." + vbCrLf +
               "                          " + vbCrLf +
               "           -" & ARG_DO_ADDIN_CHECKREG & "   Check registry for disabled Addins" + vbCrLf +
               "           -" & ARG_SKIP_COMADDIN_CHECK & " Skip the com-addin check" + vbCrLf +
               "           -" & ARG_INST_ADDIN & ":xxx  register excel addin with given file (replace existing entry, if entry for same filename but different" + vbCrLf +
               "                           path exists)." + vbCrLf +
              "           -" & ARG_SILENT & "              silent" + vbCrLf +
              "           -" & ARG_LOAD_XLAM & "           load wm.xlam-file instead of wm.xla-file" + vbCrLf +
              "           -" & ARG_INFO & "           Information about wmuser files (ignored with other files)" + vbCrLf +
               "   " + vbCrLf +
               "           -" & ARG_EXCELCLOSE & "{:hwnd}       Close Excel Application (ask to save) optional window handle" + vbCrLf +
               "           -" & ARG_EXCELKILL & "{:hwnd}      Quit Excel Application (without saving) optional window handle" + vbCrLf +
               "           -" & ARG_EXCELKILLHIDDEN & "             Kill all hidden Excel Application Instances" + vbCrLf +
               "           -" & ARG_REMOVESTOREDMETHOD & "            Reset stored Startup-Method" + vbCrLf +
               "           -" & ARG_KEEPWMOPEN & "           Keep AlveNo Workbooks open" + vbCrLf +
               "           -rdi            Run Demo Initial" + vbCrLf +
               "   " + vbCrLf +
               "           -" & ARG_HELP & "              help" + vbCrLf, MsgBoxStyle.MsgBoxSetForeground, Application.ProductName + " CommandLine - Arguments")
                Return 0
            End If

            ' Nothing to do: no file, no counted option and no -info.
            If (mainWorkbook = "") And (argumentCounter = 0) And (Not wmUserFileInfo) Then
                XLLocator_errorOccured(vbML.ml("WMR_NoArgs", "No Arguments provided"), "")
                Return 1
            End If

            If p_findErrorModeActive Then
                newMilestone = "c"
            End If

            If p_findErrorModeActive Then
                newMilestone = "d.1"
            End If
            ' Fix failures are swallowed so the start goes on; line2 is passed to fixIt.
            If doFixIt Then
                Try
                    line1 = vbML.ml("WMR_runFixIt", "Run MS KnowledgeBase fixes")
                    Basics.fixIt(line2)
                Catch ex As Exception
                End Try

            End If

            If p_findErrorModeActive Then
                newMilestone = "d.2"
            End If

            Dim addinIndex As Object
            ' Registers each -instaddin file as an OPEN value under the current user's Excel 16.0
            ' Options key, the values Excel reads to load add-ins at start.
            If wmTask = wmTasks.installAddins Then

                Me.line2 = "Install Addin"

                addinIndex = 0
                Dim registryPath As String = "SOFTWARE\Microsoft\Office\16.0\Excel\Options"
                ' Opened read-only for scanning; a writable handle is opened only when a value has
                ' to be written.
                Dim myKey As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(registryPath)
                Dim regEntry As String
                Dim regValue As String
                Dim registryMaxEntry As String = ""
                Dim anyRegistryIndexPresent As Boolean = False
                For Each myAddin As String In requiredAddins

                    Dim isMyAddinRegistered As Boolean = False
                    ' Scans every OPEN value for two things: the highest number after OPEN, and an
                    ' entry whose file name matches the add-in, whatever its directory; a matching
                    ' entry is overwritten with the new quoted path.
                    For Each regEntry In myKey.GetValueNames()
                        If regEntry.Length >= "OPEN".Length Then
                            If (LCase(regEntry.Substring(0, Len("OPEN"))) = LCase("OPEN")) Then
                                ' The highest number after OPEN, whatever order the values come in.
                                If regEntry.Length > "OPEN".Length Then
                                    anyRegistryIndexPresent = True
                                    ' Val compares numerically: with OPEN, OPEN1 and OPEN3
                                    ' present, registryMaxEntry ends as 3.
                                    If Val(regEntry.Substring(Len("OPEN"))) > Val(registryMaxEntry) Then registryMaxEntry = regEntry.Substring(Len("OPEN"))
                                Else
                                    ' A bare OPEN counts as present, so a new entry is then
                                    ' numbered rather than written as OPEN again.
                                    anyRegistryIndexPresent = True
                                End If
                                ' Quotes are trimmed from both sides so that the file name
                                ' comparison ignores them.
                                myAddin = myAddin.TrimStart(Chr(34))
                                myAddin = myAddin.TrimEnd(Chr(34))
                                regValue = myKey.GetValue(regEntry).ToString
                                regValue = regValue.TrimStart(Chr(34))
                                regValue = regValue.TrimEnd(Chr(34))

                                ' Only the file name is compared, so the same add-in at another
                                ' path replaces the old entry instead of adding a second one.
                                If Path.GetFileName(myAddin) = Path.GetFileName(regValue) Then
                                    Try

                                        Dim myKeyWriteable As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(registryPath, True)
                                        If myKeyWriteable Is Nothing Then
                                            'we have to be admin to access this key
                                            Try
                                                If Not IsRunAsAdmin() Then
                                                    ' Launch itself as administrator
                                                    Dim proc As New ProcessStartInfo
                                                    ' The runas verb needs shell execution to request
                                                    ' elevation; the elevated copy receives only this
                                                    ' add-in's argument.
                                                    proc.UseShellExecute = True
                                                    proc.WorkingDirectory = Environment.CurrentDirectory
                                                    proc.FileName = Application.ExecutablePath
                                                    ' The relaunch gets only this add-in's argument,
                                                    ' quoted; other arguments of this run are not passed on.
                                                    proc.Arguments = """" & ARG_PREFIX & ARG_INST_ADDIN & ARG_DELIMITER & myAddin & """"
                                                    proc.Verb = "runas"
                                                    Process.Start(proc)
                                                    Application.Exit()
                                                End If
                                            Catch ex As Exception
                                                Exit Try ' Cancelled - most likely the uac
                                            End Try
                                        Else
                                            ' The value is written quoted, matching the form
                                            ' trimmed above.
                                            myKeyWriteable.SetValue(regEntry, String.Format("""{0}""", myAddin))
                                            myKeyWriteable.Close()
                                            Me.line1 = String.Format("Addin newly set as key {0}", regEntry)
                                            Me.line2 = String.Format("""{0}""", myAddin)
                                            ' OK is shown so the form waits for the user instead
                                            ' of closing in Shown.
                                            btnOK.Visible = True
                                            isMyAddinRegistered = True
                                        End If


                                    Catch ex As System.ArgumentException
                                    Catch ex As System.Security.SecurityException
                                    Catch ex As System.ObjectDisposedException
                                    Catch ex As System.Exception
                                    End Try
                                End If
                            End If
                        End If

                    Next
                    ' No entry matched, so a new value follows the highest number: with OPEN,
                    ' OPEN1 and OPEN3 the new value is OPEN4; with only OPEN it is OPEN1; with no
                    ' OPEN values at all it is plain OPEN.
                    If Not isMyAddinRegistered Then
                        If registryMaxEntry = "" Then
                            registryMaxEntry = 0
                            addinIndex = 1
                        Else
                            addinIndex = CInt(registryMaxEntry) + 1
                        End If

                        Try
                            Dim myKeyWriteable As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(registryPath, True)
                            If myKeyWriteable Is Nothing Then
                                'we have to be admin to access this key
                                If Not IsRunAsAdmin() Then
                                    ' Launch itself as administrator
                                    Dim proc As New ProcessStartInfo
                                    proc.UseShellExecute = True
                                    proc.WorkingDirectory = Environment.CurrentDirectory
                                    proc.FileName = Application.ExecutablePath
                                    proc.Arguments = """" & ARG_PREFIX & ARG_INST_ADDIN & ARG_DELIMITER & myAddin & """"
                                    proc.Verb = "runas"
                                    Process.Start(proc)
                                    Application.Exit()
                                End If
                            Else
                                ' With no OPEN value present, the first entry gets the bare name
                                ' OPEN rather than OPEN1.
                                If Not anyRegistryIndexPresent Then
                                    myKeyWriteable.SetValue("OPEN", String.Format("""{0}""", myAddin))
                                Else
                                    myKeyWriteable.SetValue("OPEN" & addinIndex, String.Format("""{0}""", myAddin))
                                End If
                                myKeyWriteable.Close()
                                Me.line1 = String.Format("Addin added as key {0}", IIf(anyRegistryIndexPresent, "OPEN" & addinIndex, "OPEN"))
                                Me.line2 = String.Format("""{0}""", myAddin)
                                ' OK is shown so the form waits for the user instead of closing in
                                ' Shown.
                                btnOK.Visible = True
                            End If
                        Catch ex As System.Exception
                        End Try
                    End If
                Next myAddin
                myKey.Close()

            End If

            'initialize the excellocator object.
            'this creates an instance of alveno-excel or uses an existing one
            'application can be touched, but is still invisible

            XLLocator = New ExcelLocator(loadXLAM)
            XLLocator.findErrorMode = p_findErrorModeActive

            Dim excel As Object = Nothing

            If p_findErrorModeActive Then
                newMilestone = "e"
            End If
            ' Runs for -doaddincheck, which sets checkAddinRegistry to False.
            If Not checkAddinRegistry Then
                Me.line1 = vbML.ml("WMR_cdEA", "Checking disabled Excel-Addins")
                Me.line2 = ""
                XLLocator.checkReg_EnableDisabledAddins()
            End If

            If p_findErrorModeActive Then
                newMilestone = "f." & CInt(wmTask)
            End If

            Select Case wmTask

                Case wmTasks.openExcelFile, wmTasks.openWMDataFile

                    Dim xl As String
                    Dim startdir As String
                    ' Built only for the not-found message.
                    Dim searchpath As String = String.Join(Path.PathSeparator, Basics.Paths.ProgramSearchPaths())
                    ' searchFile gives the found path, or an empty string when nothing is found.
                    startdir = XLLocator.searchFile(mainWorkbook, Nothing)

                    ' The error applies only when a name was given.
                    If startdir = "" And mainWorkbook <> "" Then
                        XLLocator_errorOccured(String.Format(vbML.ml("WMR_fileNF01", "File not found: {0}"), mainWorkbook),
                                               String.Format(vbML.ml("WMR_fileSP", "Searchpath: {0}"), searchpath))
                        Return 2
                    End If
                    mainWorkbook = startdir

                    ' Each -r: add-in is resolved the same way and replaced in the list by its
                    ' found path; the first one not found ends the run with 2.
                    For addinIndex = 0 To addinsToRegister.Count - 1
                        Try
                            LCase(Path.GetDirectoryName(mainWorkbook))
                        Catch ex As Exception
                        End Try
                        xl = addinsToRegister(addinIndex)
                        startdir = XLLocator.searchFile(xl, Nothing)
                        If startdir = "" And xl <> "" Then
                            XLLocator_errorOccured(String.Format(vbML.ml("WMR_fileNF01", "File not found: {0}"), xl),
                                                   String.Format(vbML.ml("WMR_fileSP", "Searchpath: {0}"), searchpath))
                            Return 2
                        End If
                        addinsToRegister(addinIndex) = startdir
                    Next
                    ' Set here so that a later Exit Function in this branch returns 0.
                    ParseArguments = 0

                Case wmTasks.handleWMUserFile
                Case Else 'just to avoid annoying warnings..

            End Select

            'load excel via the excellocator
            'do not switch screenupdating of alveno-excel
            'do not hide

            If p_findErrorModeActive Then
                newMilestone = "g"
                loopCounter = 0

            End If

            If isBitSet(wmExcelOption, wmExcelOptions.checkWMDLLs) Then
                ' AlveNo DLLs go to the front, so they are checked before those named with -dll:.
                dllsTocheck.InsertRange(0, AlveNoDLLs)
            End If
            Dim dllBad As String = String.Empty
            Dim dllBadCounter As Integer = 0

            If dllsTocheck.Count > 0 Then
                If p_findErrorModeActive Then
                    loopCounter += 1
                    newMilestone = "g." & loopCounter

                End If
                Me.line1 = vbML.ml("WMR_cdll", "Checking DLLs")

                For Each dllName As String In dllsTocheck
                    Me.line2 = dllName
                    ' checkDLL tries to create each DLL's info object through COM.
                    If Not checkDLL(dllName) Then
                        dllBadCounter += 1
                        ' The failed names are collected for the error message.
                        dllBad += dllName
                        If dllBad <> "" Then dllBad += ", "
                    End If
                Next

                If dllBadCounter = 0 Then Me.line2 = String.Format(vbML.ml("WMR_cdllOK", "{0} DLL Files checked OK"), dllsTocheck.Count)
                ' Any failed DLL stops the start with 1 before the task runs.
                If dllBadCounter > 0 Then
                    XLLocator_errorOccured(IIf(dllBadCounter = 1, vbML.ml("WMR_cdllErr1", "Die folgende DLL-Datei konnte nicht aufgerufen werden:"),
                                          vbML.ml("WMR_cdllErr2", "Die folgenden DLL-Dateien konnten nicht aufgerufen werden:")), dllBad & ". " & vbML.ml("WMR_cdllErr3", "Die Installation ist nicht vollständig."))
                    Return 1
                End If
            End If


            Select Case wmTask


                Case wmTasks.closeExcel

                    If p_findErrorModeActive Then
                        newMilestone = "h.1"
                    End If
                    ' The same call as the kill branch, except for the second argument: False
                    ' here, True for -xx. hwnd is zero when no handle was given.
                    XLLocator.CloseExcel(hwnd, False, silent)
                    ' Close fades out and exits, unless an error is pending, in which case the
                    ' form waits for OK.
                    Close()

                Case wmTasks.killExcel

                    If p_findErrorModeActive Then
                        newMilestone = "h.2"
                    End If
                    XLLocator.CloseExcel(hwnd, True, silent)
                    Close()

                Case wmTasks.killHiddenExcelInstances

                    If p_findErrorModeActive Then
                        newMilestone = "h.3"
                    End If

                    XLLocator.CloseInvisibleExcelProcesses()
                    Close()

                Case wmTasks.openExcelFile, wmTasks.openWMDataFile

                    If p_findErrorModeActive Then
                        newMilestone = "h.4"
                    End If

                    Try
                        XLLocator.loadXLAM = loadXLAM
                        ' Outside find-error mode, a failure reported through errorOccured sets
                        ' p_errorOccured, which skips workbook opening and Close and leaves the
                        ' error on screen.
                        excel = XLLocator.getExcelInstance(isBitSet(wmExcelOption, wmExcelOptions.forceNewInstance), addinsToRegister, skipComAddinCheck, ignoreMSStoreinstallations)

                        If p_findErrorModeActive Then
                            Try
                                newMilestone = "h.4.1_App:(" + TypeName(excel) + ")"
                                newMilestone += "; Caption"
                                newMilestone += " (" + TypeName(excel.caption) + ")"
                            Catch ex As Exception
                                'atempting to reas the object-type
                            End Try

                        ElseIf p_errorOccured Then
                            Exit Select
                        End If

                    Catch ex As System.Exception
                        ' Messages appear only in find-error mode, with the milestone as title; in
                        ' debug mode as well, OK mails the log. The result is 2 in every case.
                        If p_findErrorModeActive Then
                            If p_debugModeActive Then
                                Dim response As MsgBoxResult = MsgBox("Fehler beim Starten von Excel." & vbNewLine &
                                                         "Das Startmodul konnte nicht auf das Anwendungs-Objekt von Excel zugreifen." & vbNewLine &
                                                         "Wechseln Sie auf das Menü ALVENO oder" & vbNewLine &
                                                         "oder öffnen Sie eine Instanz von Excel und starten dann Bemessung Holzbau erneut." & vbNewLine &
                                                         "Drücken Sie OK um die Logdatei per E-Mail an AlveNo zu senden",
                                                         MsgBoxStyle.OkCancel, newMilestone)

                                If response = MsgBoxResult.Ok Then
                                    p_log.mail()
                                End If
                            Else
                                MsgBox("Fehler beim Starten von Excel." & vbNewLine &
                                       "Das Startmodul konnte nicht auf das Anwendungs-Objekt von Excel zugreifen." & vbNewLine &
                                       "Wechseln Sie auf das Menü ALVENO oder" & vbNewLine &
                                       "oder öffnen Sie eine Instanz von Excel und starten dann Bemessung Holzbau erneut.",
                                       MsgBoxStyle.OkOnly, newMilestone)
                            End If
                        End If
                        Return 2
                    End Try  'excel

                    Try
                        ' Setting the caption is the first late-bound call on Excel. If it fails,
                        ' the start is reported as blocked and the function returns the 0 set
                        ' earlier, leaving the form for Shown to close.
                        excel.caption = "AlveNo"
                    Catch ex As Exception
                        MsgBox("Der automatische Programmstart von Excel wurde vom System verhindert." & vbNewLine &
                                   "Bitte Starten Sie Excel manuell und versuchen es erneut, " & vbNewLine &
                                   "oder verwenden Sie das alternative Start-Icon.",
                                   MsgBoxStyle.Critical, "Programmstart von System verhindert.")
                        Exit Function
                    End Try

                    ' Add-ins are opened before the main workbook.
                    For Each aName As String In addinsToRegister
                        If p_findErrorModeActive Then
                            newMilestone = "h.4.2_" & aName
                        End If

                        XLLocator.openWorkbook(excel, aName, False, Nothing, False)
                    Next

                    If mainWorkbook <> "" Then
                        If p_findErrorModeActive Then
                            newMilestone = "h.4.3_" & mainWorkbook
                        End If

                        Select Case wmTask
                            Case wmTasks.openExcelFile
                                ' True, the table name and keepWMOpen are passed only for the main
                                ' workbook; the add-ins above get False for both flags and no
                                ' table name.
                                XLLocator.openWorkbook(excel, mainWorkbook, True, mainWorkbookTableName, keepWMOpen)
                                ParseArguments = 0
                            Case wmTasks.openWMDataFile
                                Try
                                    ' Data files are handed, with their path, to a macro in the
                                    ' workbooks already loaded, through Excel's Run.
                                    excel.Run("wmprojectLoadFromDOTNET", mainWorkbook)
                                Catch ex As System.Runtime.InteropServices.COMException
                                    ' Each listed error code gets its own message. Any other code
                                    ' is shown in full, and its hex form prefixed with &H is
                                    ' copied to the clipboard.
                                    Select Case ex.ErrorCode
                                        Case -2146827284
                                            MsgBox("Der Programmkern von AlveNo ist noch nicht geladen", MsgBoxStyle.Exclamation, "Nichts geladen")
                                        Case -2146788248
                                            MsgBox(String.Format("Es trat ein Fehler beim Laden von {0} auf.", mainWorkbook) & vbNewLine & vbNewLine & ex.ToString, MsgBoxStyle.Information, "Fehler beim Laden")
                                        Case Else
                                            MsgBox(ex.ToString, MsgBoxStyle.Exclamation, "Unbekannter Fehler beim Laden")
                                            Clipboard.SetText("&H" & Hex(ex.ErrorCode))
                                    End Select
                                End Try
                        End Select
                    Else
                        ' With no file given, -regwarn shows the registration warning through a
                        ' type in the WMSecure assembly, which is created and called late-bound.
                        If isBitSet(wmExcelOption, wmExcelOptions.showRegistrationWarning) Then
                            If p_findErrorModeActive Then
                                newMilestone = "h.4.3.1_" & mainWorkbook
                            End If

                            Dim intermediateExcel As Reflection.Assembly = Nothing

                            Try
                                ' The assembly is tried first by its full strong name; on failure,
                                ' the DLL file is looked for in a list of directories, starting
                                ' with the one that holds this executable.
                                intermediateExcel = Reflection.Assembly.Load("WMSecure, Version=14.8.0.0, Culture=neutral, PublicKeyToken=5f3989f01086e2f4")
                            Catch ex As Exception
                                Try
                                    Dim PathListToLoadWMSecure As New List(Of String)
                                    PathListToLoadWMSecure.Add(Path.GetDirectoryName(Path.GetFullPath(New Uri(Reflection.Assembly.GetExecutingAssembly.CodeBase, True).AbsolutePath)))
                                    PathListToLoadWMSecure.Add("d:\-31- AlveNo\dev\vb.net_productive\WMSecNet\WMSecNet\bin\Debug")
                                    PathListToLoadWMSecure.Add("c:\Windows\Microsoft.NET\assembly\GAC_MSIL\AlveNo") 'das ist der dll-Location-Pfad - das Programm sucht hier aber vermutlich auch selbst - finde nur grad nichts
                                    Dim WMSecureDllName As String = "WMSecure.dll"
                                    Dim WMSecureDllPath As String = ""

                                    ' The first directory containing the file is used. If none has
                                    ' it, the last combined path is left set, LoadFrom fails, that
                                    ' failure is swallowed and no warning is shown.
                                    For Each p As String In PathListToLoadWMSecure
                                        WMSecureDllPath = IO.Path.Combine(p, WMSecureDllName)
                                        If IO.File.Exists(WMSecureDllPath) Then Exit For
                                    Next

                                    If WMSecureDllPath <> "" Then
                                        intermediateExcel = Reflection.Assembly.LoadFrom(WMSecureDllPath)
                                    End If
                                Catch ex2 As Exception
                                End Try
                            End Try

                            If Not IsNothing(intermediateExcel) Then
                                Dim WredTool As Object = Activator.CreateInstance(intermediateExcel.GetType("AlveNo.Secure.c_WMReg"))
                                ' appid receives the -regwarn value, which is empty for a plain
                                ' -regwarn.
                                WredTool.appid = RequiredVersion
                                WredTool.UI_ShowRegWarnIfRequired()
                            End If
                        End If
                    End If

                    ' Also reached after a COM error in the data file load, since that error is
                    ' caught above.
                    Close()

                Case wmTasks.handleWMUserFile

                    If p_findErrorModeActive Then
                        newMilestone = "h.5"
                    End If

                    ' Display form of the path, used only in the status texts and the info dialog.
                    Dim userFileName As String = Basics.Paths.replacePathByDisplayNames(mainWorkbook)

                    If wmUserFileInfo Then
                        Me.line1 = String.Format(vbML.ml("WMR_dUserFile", "Display information for Userfile {0}"), userFileName)
                        Me.line2 = ""
                        Dim u As c_wmUser
                        If mainWorkbook = "" Then
                            u = New c_wmUser()
                        Else
                            u = New c_wmUser(mainWorkbook)
                        End If
                        Dim frmUserInfo As New frmUserFileInfo
                        frmUserInfo.fileName = userFileName
                        ' A status of -1 reads as OK, 0 as an error, and anything else as unknown.
                        Select Case u.Status
                            Case -1
                                frmUserInfo.status = vbML.ml("WMR_StatusOK", "[OK]")
                            Case 0
                                frmUserInfo.status = vbML.ml("WMR_StatusERR", "[!ERROR!]")
                            Case Else
                                frmUserInfo.status = vbML.ml("WMR_StatusUK", "[unknown]")
                        End Select
                        frmUserInfo.infoText = ""
                        frmUserInfo.infoText += vbML.ml("WMR_Header", "Header") + ":" + vbNewLine
                        frmUserInfo.infoText += u.headers(0) + vbNewLine
                        frmUserInfo.infoText += u.headers(1) + vbNewLine
                        frmUserInfo.infoText += vbNewLine
                        frmUserInfo.infoText += vbML.ml("WMR_Licee", "Licencee") + ":" + vbNewLine
                        frmUserInfo.infoText += u.licence + vbNewLine
                        ' Modal; the starter closes after the dialog is dismissed.
                        frmUserInfo.ShowDialog(Me)
                        frmUserInfo = Nothing
                        Me.line2 = vbML.ml("WMR_done", "Done")
                        Me.Close()

                    Else

                        Me.line1 = String.Format(vbML.ml("WMR_InstUFile", "Install Userfile {0}"), userFileName)
                        Dim wmUser As c_wmUser
                        Try
                            wmUser = New c_wmUser()
                            ' A False result leaves only the install line shown, with no icon.
                            If wmUser.installUserFile(mainWorkbook) Then
                                Me.line2 = vbML.ml("WMR_UFileInstOK", "Userfile Installed")
                                PictureBox2.Image = SystemIcons.Information.ToBitmap
                                PictureBox2.Visible = True
                            End If
                        Catch ex As System.Exception
                            Me.line1 = String.Format(vbML.ml("WMR_UserFileKO", "Error installing Userfile {0}"), userFileName)
                            Me.line2 = ex.Message
                            PictureBox2.Image = SystemIcons.Error.ToBitmap
                            PictureBox2.Visible = True
                        End Try

                        ' OK is shown in every outcome, so the form waits for the user to read the
                        ' result.
                        btnOK.Visible = True
                    End If

            End Select

            ' A task that closed the form has shown the log already.
            If p_debugModeActive And Not IsDisposed Then
                MsgBox(p_log.FileName)
            End If

            Return 0

        Catch ex As Exception

            ' Any unexpected exception ends here with 2. In find-error mode the milestone shows
            ' the last stage reached, and OK mails the log only when debug mode is also on.
            If p_findErrorModeActive Then
                Dim msgResult As MsgBoxResult = MsgBox(String.Format("Beim Programmstart ist ein Fehler an der Stelle {0} aufgetreten." & vbNewLine & vbNewLine &
                                         "Versuchen Sie das Programm direkt zu starten oder installieren Sie die Anwendung erneut." & vbNewLine & vbNewLine &
                                         "Aufruf: {1}, {2}" & vbNewLine & "{3}",
                                         newMilestone, AssemblyFileName, String.Join(" ", My.Application.CommandLineArgs), ex.ToString),
                                         MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, "Fehler beim Programmstart")
                If msgResult = MsgBoxResult.Ok Then
                    If p_debugModeActive Then
                        p_log.mail()
                    End If
                End If
            Else
                MsgBox(String.Format("Beim Programmstart ist ein Fehler an der Stelle {0} aufgetreten." & vbNewLine & vbNewLine &
                                         "Versuchen Sie das Programm direkt zu starten oder installieren Sie die Anwendung erneut." & vbNewLine & vbNewLine &
                                         "Aufruf: {1}, {2}" & vbNewLine & "{3}",
                                         "", AssemblyFileName, String.Join(" ", My.Application.CommandLineArgs), ex.ToString),
                                         MsgBoxStyle.Critical, "Fehler beim Programmstart")
            End If
            Return 2
        End Try
    End Function

    ''' <summary>
    ''' The executable's file name without extension, taken from the assembly's CodeBase URI with
    ''' escapes such as %20 decoded; falls back to WMRun if that fails.
    ''' </summary>
    ReadOnly Property AssemblyFileName() As String
        Get
            Try
                Dim codeBase As String = Reflection.Assembly.GetExecutingAssembly.CodeBase
                Dim UNCPath As New UriBuilder(codeBase)
                Return IO.Path.GetFileNameWithoutExtension(Uri.UnescapeDataString(UNCPath.Path))
            Catch ex As Exception
                Return "WMRun"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Cehcks if the specified dll can be started by creaating an instance of the "c_wmDllInfo inside.
    ''' That inside is supposed to contain information about the specified dll which can be read for debug
    ''' purposes (e.g. File-Name, location etc.)
    ''' </summary>
    ''' <param name="DllName">Name of the dll to be checked (File-extension will be stripped)</param>
    ''' <param name="propertiesDictionary"></param>
    ''' <returns></returns>
    Private Function checkDLL(DllName As String, Optional ByRef propertiesDictionary As Dictionary(Of String, Object) = Nothing) As Boolean
        ' Only the name counts, so WMMain.dll and WMMain both lead to the COM ProgID
        ' WMMain.c_wmDllInfo.
        DllName = Path.GetFileNameWithoutExtension(DllName)
        Try
            Dim wmDll As Object = CreateObject(DllName + ".c_wmDllInfo", String.Empty) 'key-element, name of dll It always must exist, as it is just the dll-name

            Dim dllProperties As String() = {"version", "name", "path", "version"}
            ' Failures while reading the properties are ignored; the result depends only on
            ' whether the object could be created.
            Try
                For Each iName As String In dllProperties
                    Dim iItem As Object
                    Try
                        iItem = CallByName(wmDll, iName, CallType.Get)
                    Catch ex As Exception
                        iItem = Nothing
                    End Try
                    propertiesDictionary.Add(iName, iItem)
                Next
            Catch ex As Exception

            End Try
            Return True
        Catch ex As Exception
            ' A failed creation counts as a pass in a 64-bit process (IntPtr.Size 8) and as a
            ' failure in a 32-bit one.
            If IntPtr.Size = 8 Then
                Return True
            Else
                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' The DLLs checked for -wmdlls; checkDLL creates the c_wmDllInfo object of each.
    ''' </summary>
    Private Function AlveNoDLLs() As List(Of String)
        Return New List(Of String)(New String() {"WMMain", "WMSecure", "WMDraw", "WMCalc"})
    End Function


    ''' <summary>
    ''' True when every bit of optionBit is set. With forceNewInstance Or checkWMDLLs = 9, testing
    ''' checkWMDLLs gives 9 And 8 = 8, which is true, and testing checkDLLs gives 9 And 4 = 0, which
    ''' is false.
    ''' </summary>
    Private Function isBitSet(optionsValue As Long, optionBit As Long) As Boolean
        Return (optionsValue And optionBit) = optionBit
    End Function

    ''' <summary>
    ''' Shows a warning and blocks until OK clears p_warningPending. The message and details are
    ''' hashed with MD5 into a 32-character hex fingerprint. A ticked box adds it to DoNotShowAgain,
    ''' and the same text is skipped on later runs once Close has saved the settings.
    ''' </summary>
    Private Sub XLLocator_warningOccured(ByVal warningMessage As String, ByVal warningDetails As String, showDoNotAnswerAgain As Boolean) Handles XLLocator.warningOccured
        Dim fingerPrintMD5 As New MD5CryptoServiceProvider
        ' ASCII encoding turns characters outside ASCII into ?, so texts that differ only in such
        ' characters share a fingerprint.
        Dim message As Byte() = Encoding.ASCII.GetBytes(String.Format("[{0}][{1}]", warningMessage, warningDetails))
        message = fingerPrintMD5.ComputeHash(message)
        Dim fingerPrint As String = ""
        For Each e As Byte In message
            fingerPrint += e.ToString("x2")
        Next
        If Not My.Settings.DoNotShowAgain.Contains(fingerPrint) Then
            Me.line1 = warningMessage
            Me.line2 = warningDetails
            PictureBox2.Image = SystemIcons.Warning.ToBitmap
            PictureBox2.Visible = True
            ' The locator decides whether the warning may be suppressed; when the box is hidden,
            ' the warning is always shown.
            CheckBox1.Visible = showDoNotAnswerAgain
            CheckBox1.Text = vbML.ml("WMR_dnsa", "nicht mehr anzeigen")
            btnOK.Visible = True
            p_warningPending = True
            ' A silent run is hidden while parsing; the warning must be seen to be answered.
            Me.Visible = True
            Refresh()
            ' Pumps messages so OK can be clicked while the locator event that raised this warning
            ' waits inside ParseArguments.
            Do
                Application.DoEvents()
            Loop While p_warningPending
            PictureBox2.Visible = False
            CheckBox1.Visible = False
            ' Stored only when the box was shown and ticked.
            If CheckBox1.Checked Then
                My.Settings.DoNotShowAgain.Add(fingerPrint)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the error with OK and sets p_errorOccured, so Close will not close until OK clears it.
    ''' ParseArguments also calls this directly for its own argument, file and DLL errors.
    ''' </summary>
    Private Sub XLLocator_errorOccured(ByVal errorMessage As String, ByVal errorDetails As String) Handles XLLocator.errorOccured
        Me.line1 = errorMessage
        Me.line2 = errorDetails
        PictureBox2.Image = SystemIcons.Error.ToBitmap
        PictureBox2.Visible = True
        btnOK.Visible = True
        Refresh()
        p_errorOccured = True
        If p_debugModeActive Then
            p_log.logLine("ERROR")
            p_log.logLine("    " & errorMessage)
            p_log.logLine("    " & errorDetails)
        End If
    End Sub

    ''' <summary>
    ''' Writes the label directly, bypassing line1, so p_line1 keeps its old value; a later line1
    ''' assignment equal to that old value is skipped by the setter and does not replace this text.
    ''' </summary>
    Private Sub XLLocator_statusTextUpdated(ByVal newText As String) Handles XLLocator.statusTextUpdated
        If p_debugModeActive Then
            p_log.logLine(newText)
        End If
        AnimatedLabel1.Text = newText
        Refresh()

    End Sub

    ''' <summary>
    ''' Writes the label directly, bypassing line2, so the same stale-cache rule applies to p_line2.
    ''' </summary>
    Private Sub XLLocator_commentUpdated(ByVal newText As String) Handles XLLocator.commentUpdated
        If p_debugModeActive Then
            p_log.logLine("    " & newText)
        End If
        AnimatedLabel2.Text = newText
        Refresh()
    End Sub

    ''' <summary>
    ''' Exit from the menu clears any pending error so that Close actually closes.
    ''' </summary>
    Private Sub BeendenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BeendenToolStripMenuItem.Click
        lines(vbML.ml("WMR_Shutdown", "Shutdown"), "")
        p_errorOccured = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Shadows the form's Close so that every close in this class goes through the pause and the
    ''' fade. With an error pending it returns at once; otherwise it waits 500 ms, fades over 600
    ''' ms, sets the exit code from p_errorLevel and saves the settings, including any new
    ''' DoNotShowAgain fingerprints.
    ''' </summary>
    Public Shadows Sub Close()

        ' In debug mode the log is closed and its name shown, even when the error check below
        ' keeps the form open.
        If p_debugModeActive Then
            p_log.close()
            MsgBox(p_log.FileName)
        End If

        If p_errorOccured Then
            Exit Sub
        End If

        ' A 500 ms pause keeps the last status readable before the fade starts; DoEvents keeps the
        ' form painting meanwhile.
        Dim watch As New Stopwatch
        watch.Start()
        Do
            Application.DoEvents()
            Thread.Sleep(40)

        Loop Until watch.ElapsedMilliseconds >= 500

        watch.Restart()

        Do
            Application.DoEvents()
            Thread.Sleep(40)
            Dim fader As Double = faderFactor(watch.ElapsedMilliseconds, 600)
            If silent Then
                Me.Opacity = (1 - fader) * OpacityAtStartup * 0.5
            Else
                Me.Opacity = (1 - fader) * OpacityAtStartup
            End If

        Loop Until watch.ElapsedMilliseconds >= 600
        ' Environment.ExitCode becomes the process exit code when the application ends.
        Environment.ExitCode = p_errorLevel
        If p_debugModeActive Then
            ' Holding Ctrl, or having clicked PictureBox1 during the run, opens the log in an
            ' editor.
            If My.Computer.Keyboard.CtrlKeyDown Or p_mouseClicked Then
                p_log.openInEditor()
            End If
        End If
        ' Settings are saved only on a completed close, which is also when a stored fingerprint or
        ' reset startup method reaches disk.
        My.Settings.Save()
        MyBase.Close()

    End Sub

    ''' <summary>
    ''' Raises the opacity from 0 to OpacityAtStartup (half when silent) over about 600 ms, pumping
    ''' messages every 40 ms so the form paints while the caller holds the UI thread.
    ''' </summary>
    Private Sub fadeIn()

        Dim watch As New Stopwatch
        watch.Start()

        Do
            Application.DoEvents()
            Thread.Sleep(40)
            Dim fader As Double = faderFactor(watch.ElapsedMilliseconds, 600)
            If silent Then
                Me.Opacity = fader * OpacityAtStartup * 0.5
            Else
                Me.Opacity = fader * OpacityAtStartup
            End If
        Loop Until watch.ElapsedMilliseconds >= 600

    End Sub

    ''' <summary>
    ''' Half a sine wave from 0 to 1 that eases in and out: t = 0 gives sin(-π/2)·0.5 + 0.5 = 0, t =
    ''' 300 of 600 gives 0.5, and t = 600 gives 1. The loops can pass tMax by up to one 40 ms step,
    ''' where the value is just under 1.
    ''' </summary>
    Private Function faderFactor(t As Double, tMax As Double) As Double
        Return (Math.Sin(((t) / tMax - 0.5) * Math.PI) * 0.5 + 0.5)
    End Function

    ''' <summary>
    ''' OK has two roles. With a warning pending it ends the wait loop in the warning handler;
    ''' otherwise it clears any error and closes.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If p_warningPending Then
            p_warningPending = False
        Else
            p_errorOccured = False
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Sets the flag that Close reads in debug mode to open the log in an editor.
    ''' </summary>
    Private Sub PictureBox1_MouseClick(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseClick
        p_mouseClicked = True
    End Sub
End Class
