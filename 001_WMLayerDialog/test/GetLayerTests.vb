<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' getLayer's dialogs, each answered on the test display as a user would: by the dialog's
''' AcceptButton or CancelButton once it is shown. The build-ups are saved below a temp folder.
''' </summary>
Public Class GetLayerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own empty folder, and
    ''' Dispose removes it afterwards.
    ''' </summary>
    Private ReadOnly dataHome As String = Path.Combine(Path.GetTempPath, "wmlayer-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' This path mirrors MainWindow's build-up folder under dataHome, so tests can read the saved
    ''' files directly.
    ''' </summary>
    Private ReadOnly buildups As String = Path.Combine(dataHome, "AlveNo", "Buildups")
    Private ReadOnly messages As New List(Of String)

    Public Sub New()
        ' On Unix-like platforms .NET resolves LocalApplicationData from XDG_DATA_HOME, so the
        ' dialogs save under dataHome. The variable is process-wide, which is why the assembly
        ' turns off parallel test runs.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", dataHome)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(dataHome) Then Directory.Delete(dataHome, True)
    End Sub

    ''' <summary>
    ''' Runs show; each answer in turn gets the dialog once it is shown, and a message over it is
    ''' closed first. The answers run after the timer's tick, so a message they open can be closed.
    ''' </summary>
    Private Sub answering(show As Action, ParamArray answers() As Action(Of Form))
        ' Answers are used in the order given, at most one per tick. Each later answer waits for a
        ' later tick that finds the dialog still shown.
        Dim pending As New Queue(Of Action(Of Form))(answers)
        ' A WinForms Timer ticks on the UI thread, so it keeps firing inside the modal loop while
        ' show blocks. Disposing the timer stops it once show returns.
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick,
                Sub()
                    Dim shown As List(Of Form) = Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible).ToList
                    ' Any visible form other than MainWindow counts as a message. Its title is
                    ' recorded so tests can count the messages shown.
                    Dim message As Form = shown.FirstOrDefault(Function(f) TypeOf f IsNot WMLayerLib.MainWindow)
                    Dim dialog As Form = shown.FirstOrDefault(Function(f) TypeOf f Is WMLayerLib.MainWindow)
                    ' A message is closed before any answer is given, so an answer never reaches
                    ' the dialog while a message covers it.
                    If message IsNot Nothing Then
                        messages.Add(message.Text)
                        message.Close()
                    ElseIf dialog IsNot Nothing AndAlso pending.Count > 0 Then
                        Dim answer As Action(Of Form) = pending.Dequeue
                        dialog.BeginInvoke(Sub() answer(dialog))
                    End If
                End Sub
            timer.Start()
            show()
        End Using
        ' The test fails if the dialog closed before every answer was used.
        Assert.Empty(pending)
    End Sub

    Private Shared Sub pressOK(dialog As Form)
        ' PerformClick raises Click just as a real press does, so btnOK_Click runs with its
        ' checks.
        dialog.AcceptButton.PerformClick()
    End Sub

    Private Shared Sub pressCancel(dialog As Form)
        dialog.CancelButton.PerformClick()
    End Sub

    ''' <summary>A build-up as Excel hands it: a 1-based 2-D array, one row a layer.</summary>
    Private Shared Function excelRange(ParamArray rows()() As Object) As Array
        ' Bounds start at 1, with the width taken from the first row. For example,
        ' excelRange({"OSB", 15}) gives cells (1,1) = "OSB" and (1,2) = 15.
        Dim range As Array = Array.CreateInstance(GetType(Object), {rows.Length, rows(0).Length}, {1, 1})
        For r As Integer = 0 To rows.Length - 1
            For c As Integer = 0 To rows(0).Length - 1
                range.SetValue(rows(r)(c), r + 1, c + 1)
            Next
        Next
        Return range
    End Function

    Private Sub save(name As String, data As Array)
        ' Each save uses a new getLayer and accepts the name it was given.
        answering(Sub() Call New getLayer().showSaveBuildup(name, data), AddressOf pressOK)
    End Sub

    <Fact>
    Public Sub SaveBuildup_SavesUnderTheEditedName_CancelOrNoNameSavesNothing()
        Dim layers As New getLayer
        answering(Sub() layers.showSaveBuildup("Wall", excelRange({"Gypsum", 12.5}, {"OSB", 15})),
                  Sub(dialog)
                      dialog.Controls("txtName").Text = "Wall edited"
                      pressOK(dialog)
                  End Sub)
        Assert.Equal({"Gypsum" & vbTab & "12.5", "OSB" & vbTab & "15"}, File.ReadAllLines(Path.Combine(buildups, "Wall edited.txt")))

        answering(Sub() layers.showSaveBuildup("Roof", excelRange({"OSB", 15})), AddressOf pressCancel)
        answering(Sub() layers.showSaveBuildup("Floor", excelRange({"OSB", 15})),
                  Sub(dialog)
                      ' " " trims to "", so OK shows the message and leaves the dialog open for
                      ' the pressCancel answer. That gives one message and no Floor file.
                      dialog.Controls("txtName").Text = " "
                      pressOK(dialog)
                  End Sub, AddressOf pressCancel)
        Assert.Equal(1, messages.Count)
        Assert.Equal({"Wall edited.txt"}, Directory.GetFiles(buildups).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub GetBuildup_PutsTheChosenBuildupIntoData()
        save("A", excelRange({"Gypsum", 12.5}))
        save("B", excelRange({"Timber", 160}, {"OSB", 15}))
        Dim layers As New getLayer
        answering(AddressOf layers.showGetBuildup,
                  Sub(dialog)
                      ' Items are selected by their text. Sorted files put "A" at index 0 and "B"
                      ' at index 1.
                      CType(dialog.Controls("lstItems"), ListBox).SelectedItem = "B"
                      pressOK(dialog)
                  End Sub)
        ' Saving turned 160 into the string "160", and toData returns a 0-based array.
        Assert.Equal(New Object(,) {{"Timber", "160"}, {"OSB", "15"}}, layers.data)
    End Sub

    <Fact>
    Public Sub GetLayer_ListsEachLayerOnce_CancelResetsData()
        save("A", excelRange({"Gypsum", 12.5}, {"OSB", 15}))
        save("B", excelRange({"OSB", 15}, {"Timber", 160}))
        Dim layers As New getLayer
        Dim listed As New List(Of String)
        answering(AddressOf layers.showGetLayer,
                  Sub(dialog)
                      Dim list As ListBox = dialog.Controls("lstItems")
                      listed.AddRange(list.Items.Cast(Of String))
                      ' Build-up A lists "Gypsum; 12.5" and "OSB; 15". Build-up B adds only
                      ' "Timber; 160", because its OSB row repeats one already listed, so index 2
                      ' is Timber.
                      list.SelectedIndex = 2
                      pressOK(dialog)
                  End Sub)
        Assert.Equal(3, listed.Count)
        Assert.Equal(New Object(,) {{"Timber", "160"}}, layers.data)

        ' Cancel leaves the cancel flag set. The test expects getLayer then to hold a 1 x 1 array
        ' containing "".
        answering(AddressOf layers.showGetLayer, AddressOf pressCancel)
        Assert.Equal(New Object(,) {{""}}, layers.data)
    End Sub
End Class
