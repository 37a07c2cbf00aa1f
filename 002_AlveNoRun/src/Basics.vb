Imports Microsoft.Win32
Imports System.Runtime.InteropServices

''' <summary>
''' Basic Functions for all AlveNo Applications
''' </summary>
<Guid("11A57CDF-BD29-4930-B93D-4CDBE1AC6370")>
<ClassInterface(ClassInterfaceType.AutoDual)>
<ProgId("WMMain.Basics")>
Public Class Basics

    ''' <summary>
    ''' Basics is registered for COM as WMMain.Basics under a fixed Guid. COM exposes no Shared
    ''' members, so none of the functions below appear on its COM interface. WAITTIME01_MS is
    ''' the longest time shellExecute waits for a started process.
    ''' </summary>
    Private Const WAITTIME01_MS As Integer = 60000 '60s

    Public Shared Function shellExecute(command As String, Optional arguments As String = Nothing, Optional ExecutionDirectory As String = Nothing) As Boolean
        'start an file/executable/process
        'CommandLine arguments can be set too
        'file should be the filename (with or without fullpath or relative path
        'note: also Webpages/addresses can be opened (when setting the UseShellExecute to true
        'https://stackoverflow.com/a/24866889
        'https://stackoverflow.com/questions/14555389/process-start-to-open-a-url-in-chrome/57322828#57322828


        Dim newProcess As New Process
        Dim execDir As String = String.Empty
        Dim execFilename As String = IO.Path.GetFileName(command)
        Dim exit_Succeeded As Boolean = False
        Dim exit_ErrorCode As Integer = 0
        Dim exit_Message As String = "-"
        Dim searchPaths As New List(Of String)


        Try

            'first try
            execDir = IO.Path.GetDirectoryName(command) 'if command is given without directory, this is ""
            execFilename = IO.Path.GetFileName(command)

            If execDir <> "" Then
                searchPaths.Add(execDir)
            End If

            If Not IsNothing(ExecutionDirectory) Then
                ' Folders are compared ignoring case so that none is tried twice.
                If Not searchPaths.Contains(ExecutionDirectory, StringComparer.OrdinalIgnoreCase) Then
                    searchPaths.Add(ExecutionDirectory)
                End If
            End If

            'add some paths
            For Each execDir In Paths.ProgramSearchPaths
                If searchPaths.Contains(execDir, StringComparer.OrdinalIgnoreCase) = False Then
                    searchPaths.Add(execDir)
                End If
            Next

            For Each execDir In Paths.AlveNoInstallationDirectories.Values
                If searchPaths.Contains(execDir, StringComparer.OrdinalIgnoreCase) = False Then
                    searchPaths.Add(execDir)
                End If
            Next

        Catch ex As Exception
            exit_ErrorCode = 1
            exit_Message = ex.Message
        End Try


        With newProcess
            'this could be an filename or an URL or an filename with path ...
            If execFilename = "" Then
                'no filename defined
                'might be a path
                'try anyway
                execDir = IO.Path.GetDirectoryName(command)
                ' A command ending with a separator has no file name. For example,
                ' "C:\Tools\App\" gives "C:\Tools\App" here, so "App" is started with
                ' "C:\Tools" as the only search path.
                execFilename = IO.Path.GetFileName(execDir) 'to find
                execDir = IO.Directory.GetParent(execDir).ToString 'parent
                searchPaths.Clear()
                searchPaths.Add(execDir)
            End If

            .StartInfo.FileName = execFilename

            If Not IsNothing(arguments) Then
                .StartInfo.Arguments = arguments
            End If

            .StartInfo.UseShellExecute = True

            ' With UseShellExecute set, WorkingDirectory is where the shell looks for
            ' FileName, so each search path is tried in turn as the working directory. A
            ' Win32Exception such as file not found moves on to the next folder, and the first
            ' successful Start ends the loop. Order: the command's own folder,
            ' ExecutionDirectory, ProgramSearchPaths, then the registered installation
            ' folders.
            For Each execDir In searchPaths
                .StartInfo.WorkingDirectory = execDir
                Try
                    .Start()
                    exit_Succeeded = True
                    Exit For
                Catch win32ex As ComponentModel.Win32Exception
                    exit_ErrorCode = win32ex.NativeErrorCode
                    exit_Message = win32ex.Message
                End Try
            Next
        End With

        'should be run now ...
        If exit_Succeeded = False Then
            ' The message lists every folder tried, one per line, together with the error code
            ' and text of the last attempt.
            MsgBox(String.Format("{0} konnte nicht gestartet werden." & vbNewLine & "Aufruf: {0} {1}" & vbNewLine & "Fehler #{2}, {3}" & vbNewLine & "Suchpfade:" & vbNewLine & "{4}",
                                 newProcess.StartInfo.FileName, arguments, exit_ErrorCode, exit_Message, Join(searchPaths.ToArray, ";" & vbNewLine)),
                   MsgBoxStyle.Critical,
                   "Programmausführung (.NET)"
                   )
        Else
            'comow12 / V12A (and more old versions) start CMD-Files and immediatly return ... the newly started CMD-file of course is not part of this new process
            'newpython is fine with this
            Try
                ' The result stays False unless the started process was still running here and
                ' then either ended within WAITTIME01_MS (60 s) or accepted a close request to
                ' its main window. This call blocks for up to that time. If the shell passed
                ' the file to an already running process, no process is associated and
                ' HasExited throws; the empty Catch then leaves the result False.
                If newProcess.HasExited = False Then
                    'Give some time until the task closes itself automatically
                    If newProcess.WaitForExit(WAITTIME01_MS) = True Then
                        shellExecute = True
                    Else
                        If newProcess.CloseMainWindow Then
                            shellExecute = True
                        Else
                            shellExecute = False
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
        newProcess.Dispose()
        newProcess = Nothing
    End Function

    Public Shared Function fixIt(Optional ByRef returnMessage As String = Nothing) As Boolean
        Try
            ' The result is True unless a file could not be deleted or an unexpected error
            ' occurred; finding no files at all also counts as success.
            fixIt = True 'suppose that everything was successful

            Dim tempPath As New List(Of String)
            Dim typelibExtenderFiles As New List(Of String)
            Dim filesDeleted As Integer = 0
            Dim filesNotDeleted As Integer = 0
            Dim messages As New List(Of String)

            Dim MSForms_typeLibFilename As String = "MSForms.exd"
            Dim MSForms_typeLib_LocalApplicationData As String
            Dim MSForms_typeLib_RoamingApplicationData As String
            Dim MSForms_typeLib_OldTemp As String
            Dim MSForms_typeLib_Temp As String
            Dim MSForms_typeLib_TempExcel8 As String
            Dim MSForms_typeLib_TempVBE As String

            MSForms_typeLib_LocalApplicationData = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
            MSForms_typeLib_LocalApplicationData = IO.Path.Combine(MSForms_typeLib_LocalApplicationData, "microsoft\forms")

            MSForms_typeLib_RoamingApplicationData = System.Environment.GetEnvironmentVariable("appdata")
            MSForms_typeLib_RoamingApplicationData = IO.Path.Combine(MSForms_typeLib_RoamingApplicationData, "microsoft\forms")

            MSForms_typeLib_OldTemp = IO.Path.GetTempPath
            MSForms_typeLib_Temp = System.Environment.GetEnvironmentVariable("temp")

            MSForms_typeLib_TempExcel8 = IO.Path.Combine(IO.Path.GetTempPath, "excel8.0")
            MSForms_typeLib_TempVBE = IO.Path.Combine(IO.Path.GetTempPath, "vbe")

            ' Paths are lower-cased because List.Contains compares case-sensitively, so
            ' folders differing only in case are searched once. A trailing separator, as
            ' returned by GetTempPath, still makes two spellings count as different.
            With tempPath
                If .Contains(LCase(MSForms_typeLib_LocalApplicationData)) = False Then
                    .Add(LCase(MSForms_typeLib_LocalApplicationData))
                End If

                If .Contains(LCase(MSForms_typeLib_RoamingApplicationData)) = False Then
                    .Add(LCase(MSForms_typeLib_RoamingApplicationData))
                End If

                If .Contains(LCase(MSForms_typeLib_OldTemp)) = False Then
                    .Add(LCase(MSForms_typeLib_OldTemp))
                End If

                If .Contains(LCase(MSForms_typeLib_Temp)) = False Then
                    .Add(LCase(MSForms_typeLib_Temp))
                End If

                If .Contains(LCase(MSForms_typeLib_TempExcel8)) = False Then
                    .Add(LCase(MSForms_typeLib_TempExcel8))
                End If

                If .Contains(LCase(MSForms_typeLib_TempVBE)) = False Then
                    .Add(LCase(MSForms_typeLib_TempVBE))
                End If
            End With


            For Each toDeleteDir As String In tempPath
                ' maxDepth 0 searches all levels, while the 100 ms limit bounds the search of
                ' each folder. Files found before the limit runs out are still deleted.
                typelibExtenderFiles = dirRecursively(toDeleteDir, MSForms_typeLibFilename, 0, 100)
                For Each toDeleteFile As String In typelibExtenderFiles
                    Try
                        ' A file that cannot be deleted, for example one still in use, is
                        ' counted and makes the result False; the remaining files are still
                        ' tried.
                        IO.File.Delete(toDeleteFile)
                        filesDeleted += 1
                    Catch ex As Exception
                        filesNotDeleted += 1
                        messages.Add(String.Format("Failed to delete {0}", toDeleteFile))
                        fixIt = False
                    End Try
                Next
            Next

            If Not IsNothing(returnMessage) Then
                If fixIt Then
                    returnMessage = String.Format("Deleted {0} typeLib-extender-files", filesDeleted)
                Else
                    returnMessage = String.Format("Error deleting {0} typeLib-extender-files", filesNotDeleted)
                End If
            End If

        Catch ex As Exception
            If Not IsNothing(returnMessage) Then
                returnMessage = "Unknown Error"
            End If
            fixIt = False
        End Try
    End Function

    Public Shared Sub runAsAdmin(arguments As String)
        'start an child-application as Administrator
        Try
            ' With no installation found, the path is just "UAC_Actions.exe" and the search
            ' paths of shellExecute apply. A failed start is still reported by shellExecute's
            ' message box.
            shellExecute(IO.Path.Combine(Paths.AlveNoInstallationDirectory, "UAC_Actions.exe"), arguments)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function checkFM20Version(Optional pathOfRequiredFM20DLL As String = Nothing) As Boolean
        'CLSID-Value for search in Windows-32x-and-64x-registry


        Dim classid As String = "{0D452EE1-E08F-101A-852E-02608C4D0BB4}" 'findable under HKEY_CLASSES_ROOT\TypeLib

        Dim path64 As String = String.Format("TypeLib\{0}\2.0\0\win32", classid) '64bit: HKEY_CLASSES_ROOT\
        Dim path32 As String = String.Format("Software\Classes\TypeLib\{0}\2.0\0\win32", classid) ' 32bit: HKEY_LOCAL_MACHINE\ ...
        Dim registeredFM20File As String = String.Empty

        Dim fixVersions As New Dictionary(Of String, String) 'dictionary with versions of fm20.dll files available
        Dim fixVersionPath As New Dictionary(Of String, String) 'dictionary with paths to fm20.dll files available


        Try
            'get all available fm20 files

            Try
                If pathOfRequiredFM20DLL Is Nothing Then
                    'get all available fm20 files
                    pathOfRequiredFM20DLL = IO.Path.Combine(Paths.AlveNoInstallationDirectory, "redist\FM20")
                    Dim subDirs As String()
                    subDirs = IO.Directory.GetDirectories(pathOfRequiredFM20DLL)

                    For Each subDir As String In subDirs
                        Dim fm20DLLversion As FileVersionInfo
                        fm20DLLversion = FileVersionInfo.GetVersionInfo(IO.Path.Combine(subDir, "FM20.dll"))

                        Dim foundVersion As New Version(fm20DLLversion.FileVersion)

                        ' Keys are the major version as text; the values are the full version
                        ' and the folder. A second folder with the same major version throws
                        ' on Add. So does a folder without FM20.dll or without a file version.
                        ' Either ends the scan, keeping the versions found so far.
                        fixVersions.Add(foundVersion.Major, foundVersion.ToString)
                        fixVersionPath.Add(foundVersion.Major, subDir)
                    Next

                Else
                    'use versions-file which was given as argument
                    Dim fm20DLLversion As FileVersionInfo
                    fm20DLLversion = FileVersionInfo.GetVersionInfo(IO.Path.Combine(pathOfRequiredFM20DLL, "FM20.dll"))

                    Dim foundVersion As New Version(fm20DLLversion.FileVersion)

                    fixVersions.Add(foundVersion.Major, foundVersion.ToString)
                    fixVersionPath.Add(foundVersion.Major, pathOfRequiredFM20DLL)
                End If
            Catch ex As Exception

            End Try


            'search the registry for fm20.dll 
            'well, I really do have no idea which number to choose now
            'the 64bit and the 32bit numbers should really be the same
            'why not just take the dllversion of file?
            'in my opinion it is ok, to compare only the major number ....
            'linkstart here for archive
            'http://web.archive.org/web/20080513144914/www.fixco.net/en/code_vbdotnet.aspx?mpage=20

            Try
                ' The default value of the win32 subkey holds the full path of the registered
                ' FM20.dll. A missing key makes OpenSubKey return Nothing and the call throw,
                ' so registeredFM20File stays empty and the HKLM Software\Classes location is
                ' tried next.
                registeredFM20File = CType(Registry.ClassesRoot.OpenSubKey(path64).GetValue(""), String)

            Catch
            End Try

            If registeredFM20File = "" Then
                Try
                    registeredFM20File = CType(Registry.LocalMachine.OpenSubKey(path32).GetValue(""), String)

                Catch ex As Exception
                End Try
            End If
            'linkend

            'now do busines
            'get version of found file
            Dim foundFM20 As New Version

            If IO.File.Exists(registeredFM20File) Then
                Dim fm20DLLversion As FileVersionInfo
                fm20DLLversion = FileVersionInfo.GetVersionInfo(registeredFM20File)
                foundFM20 = New Version(fm20DLLversion.FileVersion)
            End If

            ' The user types the major version to install; it must match a key of
            ' fixVersionPath, otherwise nothing is copied. The default answer is the last key
            ' added. With no versions found, Keys.Last throws and the outer Catch shows its
            ' message instead of the prompt.
            Dim neededVersion As String = InputBox(String.Format("Installiert: {0}" & vbCrLf & "Version: {1}" & vbCrLf & "Mögliche Versionen:" & vbCrLf & "{2}" & vbCrLf & "{3}",
                                                                 registeredFM20File, foundFM20.ToString,
                                                                 String.Join(vbCrLf, fixVersions.Values), String.Join(", ", fixVersions.Keys),
                                                                 273, "Datei wird kopiert"),
                                                   "Status MS Forms Bibliothek", fixVersions.Keys.Last)

            ' InputBox returns an empty string both on Cancel and on an empty entry; either
            ' ends the method without changes.
            If neededVersion = "" Then 'cancel
                GoTo QUICKEXIT
            End If

            If fixVersionPath.ContainsKey(neededVersion) Then
                Dim forms20FileOld As String = String.Empty
                Dim fm20Files() As String
                fm20Files = IO.Directory.GetFiles(fixVersionPath.Item(neededVersion), "*.dll")

                For Each fm20File As String In fm20Files
                    Dim registerFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(registeredFM20File), IO.Path.GetFileName(fm20File))
                    Dim doCopy As Boolean = False
                    Dim doRegister As Boolean = False


                    ' Every *.dll of the chosen version folder goes into the folder of the
                    ' registered FM20.dll. An existing target needs Yes to be overwritten; No
                    ' skips this file and Cancel ends the whole method. For fm20.dll a second
                    ' prompt decides about regsvr32, and No there still copies without
                    ' registering. A target that does not exist yet is copied and registered
                    ' without asking.
                    If IO.File.Exists(registerFile) Then
                        Dim response As MsgBoxResult
                        response = MsgBox(String.Format("Ersetze" & Chr(13) & Chr(10) & "{1}" + _
                                                        Chr(13) + Chr(10) + "durch" + Chr(13) + _
                                                        Chr(10) + "{0}", fm20File, registerFile), _
                                                        MsgBoxStyle.YesNoCancel, _
                                                        "Systemdatei überschreiben ?")

                        If response = MsgBoxResult.Cancel Then
                            GoTo QUICKEXIT
                        ElseIf response = MsgBoxResult.No Then
                            GoTo SKIPCURRENTFILE
                        Else
                            doCopy = True

                            If LCase(IO.Path.GetFileName(registerFile)) = LCase("fm20.dll") Then
                                response = MsgBox(String.Format("{0}", registerFile), _
                                                  MsgBoxStyle.YesNoCancel, _
                                                  "Neue Datei Registrieren ?")

                                If response = MsgBoxResult.Cancel Then
                                    GoTo QUICKEXIT

                                ElseIf response = MsgBoxResult.No Then
                                    doRegister = False
                                    GoTo SKIPCURRENTFILE
                                Else
                                    doRegister = True
                                End If
                            Else    'no fm20.dll
                                doRegister = False
                                GoTo SKIPCURRENTFILE
                            End If
                        End If

                        GoTo SKIPCURRENTFILE
                    Else 'if file doesnt exist
                        doCopy = True
                        doRegister = True
                        GoTo SKIPCURRENTFILE
                    End If

