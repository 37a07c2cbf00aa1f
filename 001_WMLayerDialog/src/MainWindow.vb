Namespace WMLayerLib

    ''' <summary>
    ''' The dialogs behind getLayer: save a build-up, pick a saved build-up, pick a layer of the
    ''' saved build-ups. A build-up is a 2-D array, one row a layer; each is saved as a plain text
    ''' file of tab-separated rows, named after the build-up.
    ''' </summary>
    Public Class MainWindow

        Public Enum Dialogs
            getLayerWindow
            getBuildupWindow
            saveBuildupWindow
        End Enum

        ''' <summary>
        ''' Set by the caller before the form is shown. MainWindow_Load and btnOK_Click branch on
        ''' it, and only getBuildupWindow makes a selection show rows.
        ''' </summary>
        Public Property dialog As Dialogs

        ''' <summary>A 2-D array, rows = layers; any lower bound is accepted.</summary>
        Public Property data As Object

        ''' <summary>True unless OK ended the dialog with a result.</summary>
        Public Property cancel As Boolean = True

        ''' <summary>
        ''' The save dialog shows this name in its name box. On OK it becomes the trimmed, edited
        ''' name, which is also the file name.
        ''' </summary>
        Public Property SaveBuildUpName As String = ""

        ''' <summary>
        ''' This suffix filters the folder listing in Load and is appended when saving, so each
        ''' saved build-up is one of the files listed.
        ''' </summary>
        Private Const FILE_EXTENSION As String = ".txt"

        ''' <summary>The build-ups and, for the layer dialog, the distinct layers of all of them.</summary>
        Private ReadOnly p_items As New List(Of List(Of String()))

        ''' <summary>
        ''' The folder is worked out again on each use. If it does not exist yet, Load lists
        ''' nothing, and btnOK_Click creates it before the first save.
        ''' </summary>
        Private Shared ReadOnly Property buildupFolder As String
            Get
                Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "AlveNo", "Buildups")
            End Get
        End Property

        ''' <summary>
        ''' Each line becomes one string array, split at tabs. An empty line becomes a one-element
        ''' array holding "".
        ''' </summary>
        Private Shared Function readBuildup(fileName As String) As List(Of String())
            Return IO.File.ReadAllLines(fileName).Select(Function(line) Split(line, vbTab)).ToList
        End Function

        ''' <summary>
        ''' Any lower bounds are accepted, so a 1-based array from Excel and a 0-based array give
        ''' the same rows. InvariantCulture writes 12.5 as "12.5" whatever the current culture is.
        ''' </summary>
        Private Shared Function toRows(values As Object) As List(Of String())
            Dim rows As New List(Of String())
            Dim table As Array = values
            For r As Integer = table.GetLowerBound(0) To table.GetUpperBound(0)
                Dim row As New List(Of String)
                For c As Integer = table.GetLowerBound(1) To table.GetUpperBound(1)
                    row.Add(Convert.ToString(table.GetValue(r, c), Globalization.CultureInfo.InvariantCulture))
                Next
                rows.Add(row.ToArray)
            Next
            Return rows
        End Function

        ''' <summary>
        ''' Builds a 0-based array as wide as the longest row and pads short rows with "". For
        ''' example, rows {"a","b"} and {"c"} give a 2 x 2 array with result(1,1) = "". rows must
        ''' hold at least one row, because Max throws on an empty list.
        ''' </summary>
        Private Shared Function toData(rows As List(Of String())) As Object(,)
            Dim result(rows.Count - 1, rows.Max(Function(row) row.Length) - 1) As Object
            For r As Integer = 0 To rows.Count - 1
                For c As Integer = 0 To result.GetUpperBound(1)
                    result(r, c) = If(c < rows(r).Length, rows(r)(c), "")
                Next
            Next
            Return result
        End Function

        ''' <summary>
        ''' Rows are shown joined with "; ". The layer dialog uses the same joined text to tell
        ''' layers apart.
        ''' </summary>
        Private Sub showRows(rows As List(Of String()))
            lstRows.Items.Clear()
            lstRows.Items.AddRange(rows.Select(Function(row) Join(row, "; ")).ToArray)
        End Sub

        Private Sub MainWindow_Load(sender As Object, e As EventArgs) Handles Me.Load
            Dim fileNames As String() = {}
            If IO.Directory.Exists(buildupFolder) Then fileNames = IO.Directory.GetFiles(buildupFolder, "*" & FILE_EXTENSION)
            ' Files are sorted without regard to case, so the list order does not depend on the
            ' file system. In the build-up dialog, p_items and lstItems are filled in the same
            ' loop, so one index reaches both a file's rows and its name.
            Array.Sort(fileNames, StringComparer.OrdinalIgnoreCase)

            Select Case dialog
                Case Dialogs.saveBuildupWindow
                    Text = "Save build-up"
                    lstItems.Visible = False
                    txtName.Text = SaveBuildUpName
                    showRows(toRows(data))
                Case Dialogs.getBuildupWindow
                    Text = "Get build-up"
                    txtName.Visible = False
                    For Each fileName As String In fileNames
                        p_items.Add(readBuildup(fileName))
                        lstItems.Items.Add(IO.Path.GetFileNameWithoutExtension(fileName))
                    Next
                Case Dialogs.getLayerWindow
                    Text = "Get layer"
                    txtName.Visible = False
                    lstRows.Visible = False
                    ' The rows list is hidden here, so the item list is widened to reach the rows
                    ' list's right edge.
                    lstItems.Width = lstRows.Right - lstItems.Left
                    ' Rows are taken from every file in file order, and the joined text is the
                    ' key. A layer found in two build-ups, such as "OSB; 15", is listed once.
                    ' p_items gets one single-row list per listed item, which keeps its indices in
                    ' step with lstItems.
                    For Each row As String() In fileNames.SelectMany(Function(fileName) readBuildup(fileName))
                        If Not lstItems.Items.Contains(Join(row, "; ")) Then
                            p_items.Add(New List(Of String()) From {row})
                            lstItems.Items.Add(Join(row, "; "))
                        End If
                    Next
            End Select
            ' Selecting the first item raises SelectedIndexChanged, so the build-up dialog shows
            ' the first build-up's rows straight away.
            If lstItems.Items.Count > 0 Then lstItems.SelectedIndex = 0
        End Sub

        Private Sub lstItems_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstItems.SelectedIndexChanged
            If dialog = Dialogs.getBuildupWindow AndAlso lstItems.SelectedIndex >= 0 Then showRows(p_items(lstItems.SelectedIndex))
        End Sub

        Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
            If dialog = Dialogs.saveBuildupWindow Then
                ' A blank or spaces-only name shows a message and returns before DialogResult is
                ' set, so the dialog stays open for another try.
                If Trim(txtName.Text) = "" Then
                    MsgBox("Please enter a name for the build-up.", MsgBoxStyle.Exclamation, Text)
                    Exit Sub
                End If
                SaveBuildUpName = Trim(txtName.Text)
                IO.Directory.CreateDirectory(buildupFolder)
                ' WriteAllLines replaces any file of the same name. The file is written from data
                ' through toRows, one tab-joined line per row.
                IO.File.WriteAllLines(IO.Path.Combine(buildupFolder, SaveBuildUpName & FILE_EXTENSION), toRows(data).Select(Function(row) Join(row, vbTab)))
                cancel = False
            ElseIf lstItems.SelectedIndex >= 0 Then
                ' data is replaced by a 0-based array of strings, whatever bounds it had before.
                data = toData(p_items(lstItems.SelectedIndex))
                cancel = False
            End If
            ' The dialog closes even when nothing was selected. In that case cancel stays True,
            ' which marks that no result was produced.
            DialogResult = DialogResult.OK
        End Sub
    End Class
End Namespace
