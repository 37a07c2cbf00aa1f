' Exposes to COM clients a class that opens a WMLayerLib.MainWindow in one of three dialog modes
' and returns results through the data property. The get methods replace data with what the window
' returns. showSaveBuildup passes a name and data into the window and leaves the stored data
' unchanged.
Imports System.Runtime.InteropServices

''' <summary>
''' The fixed Guid and ProgId let COM clients create the class by name; AutoDual exposes its members
''' for both early and late binding.
''' </summary>
<Guid("7753B668-F6E8-40E0-9A48-9FDC814E6DE6")>
<ClassInterface(ClassInterfaceType.AutoDual)>
<ProgId("wmLayerDialog.getLayer")>
Public Class getLayer
    Private p_data As Object
    Public Property data As <MarshalAs(UnmanagedType.Struct)> Object
        Get
            Return p_data
        End Get
        Set(<MarshalAs(UnmanagedType.Struct)> value As Object)
            p_data = value
        End Set
    End Property
    Sub New()
        initData()
    End Sub

    Private Sub initData()
        ' A one-by-one object array means a COM caller that reads data before any dialog runs
        ' still gets a two-dimensional array.
        p_data = New Object(0, 0) {}
        p_data(0, 0) = ""
    End Sub
    Public Sub showGetBuildup()
        Dim gui As New WMLayerLib.MainWindow With {
            .dialog = WMLayerLib.MainWindow.Dialogs.getBuildupWindow
        }
        gui.ShowDialog()
        ' Unlike showGetLayer, this copies gui.data without checking cancel.
        p_data = gui.data
    End Sub
    Public Sub showGetLayer()
        Dim gui As New WMLayerLib.MainWindow
        gui.dialog = WMLayerLib.MainWindow.Dialogs.getLayerWindow
        gui.ShowDialog()
        ' On cancel, data resets to the initial one-by-one array instead of keeping an earlier
        ' result.
        If gui.cancel = False Then
            p_data = gui.data
        Else
            initData()
        End If
    End Sub
    Public Sub showSaveBuildup(saveAsName As String, data As Object)
        Dim gui As New WMLayerLib.MainWindow With {
            .data = data,
            .dialog = WMLayerLib.MainWindow.Dialogs.saveBuildupWindow,
            .SaveBuildUpName = saveAsName
        }
        gui.ShowDialog()
    End Sub
End Class