SKIPCURRENTFILE:
                    If doCopy Then
                        ' The three helper runs happen strictly one after another because
                        ' shellExecute waits for each UAC_Actions.exe run to end: backup
                        ' first, then the copy, then the registration. The first copy is
                        ' preceded by copying the registered FM20.dll to the same name plus
                        ' ".ori", so the backup keeps the original; the file at registerFile
                        ' gets no backup of its own.
                        If forms20FileOld = "" Then
                            forms20FileOld = registeredFM20File + ".ori"
                            runAsAdmin(String.Format("-copy ""{0}"" ""{1}""", registeredFM20File, forms20FileOld))
                        End If
                        runAsAdmin(String.Format("-copy ""{0}"" ""{1}""", fm20File, registerFile))
                        If doRegister Then
                            runAsAdmin(String.Format("-regsvr32 ""{0}""", registerFile))
                        End If
                    End If
                Next
                ' True once the files of the chosen version have been handled.
                checkFM20Version = True
            End If


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Fehler beim Prüfen der FM20.dll")

        End Try


QUICKEXIT:
    End Function


    ''' <summary>
    ''' Returns the files in the target folder and subfolders of an given directory
    ''' </summary>
    ''' <param name="searchDir">The directory to search</param>
    ''' <param name="searchPattern">A string to filter the results (! placeholders accepted, e.g. "*.txt")</param>
    ''' <param name="maxDepth">Maximum depth of searching. If you define e.g. 3 only source directory and two subdirectory levels were searched. If you define 0 every possible thing will be searched.</param>
    ''' <param name="maxDurationMS">Maximum time of searching in milliseconds. If time is exceeded an partial list will be returned. If 0 a complete search gets performed.</param>
    Public Shared Function dirRecursively(searchDir As String, searchPattern As String, Optional maxDepth As Integer = 0, Optional maxDurationMS As Long = 0) As List(Of String)
        Dim foundFiles As New List(Of String)
        Dim currentDepth As Integer = 0
        Dim sw As New Stopwatch

        dirS(searchDir, searchPattern, maxDepth, maxDurationMS, foundFiles, currentDepth, sw)

        dirRecursively = foundFiles
    End Function

    Private Shared Sub dirS(searchDir As String, searchPattern As String, Optional maxDepth As Integer = 0,
                            Optional maxDurationMS As Long = 0, Optional ByRef fileList As List(Of String) = Nothing,
                            Optional ByRef depth As Integer = 0, Optional ByRef sw As Stopwatch = Nothing,
                            Optional ByRef quit As Boolean = False)
        ' The stopwatch is created and started at depth 0 and passed ByRef, so all levels
        ' share one time budget. The limit is checked only when entering a subfolder, so the
        ' files of searchDir itself are always listed.
        If maxDurationMS > 0 Then
            If depth = 0 Then
                'init
                sw = New Stopwatch
                sw.Start()
            Else
                If sw.ElapsedMilliseconds > maxDurationMS Then
                    quit = True
                    Exit Sub
                End If
            End If
        End If

        ' Depth 0 is searchDir itself. Entering a folder deeper than maxDepth sets quit, and
        ' because quit is ByRef every caller leaves its loop. This ends the whole search, not
        ' just this branch, and the files collected so far are returned.
        If maxDepth > 0 Then
            If depth > maxDepth Then
                quit = True
                Exit Sub
            End If
        End If


        If IO.Directory.Exists(searchDir) Then
            Dim files() As String
            files = IO.Directory.GetFiles(searchDir, searchPattern)
            For Each file As String In files
                fileList.Add(file)
            Next

            Dim directories() As String
            directories = IO.Directory.GetDirectories(searchDir)

            For Each directory As String In directories
                ' depth is ByRef and is raised before and lowered after each subfolder, so it
                ' equals the level of the folder being searched. After quit it stays raised,
                ' as nothing reads it any more.
                depth += 1
                dirS(directory, searchPattern, maxDepth, maxDurationMS, fileList, depth, sw, quit)
                If quit Then Exit For
                depth -= 1
            Next
        End If
    End Sub

    Public Shared Function OS64bit() As Boolean
        'Returns true if this is an 64-bit Operating System
        OS64bit = Environment.Is64BitOperatingSystem
    End Function

    Public Shared Function OSInformation() As String
        ''get information about the operating system name and bitversions of OS and Processor
        Dim info As New System.Text.StringBuilder(String.Empty)

        info.Append(String.Format("{0} {1}, {2}", OSVersionInfo.Name, OSVersionInfo.Edition, OSVersionInfo.bitString(OSVersionInfo.OSBits)))

        If OSVersionInfo.ServicePack <> String.Empty Then
            info.Append(String.Format(", SP{0}", OSVersionInfo.ServicePack))
        End If

        info.Append(String.Format(" (V{0})", OSVersionInfo.VersionString))

        info.Append(String.Format(" auf {0}-Prozessor", OSVersionInfo.bitString(OSVersionInfo.ProcessorBits)))

        Return info.ToString
    End Function

    Public Shared Function ApplicationBits() As String
        'returns the bit-Version of the application
        Return OSVersionInfo.bitString(OSVersionInfo.ProgramBits)
    End Function

    Public Shared ReadOnly Property installedUICulture
        Get
            Return My.Computer.Info.InstalledUICulture()
        End Get
    End Property


    ''' <summary>
    ''' Rounds an given value to a significant digit
    ''' </summary>
    ''' <param name="d">Original</param>
    ''' <param name="digits">Nr. of significant digits; must be >= 0</param>
    ''' <remarks>Code-base from http://www.codeproject.com/Articles/22609/Significant-Figures-in-VB-NET </remarks>
    Public Shared Function SetSigFigs(ByVal d As Double, digits As Integer) As Double

        'set to double
        Dim Result As Double
        If Double.IsNaN(d) Then
            'If the number is infinity or not a valid value and therefor divided by zero 
            'it'll be assigned with a zero or NaN.
            Return 0
        ElseIf Double.IsInfinity(d) Then
            'Infinity can not be converted to type decimal. 
            'Therefore this value will be ignored and given back to the user.
            Return d
        Else
            'only perform this function on numbers greater than a 10 digit decimal (i.e. 0.0000000001)
            'otherwise there is a possibility of an overflow exception
            If d < 0.0000000001 And d > -0.0000000001 Then
                ' Values within ±1e-10 return 0 before Log10 and the Decimal conversion are
                ' reached; Log10(0) would be negative infinity.
                Return 0
            Else
                'since we perform the manipulations on the number as a positive check if the current number is negative
                'and make it positive at the same time
                Dim Negating As Boolean = False
                If d < 0 Then
                    Negating = True
                    d = Math.Abs(d)
                End If
                'Cast to decimal
                Dim Tens As Decimal = CDec(Math.Pow(10, Math.Floor(Math.Log10(Math.Abs(d))) + 1))
                ' Tens is the power of ten just above |d|, so d / Tens lies in [0.1, 1), and
                ' rounding it to digits decimals keeps digits significant figures. Example: d
                ' = 1234.5, digits = 2 gives Log10 3.09, Tens = 10^4, 0.12345 rounds to 0.12,
                ' result 1200. For d = 0.004567, digits = 3: Tens = 0.01, 0.4567 becomes
                ' 0.457, result 0.00457. Math.Round on Decimal rounds midpoints to even and
                ' accepts digits only from 0 to 28.
                Result = Tens * Math.Round(CDec(d) / Tens, digits)
                If Negating Then Result *= -1
            End If
        End If
        Return Result '(Double)
    End Function


    ''' <summary>
    ''' Rounds an given value to a significant digit and returns a String
    ''' </summary>
    ''' <param name="d">Original</param>
    ''' <param name="digits">Nr. of significant digits; must be >= 0</param>
    ''' <remarks>Code-base from http://www.codeproject.com/Articles/22609/Significant-Figures-in-VB-NET </remarks>
    Public Shared Function SetSigFigsString(ByVal d As Double, digits As Integer) As String

        'set to double
        Dim Result As Double
        If Double.IsNaN(d) Then
            'If the number is infinity or not a valid value and therefore divided by zero 
            'it'll be assigned with a zero or NaN.
            Return CStr(0)
        ElseIf Double.IsInfinity(d) Then
            'Infinity can not be converted to type decimal.
            'Therefore this value will be ignored and given back to the user.
            Return CStr(d)
        Else
            'only perform this function on numbers greater than a 10 digit decimal (i.e. 0.0000000001)
            'otherwise there is a possibility of an overflow exception
            If d < Math.Pow(10, -digits - 1) And d > -1 * Math.Pow(10, -digits - 1) Then
                ' Unlike SetSigFigs, the zero threshold depends on digits: magnitudes below
                ' 10^(-digits-1) return "0", so digits = 3 gives a limit of 0.0001.
                Return CStr(0)
            Else
                'since we perform the manipulations on the number as a positive check if the current number is negative
                'and make it positive at the same time
                Dim Negating As Boolean = False
                If d < 0 Then
                    Negating = True
                    d = Math.Abs(d)
                End If
                'Cast to decimal
                Dim Tens As Decimal = CDec(Math.Pow(10, Math.Floor(Math.Log10(Math.Abs(d))) + 1))
                Result = Tens * Math.Round(CDec(d) / Tens, digits)
                Dim digitsLeft As Integer
                If Negating Then Result *= -1

                Dim round As Boolean
                round = (Result = Math.Truncate(Result))

                ' The minus sign is no digit; below one, the zeros after the separator count
                ' negative, so 0.00457 with digits 3 keeps five decimals.
                digitsLeft = Len(CStr(Math.Truncate(Math.Abs(Result))))
                If Math.Abs(Result) < 1 Then digitsLeft = Math.Floor(Math.Log10(Math.Abs(Result))) + 1

                ' Missing decimals are padded with zeros up to digits. 12 with digits 4 gives
                ' "12.00". 3.14159 with digits 3 rounds to 3.14 and, with one digit before the
                ' separator, is formatted as F2, giving "3.14". CStr and String.Format follow
                ' the current culture's decimal separator.
                If round Then
                    If Len(CStr(Math.Abs(Result))) < digits Then
                        'return Double value rounded
                        Return String.Format("{0:F" & CStr(digits - Len(CStr(Math.Abs(Result)))) & "}", Result)
                    Else
                        Return CStr(Result)
                    End If
                Else
                    If digitsLeft < digits Then
                        'return Double value rounded
                        Return String.Format("{0:F" & CStr(digits - digitsLeft) & "}", Result)
                    Else
                        Return CStr(Result)
                    End If
                End If

            End If
        End If
    End Function

#Region "classes"
#Region "Paths"
    ''' <summary>
    ''' Functions for handling Paths, especially for AlveNo
    ''' </summary>
    Public Class Paths
        Private Const SUBPATH_ALVENO As String = "AlveNo"
        Private Const SUBPATH_ALVENO_PROJECTS As String = "Projekte"

        Private Const SHGFI_DISPLAYNAME As Integer = &H200

        ''' <summary>
        ''' Field order and the fixed sizes 260 and 80 must match the Win32 SHFILEINFO layout,
        ''' because Marshal.SizeOf of this structure is passed as cbFileInfo.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> Private Structure SHFILEINFO
            Public hIcon As System.IntPtr
            Public iIcon As Integer
            Public dwAttributes As Integer
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> _
            Public szDisplayName As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> _
            Public szTypeName As String
        End Structure


        <DllImport("shell32")> Private Shared Function SHGetFileInfo(ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
        End Function

        ''' <summary>
        '''Returns a short descriptive name for a special folder
        ''' </summary>
        ''' <param name="specialFolder"></param>
        ''' <remarks>
        ''' Hints:
        ''' -despite the idea below, this seems not to work everytime (one application I run gets the default name "Eigene Dateien")
        ''' -https://stackoverflow.com/a/35553078
        ''' </remarks>
        Shared Function GetDisplayName(specialFolder As Environment.SpecialFolder) As String
            Try
                GetDisplayName = GetDisplayName(Environment.GetFolderPath(specialFolder))
            Catch ex As Exception
                GetDisplayName = String.Empty
            End Try
        End Function

        Shared Function UNCPath(fileName As String) As String
            'UNCPath for an local path if an network-drive is mapped

            UNCPath = Trinet.Networking.ShareCollection.PathToUnc(fileName)

        End Function

        ''' <summary>
        ''' Checks if an file or filename is OK
        ''' </summary>
        ''' <param name="fileName">Filename to check</param>
        ''' <param name="allowPathDefinition">If False somehow only filenames are allowed, if True also absolute and relative paths are allowed.</param>
        ''' <param name="firstCharIndex">If not the number of the first character which makes the filename not OK will be returned. If too many characters are not OK returns first.</param>
        Shared Function FilenameIsOK(fileName As String,
                                     Optional allowPathDefinition As Boolean = False,
                                     Optional ByRef firstCharIndex As Integer = Nothing) _
                                     As Boolean
            Dim path As String = String.Empty
            Dim filename_ As String = String.Empty
            ' Without allowPathDefinition the whole text is checked as a file name, where "\"
            ' and ":" are invalid, so any path fails.
            If allowPathDefinition Then
                filename_ = IO.Path.GetFileName(fileName)
                path = IO.Path.GetDirectoryName(fileName)
            Else
                filename_ = fileName
                path = ""
            End If

            If Not IsNothing(firstCharIndex) Then
                Dim intersect As IEnumerable(Of Char)

                intersect = filename_.Intersect(IO.Path.GetInvalidFileNameChars)

                If intersect.Any Then
                    firstCharIndex = Len(path) + filename_.IndexOf(intersect.First)
                    Return False
                Else
                    intersect = path.Intersect(IO.Path.GetInvalidPathChars)

                    If intersect.Any Then
                        firstCharIndex = path.IndexOf(intersect.First)
                        Return False
                    End If
                End If
                Return True
            Else
                Return Not (filename_.Intersect(IO.Path.GetInvalidFileNameChars).Any OrElse
                    path.Intersect(IO.Path.GetInvalidPathChars).Any)
            End If
        End Function

        ''' <summary>
        '''Returns a short descriptive name for a given path
        ''' </summary>
        ''' <param name="path">A valid path with no !wildcards</param>
        ''' <remarks>https://msdn.microsoft.com/en-us/library/windows/desktop/bb762179(v=vs.85).aspx</remarks>
        Shared Function GetDisplayName(path As String) As String
            ' https://msdn.microsoft.com/de-de/library/windows/desktop/bb762179(v=vs.85).aspx
            ' perfect Example for the windows API function

            Dim sfi As New SHFILEINFO
            sfi.szDisplayName = New String(Chr(0), 260)
            sfi.szTypeName = New String(Chr(0), 80)

            Dim nRet As IntPtr

            Try
                nRet = SHGetFileInfo(path, Nothing, sfi, System.Runtime.InteropServices.Marshal.SizeOf(sfi), SHGFI_DISPLAYNAME)
                ' With SHGFI_DISPLAYNAME, SHGetFileInfo returns nonzero on success; on
                ' failure, for example for a path that does not exist, an empty string is
                ' returned.
                If nRet <> 0 Then
                    GetDisplayName = sfi.szDisplayName
                Else
                    GetDisplayName = String.Empty
                End If
                Return GetDisplayName
            Catch ex As Exception
                GetDisplayName = String.Empty
            End Try
        End Function

        Shared Function replacePathByDisplayNames(path As String) As String
            Dim specialFolders As Array
            Dim specialFolder As String
            Dim pathDisplayNames As String = path

            Try
                specialFolders = [Enum].GetValues(GetType(Environment.SpecialFolder))

                ' Folders are replaced in enum value order; once a folder has been replaced,
                ' folders nested inside it no longer match.
                For Each specialFolderEnum As Integer In specialFolders
                    specialFolder = Environment.GetFolderPath(specialFolderEnum)
                    If InStr(pathDisplayNames, specialFolder) > 0 Then
                        pathDisplayNames = Replace(pathDisplayNames, specialFolder, GetDisplayName(specialFolder))
                    End If
                Next
            Catch ex As Exception

            End Try

            replacePathByDisplayNames = pathDisplayNames
        End Function

        ''' <summary>
        ''' Returns the Directory Separator Character
        ''' </summary>
        Public Shared ReadOnly Property directorySeparator As String
            Get
                Return CStr(IO.Path.DirectorySeparatorChar)
            End Get
        End Property

        ''' <summary>
        ''' Returns the path where to store common settings and data files for AlveNo 
        ''' (BaseDirectory/AlveNo)
        ''' </summary>
        Public Shared ReadOnly Property AlveNoDirectory As String
            Get
                Dim AlveNoDirectoryName As String

                AlveNoDirectoryName = IO.Path.Combine(BaseDirectory, SUBPATH_ALVENO)

                ' The folder is created on first access; the path is returned even if creation
                ' fails.
                If Not IO.Directory.Exists(AlveNoDirectoryName) Then
                    createPath(AlveNoDirectoryName)
                End If

                Return AlveNoDirectoryName
            End Get
        End Property

        Public Shared ReadOnly Property AlveNoInstallationDirectory As String
            Get
                Try
                    ' "Bemessung Holzbau EN" takes precedence over any other product key;
                    ' otherwise the first entry added is used. With no entries, First throws
                    ' and "" is returned.
                    If AlveNoInstallationDirectories.ContainsKey("Bemessung Holzbau EN") Then
                        'get the "neueste" version
                        Return AlveNoInstallationDirectories.Item("Bemessung Holzbau EN")
                    End If
                    Return AlveNoInstallationDirectories.First.Value
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        Public Shared ReadOnly Property AlveNoInstallationDirectories As Dictionary(Of String, String)
            Get
                Try
                    'check registry if AlveNo is installed and where
                    'https://stackoverflow.com/a/1875587
                    'take care of x86/x64 Versions ...
                    ''HKEY_LOCAL_MACHINE\SOFTWARE\AlveNo

                    Dim regPath As String = "SOFTWARE\AlveNo"
                    Dim wmPath As String = String.Empty
                    Dim wmVersion As String 'Subkey of AlveNo with version and installation                        
                    ' Every access rebuilds the dictionary from the registry; unlike
                    ' ProgramSearchPaths nothing is cached.
                    AlveNoInstallationDirectories = New Dictionary(Of String, String)

                    For Each registryView As Microsoft.Win32.RegistryView In New RegistryView() {RegistryView.Registry64, RegistryView.Registry32}
                        Try
                            ' A missing SOFTWARE\AlveNo key makes OpenSubKey return Nothing;
                            ' the exception is caught per view, so that view adds nothing.
                            Dim hkey_localmachine_alveno As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, registryView).OpenSubKey(regPath)

                            For Each wmVersion In hkey_localmachine_alveno.GetSubKeyNames
                                wmPath = hkey_localmachine_alveno.OpenSubKey(wmVersion).GetValue("InstallDir", String.Empty)

                                ' The first pass adds only "Bemessung Holzbau EN", 64-bit view
                                ' first. The same key in the 32-bit view then throws on Add,
                                ' so the 64-bit path is kept. On 32-bit Windows both views
                                ' read the same keys.
                                If wmPath <> "" And wmVersion = "Bemessung Holzbau EN" Then
                                    'add only paths
                                    AlveNoInstallationDirectories.Add(wmVersion, wmPath)
                                End If
                            Next
                        Catch ex As Exception

                        End Try
                    Next

                    ' if Version only ...
                    For Each registryView As Microsoft.Win32.RegistryView In New RegistryView() {RegistryView.Registry64, RegistryView.Registry32}
                        Try
                            Dim hkey_localmachine_alveno As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, registryView).OpenSubKey(regPath)
                            For Each wmVersion In hkey_localmachine_alveno.GetSubKeyNames
                                wmPath = hkey_localmachine_alveno.OpenSubKey(wmVersion).GetValue("InstallDir", String.Empty)

                                ' The second pass adds every other product key that has an
                                ' InstallDir not yet in the dictionary, so each folder appears
                                ' once. A key name already present with a different folder
                                ' throws on Add and ends that view's loop.
                                If wmPath <> "" AndAlso AlveNoInstallationDirectories.ContainsValue(wmPath) = False Then
                                    'add only paths
                                    AlveNoInstallationDirectories.Add(wmVersion, wmPath)
                                End If
                            Next
                        Catch ex As Exception

                        End Try
                    Next

                Catch ex As Exception
                    'most probably reason:the Software was not installed by running an setup but by copying files

                End Try

            End Get
        End Property

        Public Shared ReadOnly Property AlveNoAddinDirectory As String
            Get
                'get the Addin-Source-Directory
                ' e.g. from Registry:
                ' Value in 
                ' Computer\HKEY_CURRENT_USER\Software\Microsoft\Office\Excel\Addins\WMExcel201316Addin
                ' manifest=file:///C:/PROGRAMME/BEMESSUNG_HOLZBAU_EN/redist/WMExcel201316Addin.vsto|vstolocal

                Dim addinReg As RegistryKey
                Dim addinPath As String
                For Each registryView As Microsoft.Win32.RegistryView In New RegistryView() {RegistryView.Registry64, RegistryView.Registry32}
                    addinReg = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, registryView).OpenSubKey("Software\Microsoft\Office\Excel\Addins\WMExcel201316Addin")
                    If Not addinReg Is Nothing Then
                        Try
                            addinPath = CStr(addinReg.GetValue("Manifest"))

                            Dim pos As Integer

                            'cut offlast part if necessary
                            pos = InStrRev(LCase(addinPath), "|")

                            ' pos is 1-based, so Substring(0, pos - 1) keeps everything before
                            ' the last "|". "...WMExcel201316Addin.vsto|vstolocal" loses
                            ' "|vstolocal".
                            If pos > 0 Then
                                addinPath = addinPath.Substring(0, pos - 1)
                            End If

                            'extract file by using the uri-class or do it by hand
                            Try
                                Dim uri As New Uri(addinPath)
                                addinPath = uri.LocalPath
                            Catch ex As Exception
                                pos = InStr(LCase(addinPath), "file:///")
                                If pos > 0 Then
                                    addinPath = addinPath.Substring(pos - 1 + Len("file:///"))
                                End If
                            End Try

                            Return IO.Path.GetDirectoryName(addinPath)

                        Catch ex As Exception
                        End Try
                    End If
                Next

                AlveNoAddinDirectory = ""
            End Get
        End Property


        ''' <summary>
        ''' Returns the AlveNo ini-file
        ''' </summary>
        Public Shared ReadOnly Property AlveNoIniFile As String
            Get
                Return IO.Path.Combine(AlveNoDirectory, "ben_main.ini")
            End Get
        End Property

        ''' <summary>
        ''' Returns the file name and path of the user-specific Settings-file
        ''' </summary>
        Public Shared ReadOnly Property AlveNoUserIniFile As String
            Get
                Return IO.Path.Combine(AlveNoDirectory, "ben_user.ini")
            End Get
        End Property


        ''' <summary>
        ''' list of directories where theoretically an program could be found which is part of tzw, tools, otherwise
        ''' </summary>
        Private Shared p_ProgramSearchPaths As New List(Of String)

        ''' <summary>
        ''' list of directories where theoretically an program could be found which is part of tzw, tools, otherwise
        ''' </summary>
        Public Shared Function ProgramSearchPaths() As List(Of String)
            Dim somepaths As List(Of String)

            ' The list is built once and then reused, but it is cached only when at least one
            ' folder exists; otherwise it is rebuilt on each call. The cached instance itself
            ' is returned, so a caller changing it changes the cache.
            If p_ProgramSearchPaths.Count > 0 Then
                ProgramSearchPaths = p_ProgramSearchPaths
            Else
                somepaths = New List(Of String)
                ProgramSearchPaths = New List(Of String)

                ' Order matters because shellExecute tries these folders in turn: this
                ' assembly's folder, then the registered installations, then the default
                ' folders under both Program Files locations. Only existing folders are kept,
                ' and duplicates are skipped regardless of case.
                somepaths.Add(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location))

                somepaths.AddRange(AlveNoInstallationDirectories.Values)
                With somepaths
                    .Add(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Bemessung Holzbau EN"))
                    .Add(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "Bemessung Holzbau EN"))
                End With

                With ProgramSearchPaths
                    For Each somePath As String In somepaths
                        If IO.Directory.Exists(somePath) And .Contains(somePath, StringComparer.OrdinalIgnoreCase) = False Then
                            .Add(somePath)
                        End If
                    Next
                End With

                p_ProgramSearchPaths = ProgramSearchPaths
            End If

        End Function

        Public Shared Function createPath(path As String) As String
            'create an path and returns its name
            'foldername may be without path
            Try
                ' CreateDirectory does nothing for an existing folder and returns its full
                ' path; any failure, for example missing rights, returns "" instead of
                ' throwing.
                createPath = IO.Directory.CreateDirectory(path).FullName
            Catch ex As Exception
                createPath = ""
            End Try
        End Function

        Private Shared ReadOnly Property BaseDirectory As String
            Get
                ' Parent Directory for AlveNo Directory.
                Dim _AlternativeCommonDocuments As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
                Dim _BaseDirectory As String

                If IO.Directory.Exists(_AlternativeCommonDocuments) Then
                    ' As Long as the users have full access to this directory, it is not recommended to use this location for
                    ' configuration and program data as it hosts unwanted modifications which harm the stability of the software.

                    _BaseDirectory = _AlternativeCommonDocuments
                Else
                    ' As second choice the user is allowed to view, edit and delete this data.
                    _BaseDirectory = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                    If Not IO.Directory.Exists(_BaseDirectory) Then
                        ' Creation of directories below the current user is ok.
                    End If
                End If

                Return _BaseDirectory
            End Get
        End Property


        Public Shared ReadOnly Property DefaultProjectDirectory As String
            Get
                ' Enforces existence of directory on every call
                ' to honor actions of the user.
                Return createPath(IO.Path.Combine(BaseDirectory, SUBPATH_ALVENO, SUBPATH_ALVENO_PROJECTS))
            End Get
        End Property


    End Class 'Paths
