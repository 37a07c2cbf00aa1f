' Stand-in for the maker's registration service WMSecure.dll, which is not in this repository.
' It always answers unregistered, so the registration warning is always shown; nothing makes it
' answer registered.

''' <summary>Registration state of an AlveNo application.</summary>
Public Class c_WMReg

    Private Const DEFAULT_APPID As String = "Bemessung Holzbau"

    ''' <summary>The application asked about; "" for the default application.</summary>
    Public Property appid As String = ""

    ''' <summary>Shows the registration warning and prints it, so a run shows what was done.</summary>
    Public Sub UI_ShowRegWarnIfRequired()
        Dim warning As String = String.Format("{0} is not registered.", If(appid = "", DEFAULT_APPID, appid))
        Console.WriteLine("WMSecure: " & warning)
        MsgBox(warning, MsgBoxStyle.Exclamation, "Registration")
    End Sub
End Class
