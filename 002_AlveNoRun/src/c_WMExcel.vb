''' <summary>
''' Excel types shared by the starter, its settings and ExcelLocator.
''' </summary>
Public Class c_WMExcel

    ''' <summary>
    ''' How Excel is reached; stored in My.Settings.ExcelStartupMethod once a method has worked.
    ''' </summary>
    Public Enum eStartupMethod
        methodToBeDetermined = 0
        attachToRunningInstance = 1
        startNewInstance = 2
    End Enum
End Class
