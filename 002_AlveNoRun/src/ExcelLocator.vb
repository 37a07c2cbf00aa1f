''' <summary>
''' AppStarter's link to Excel: finds files in the program search paths, reaches Excel late-bound
''' through its ProgId, opens the AlveNo core add-in and workbooks, and closes Excel processes.
''' What it does is reported through its events.
''' </summary>
Public Class ExcelLocator

    Private Const EXCEL_PROGID As String = "Excel.Application"
    Private Const EXCEL_PROCESSNAME As String = "EXCEL"
    Private Const COMADDIN_KEY As String = "Software\Microsoft\Office\Excel\Addins\WMExcel201316Addin"
    Private Const DISABLEDITEMS_KEY As String = "Software\Microsoft\Office\16.0\Excel\Resiliency\DisabledItems"

    Public Event warningOccured(warningMessage As String, warningDetails As String, showDoNotAnswerAgain As Boolean)
    Public Event errorOccured(errorMessage As String, errorDetails As String)
    Public Event statusTextUpdated(newText As String)
    Public Event commentUpdated(newText As String)

    ''' <summary>Load wm.xlam instead of wm.xla as the core add-in.</summary>
    Public Property loadXLAM As Boolean

    ''' <summary>The details of a failing step carry the exception text.</summary>
    Public Property findErrorMode As Boolean

    Public Sub New(loadXLAM As Boolean)
        Me.loadXLAM = loadXLAM
    End Sub

    Private Function failureDetails(text As String, ex As Exception) As String
        If findErrorMode Then Return text & vbNewLine & ex.ToString
        Return text
    End Function

    ''' <summary>
    ''' The full path of fileName when it exists as given, else of the first folder of searchPaths
    ''' (the program search paths when Nothing) that holds it; "" when it is nowhere.
    ''' </summary>
    Public Function searchFile(fileName As String, searchPaths As List(Of String)) As String
        If fileName = "" Then Return ""
        If IO.File.Exists(fileName) Then Return IO.Path.GetFullPath(fileName)
        If searchPaths Is Nothing Then searchPaths = Basics.Paths.ProgramSearchPaths
        For Each folder As String In searchPaths
            If IO.File.Exists(IO.Path.Combine(folder, fileName)) Then Return IO.Path.Combine(folder, fileName)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Reaches Excel with the stored start-up method (the other one when it fails, storing the one
    ''' that worked), checks the AlveNo COM add-in and Store installations, and opens the core
    ''' add-in. Throws when Excel can't be reached. The add-ins of addinsToRegister are opened by
    ''' the caller afterwards.
    ''' </summary>
    Public Function getExcelInstance(forceNewInstance As Boolean, addinsToRegister As List(Of String), skipComAddinCheck As Boolean, ignoreMSStoreInstallations As Boolean) As Object
        RaiseEvent statusTextUpdated(vbML.ml("WMR_XLConnect", "Connecting to Excel"))

        Dim methods As New List(Of c_WMExcel.eStartupMethod) From {c_WMExcel.eStartupMethod.attachToRunningInstance, c_WMExcel.eStartupMethod.startNewInstance}
        If My.Settings.ExcelStartupMethod = c_WMExcel.eStartupMethod.startNewInstance Then methods.Reverse()
        If forceNewInstance Then methods.Remove(c_WMExcel.eStartupMethod.attachToRunningInstance)

        Dim excel As Object = Nothing
        Dim lastError As Exception = Nothing
        For Each method As c_WMExcel.eStartupMethod In methods
            Try
                If method = c_WMExcel.eStartupMethod.attachToRunningInstance Then
                    excel = GetObject(, EXCEL_PROGID)
                Else
                    excel = CreateObject(EXCEL_PROGID)
                End If
                RaiseEvent commentUpdated(String.Format(vbML.ml("WMR_XLMethod", "Excel reached: {0}"), method))
                If Not forceNewInstance Then My.Settings.ExcelStartupMethod = method
                Exit For
            Catch ex As Exception
                lastError = ex
            End Try
        Next
        If excel Is Nothing Then
            RaiseEvent errorOccured(vbML.ml("WMR_XLNotReached", "Excel could not be reached"), failureDetails(lastError.Message, lastError))
            Throw New InvalidOperationException("Excel could not be reached", lastError)
        End If

        If Not skipComAddinCheck Then
            Using addinKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(COMADDIN_KEY)
                If addinKey Is Nothing Then
                    RaiseEvent warningOccured(vbML.ml("WMR_ComAddinMissing", "The AlveNo COM add-in is not installed"), "HKCU\" & COMADDIN_KEY, True)
                ElseIf CStr(addinKey.GetValue("LoadBehavior", "")) <> "3" Then
                    RaiseEvent warningOccured(vbML.ml("WMR_ComAddinOff", "The AlveNo COM add-in is not loaded when Excel starts"),
                                              String.Format("HKCU\{0}: LoadBehavior = {1}", COMADDIN_KEY, addinKey.GetValue("LoadBehavior", "")), True)
                End If
            End Using
        End If

        If Not ignoreMSStoreInstallations Then
            Dim windowsApps As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "WindowsApps")
            If IO.Path.IsPathRooted(windowsApps) AndAlso IO.Directory.Exists(windowsApps) AndAlso
               IO.Directory.GetDirectories(windowsApps, "Microsoft.Office.Desktop.Excel_*").Length > 0 Then
                RaiseEvent warningOccured(vbML.ml("WMR_MSStore", "Excel is installed from the Microsoft Store"),
                                          vbML.ml("WMR_MSStoreDetails", "This Excel may not be automated by AlveNo"), True)
            End If
        End If

        Dim coreAddin As String = If(loadXLAM, "wm.xlam", "wm.xla")
        Dim coreAddinOpen As Boolean
        Try
            coreAddinOpen = excel.Workbooks(coreAddin) IsNot Nothing
        Catch ex As Exception
            coreAddinOpen = False
        End Try
        If Not coreAddinOpen Then
            Dim coreAddinPath As String = searchFile(coreAddin, Nothing)
            If coreAddinPath = "" Then
                RaiseEvent errorOccured(String.Format(vbML.ml("WMR_fileNF01", "File not found: {0}"), coreAddin),
                                        String.Format(vbML.ml("WMR_fileSP", "Searchpath: {0}"), String.Join(IO.Path.PathSeparator, Basics.Paths.ProgramSearchPaths)))
            Else
                openWorkbook(excel, coreAddinPath, False, Nothing, False)
            End If
        End If
        Return excel
    End Function

    ''' <summary>
    ''' Opens fileName in excel. A workbook of the same name that is open already is kept and
    ''' activated with keepWMOpen, else closed and opened again. The main workbook gets sheetName
    ''' activated and Excel shown.
    ''' </summary>
    Public Sub openWorkbook(excel As Object, fileName As String, isMainWorkbook As Boolean, sheetName As String, keepWMOpen As Boolean)
        RaiseEvent statusTextUpdated(String.Format(vbML.ml("WMR_XLOpen", "Opening {0}"), IO.Path.GetFileName(fileName)))
        Try
            Dim workbook As Object = Nothing
            Try
                workbook = excel.Workbooks(IO.Path.GetFileName(fileName))
            Catch ex As Exception
            End Try
            If workbook IsNot Nothing And Not keepWMOpen Then
                workbook.Close()
                workbook = Nothing
            End If
            If workbook Is Nothing Then
                workbook = excel.Workbooks.Open(fileName)
            Else
                workbook.Activate()
            End If
            If isMainWorkbook Then
                If sheetName <> "" Then workbook.Worksheets(sheetName).Activate()
                excel.Visible = True
            End If
        Catch ex As Exception
            RaiseEvent errorOccured(String.Format(vbML.ml("WMR_XLOpenErr", "Error opening {0}"), fileName), failureDetails(ex.Message, ex))
        End Try
    End Sub

    ''' <summary>
    ''' Asks the Excel processes to close (Excel asks to save) or, with kill, ends them; only the
    ''' one whose main window is hwnd when hwnd isn't 0.
    ''' </summary>
    Public Sub CloseExcel(hwnd As IntPtr, kill As Boolean, silent As Boolean)
        RaiseEvent statusTextUpdated(If(kill, vbML.ml("WMR_XLKill", "Quitting Excel"), vbML.ml("WMR_XLClose", "Closing Excel")))
        Dim found As Integer = 0
        For Each excelProcess As Process In Process.GetProcessesByName(EXCEL_PROCESSNAME)
            If hwnd = IntPtr.Zero OrElse excelProcess.MainWindowHandle = hwnd Then
                found += 1
                If kill Then
                    excelProcess.Kill()
                    RaiseEvent commentUpdated(String.Format(vbML.ml("WMR_XLKilled", "Excel process {0} ended"), excelProcess.Id))
                ElseIf excelProcess.CloseMainWindow() Then
                    RaiseEvent commentUpdated(String.Format(vbML.ml("WMR_XLClosed", "Excel process {0} asked to close"), excelProcess.Id))
                Else
                    RaiseEvent commentUpdated(String.Format(vbML.ml("WMR_XLNoWindow", "Excel process {0} has no window to close"), excelProcess.Id))
                End If
            End If
        Next
        If found = 0 And Not silent Then
            RaiseEvent warningOccured(vbML.ml("WMR_XLNotFound", "No Excel found"), If(hwnd = IntPtr.Zero, "", "hwnd " & hwnd.ToString), False)
        End If
    End Sub

    ''' <summary>Ends each Excel process that has no main window.</summary>
    Public Sub CloseInvisibleExcelProcesses()
        Dim ended As Integer = 0
        For Each excelProcess As Process In Process.GetProcessesByName(EXCEL_PROCESSNAME)
            If excelProcess.MainWindowHandle = IntPtr.Zero Then
                excelProcess.Kill()
                ended += 1
            End If
        Next
        RaiseEvent statusTextUpdated(String.Format(vbML.ml("WMR_XLHiddenKilled", "{0} hidden Excel instances ended"), ended))
    End Sub

    ''' <summary>
    ''' Deletes each item that Excel disabled, so that Excel loads it again; each value names the
    ''' file as UTF-16 text inside its binary data.
    ''' </summary>
    Public Sub checkReg_EnableDisabledAddins()
        Dim enabled As Integer = 0
        Using disabledItems As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(DISABLEDITEMS_KEY, True)
            If disabledItems IsNot Nothing Then
                For Each valueName As String In disabledItems.GetValueNames
                    Dim data As Byte() = TryCast(disabledItems.GetValue(valueName), Byte())
                    Dim itemName As Text.RegularExpressions.Match = Nothing
                    If data IsNot Nothing Then itemName = Text.RegularExpressions.Regex.Match(Text.Encoding.Unicode.GetString(data), "[^\x00-\x1F]{3,}")
                    disabledItems.DeleteValue(valueName)
                    enabled += 1
                    RaiseEvent commentUpdated(If(itemName IsNot Nothing AndAlso itemName.Success, itemName.Value, valueName))
                Next
            End If
        End Using
        RaiseEvent statusTextUpdated(String.Format(vbML.ml("WMR_XLAddinsEnabled", "{0} disabled Excel add-ins enabled again"), enabled))
    End Sub
End Class
