' Stand-in for Excel, a host program that is not rebuilt. CreateObject("Excel.Application") finds
' this class when Excel.dll lies beside the program. It takes only the calls that ExcelLocator
' and AppStarter make and prints each one on standard output, so a run shows what was done.

<ProgId("Excel.Application")>
Public Class Application

    ''' <summary>Excel's error code for a macro that can't be run.</summary>
    Private Const CANNOT_RUN_MACRO As Integer = -2146827284

    Private p_caption As String = "Excel"
    Private p_visible As Boolean = False
    Private ReadOnly p_workbooks As New Workbooks

    Friend Shared Sub print(text As String)
        Console.WriteLine("Excel: " & text)
    End Sub

    Public Property Caption As String
        Get
            Return p_caption
        End Get
        Set(value As String)
            print("Caption = " & value)
            p_caption = value
        End Set
    End Property

    Public Property Visible As Boolean
        Get
            Return p_visible
        End Get
        Set(value As Boolean)
            print("Visible = " & value)
            p_visible = value
        End Set
    End Property

    Public ReadOnly Property Workbooks As Workbooks
        Get
            Return p_workbooks
        End Get
    End Property

    Public Function Run(macro As String, ParamArray args() As Object) As Object
        ' Any macro name fails while no workbook is open and succeeds otherwise, where nothing is
        ' run and Nothing is returned; Excel runs the named macro and returns its result.
        If p_workbooks.Count = 0 Then
            print("Run " & macro & ": cannot run the macro")
            Throw New COMException(String.Format("Cannot run the macro '{0}'.", macro), CANNOT_RUN_MACRO)
        End If
        print(String.Format("Run {0}({1})", macro, String.Join(", ", args)))
        Return Nothing
    End Function
End Class

Public Class Workbooks
    Implements IEnumerable

    Private ReadOnly p_items As New List(Of Workbook)

    Public Function Open(fileName As String) As Workbook
        Application.print("Workbooks.Open " & fileName)
        If Not IO.File.Exists(fileName) Then
            Throw New COMException(String.Format("'{0}' could not be found.", fileName), &H800A03EC)
        End If
        Dim book As New Workbook(Me, IO.Path.GetFullPath(fileName))
        p_items.Add(book)
        Return book
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return p_items.Count
        End Get
    End Property

    ''' <summary>By 1-based index or by name; a missing one throws, as in Excel.</summary>
    Default Public ReadOnly Property Item(index As Object) As Workbook
        Get
            If TypeOf index Is String Then
                Dim book As Workbook = p_items.Find(Function(b) String.Equals(b.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                If book Is Nothing Then Throw New COMException("Subscript out of range", &H8002000B)
                Return book
            End If
            Return p_items(CInt(index) - 1)
        End Get
    End Property

    Friend Sub Remove(book As Workbook)
        p_items.Remove(book)
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return p_items.ToList.GetEnumerator
    End Function
End Class

Public Class Workbook

    Private ReadOnly p_owner As Workbooks

    Friend Sub New(owner As Workbooks, fullName As String)
        p_owner = owner
        Me.FullName = fullName
    End Sub

    Public ReadOnly Property FullName As String

    Public ReadOnly Property Name As String
        Get
            Return IO.Path.GetFileName(FullName)
        End Get
    End Property

    Public Sub Activate()
        Application.print("Activate " & Name)
    End Sub

    ''' <summary>
    ''' saveChanges is ignored and nothing is saved; Excel saves the workbook when it is True.
    ''' </summary>
    Public Sub Close(Optional saveChanges As Object = Nothing)
        Application.print("Close " & Name)
        p_owner.Remove(Me)
    End Sub

    Public ReadOnly Property Worksheets As Worksheets
        Get
            Return New Worksheets(Name)
        End Get
    End Property
End Class

Public Class Worksheets

    Private ReadOnly p_bookName As String

    Friend Sub New(bookName As String)
        p_bookName = bookName
    End Sub

    Default Public ReadOnly Property Item(name As Object) As Worksheet
        Get
            ' Any sheet name gives a sheet here, unlike Excel, which throws for a name not in the
            ' workbook.
            Return New Worksheet(p_bookName & "!" & CStr(name))
        End Get
    End Property
End Class

Public Class Worksheet

    Private ReadOnly p_name As String

    Friend Sub New(name As String)
        p_name = name
    End Sub

    Public Sub Activate()
        Application.print("Activate " & p_name)
    End Sub
End Class
