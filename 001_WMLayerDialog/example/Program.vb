''' <summary>
''' Uses wmLayerDialog.getLayer as a COM caller such as Excel does: saves a build-up, reads it
''' back, picks a layer, and prints data after each dialog.
''' </summary>
Module Program

    Sub printData(title As String, data As Object)
        Console.WriteLine(title)
        For r As Integer = data.GetLowerBound(0) To data.GetUpperBound(0)
            Dim row As New List(Of String)
            For c As Integer = data.GetLowerBound(1) To data.GetUpperBound(1)
                row.Add(CStr(data(r, c)))
            Next
            Console.WriteLine("  " & Join(row.ToArray, " | "))
        Next
    End Sub

    Sub Main()
        Dim layers As Object = CreateObject("wmLayerDialog.getLayer")

        ' Excel hands 1-based arrays: three layers of material and thickness in mm.
        Dim buildup As Array = Array.CreateInstance(GetType(Object), {3, 2}, {1, 1})
        buildup.SetValue("Gypsum board", 1, 1) : buildup.SetValue(12.5, 1, 2)
        buildup.SetValue("Timber frame", 2, 1) : buildup.SetValue(160, 2, 2)
        buildup.SetValue("OSB", 3, 1) : buildup.SetValue(15, 3, 2)

        layers.showSaveBuildup("Example wall", buildup)
        printData("After showSaveBuildup:", layers.data)
        layers.showGetBuildup()
        printData("After showGetBuildup:", layers.data)
        layers.showGetLayer()
        printData("After showGetLayer:", layers.data)
    End Sub
End Module