#End Region 'Paths

#End Region 'classes


#Region "user"
    ''' <summary>
    ''' Class for user informations
    ''' </summary>
    Public Class user

        ''' <summary>
        ''' read e-mail address from register(s)
        ''' </summary>
        ''' <remarks>
        ''' Mozilla Thunderbird:
        ''' Registry Editor -> Computer\HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\UnreadMail
        ''' under the key UnreadMail value name under the key of Unread Mail Filename.
        ''' Exemple: x:\program files\Mozilla Thunderbird\Thunderbird.exe
        ''' will be under subkey xprogramfilesmozilla thunderbirdthunderbird.exe
        ''' </remarks>
        Shared Function getEmailAdressesFromRegistry() As String
            Dim thunderbirdAddresses As String = getThunderbirdEmailAddressesFromRegistry()
            Dim outlookAddresses As String = getOutlookEmailAddressesFromRegistry()

            ' Thunderbird addresses come first, then Outlook; the separator is added only when
            ' both parts are non-empty.
            If thunderbirdAddresses <> "" And outlookAddresses <> "" Then
                thunderbirdAddresses += listSep
            End If

            thunderbirdAddresses += outlookAddresses

            Return thunderbirdAddresses
        End Function


        Shared Function getThunderbirdEmailAddressesFromRegistry() As String
            Dim thunderbirdAddresses As New List(Of String)

            Try

                ' Under UnreadMail the subkey names themselves are the addresses. A missing
                ' key throws, is caught, and yields "".
                Dim mozillaThunderbirdEmailAddresses() As String = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\UnreadMail").GetSubKeyNames()
                Dim mozillaThunderbirdEmailAddress As String

                For Each mozillaThunderbirdEmailAddress In mozillaThunderbirdEmailAddresses
                    If Not thunderbirdAddresses.Contains(mozillaThunderbirdEmailAddress) Then
                        thunderbirdAddresses.Add(mozillaThunderbirdEmailAddress)
                    End If
                Next
            Catch ex As Exception

            End Try

            If thunderbirdAddresses.Count = 0 Then
                Return ""
            Else
                Return Join(thunderbirdAddresses.ToArray, listSep)
            End If
        End Function

        ''' <summary>
        ''' Reads e-mail address from register
        ''' </summary>
        ''' <remarks>
        ''' Microsoft Outlook
        ''' Key Windows Registry Editor: HKEY_CURRENT_USER\Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles
        ''' Subkey:  catches up the suffix or the name of the default profile (in my case "Sage CRM 2010c")
        ''' Thus comes with the key value 9375CFF0413111d3B88A00104B2A6676 the way to following values.
        ''' https://www.windows-faq.de/2012/07/02/api-microsoft-outlook-pst-datei-lesen/
        ''' </remarks>
        Shared Function getOutlookEmailAddressesFromRegistry() As String
            Dim defaultProfile As String = String.Empty
            Dim subkeyName As String = String.Empty
            Dim email As String
            Dim outlookAddresses As New List(Of String)

            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles")

            If key IsNot Nothing Then
                defaultProfile = CStr(key.GetValue("DefaultProfile"))
                ' Each address is read from the "Email" value of a subkey below the default
                ' profile's subkey named here.
                subkeyName = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles\" & defaultProfile & "\9375CFF0413111d3B88A00104B2A6676"

                Dim emailAddresses() As String = Registry.CurrentUser.OpenSubKey(subkeyName).GetSubKeyNames()

                For Each emailSubKey As String In emailAddresses
                    email = CStr(Registry.CurrentUser.OpenSubKey(subkeyName & "\" & emailSubKey).GetValue("Email"))
                    If Not outlookAddresses.Contains(email) Then
                        outlookAddresses.Add(email)
                    End If
                Next
            Else
                Return ""
            End If

            If outlookAddresses.Count = 0 Then
                Return ""
            Else
                Return Join(outlookAddresses.ToArray, listSep)
            End If

        End Function

        ''' <summary>
        ''' The list separator follows the current culture, for example "," for en-US and ";"
        ''' for de-DE.
        ''' </summary>
        Private Shared ReadOnly Property listSep As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator
            End Get
        End Property

    End Class
#End Region

End Class
