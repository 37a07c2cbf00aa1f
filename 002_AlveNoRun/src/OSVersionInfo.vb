''' <summary>
''' Name, edition and bit widths of the operating system, the processor and this program, from
''' Environment and, where present, the registry values of Windows NT\CurrentVersion.
''' </summary>
Public Class OSVersionInfo

    Private Const CURRENTVERSION_KEY As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion"

    Private Shared Function currentVersionValue(valueName As String) As String
        Try
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(CURRENTVERSION_KEY)
                If key IsNot Nothing Then Return CStr(key.GetValue(valueName, ""))
            End Using
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Public Shared ReadOnly Property Name As String
        Get
            Dim productName As String = currentVersionValue("ProductName")
            If productName <> "" Then Return productName
            Return Environment.OSVersion.Platform.ToString
        End Get
    End Property

    Public Shared ReadOnly Property Edition As String
        Get
            Return currentVersionValue("EditionID")
        End Get
    End Property

    ''' <summary>The service pack number, e.g. "1" for "Service Pack 1"; "" when there is none.</summary>
    Public Shared ReadOnly Property ServicePack As String
        Get
            Return Trim(Replace(Environment.OSVersion.ServicePack, "Service Pack", "", Compare:=CompareMethod.Text))
        End Get
    End Property

    Public Shared ReadOnly Property VersionString As String
        Get
            Return Environment.OSVersion.Version.ToString
        End Get
    End Property

    Public Shared ReadOnly Property OSBits As Integer
        Get
            Return If(Environment.Is64BitOperatingSystem, 64, 32)
        End Get
    End Property

    ''' <summary>A 64-bit operating system needs a 64-bit processor.</summary>
    Public Shared ReadOnly Property ProcessorBits As Integer
        Get
            Return OSBits
        End Get
    End Property

    Public Shared ReadOnly Property ProgramBits As Integer
        Get
            Return If(Environment.Is64BitProcess, 64, 32)
        End Get
    End Property

    Public Shared Function bitString(bits As Integer) As String
        Return String.Format("{0} Bit", bits)
    End Function
End Class
