''' <summary>
''' The program's one c_multilang instance; vbML.ml(key, default) gives a text in the user's
''' language. The program's start sets it up with setDefaults.
''' </summary>
Public Module vbMLModule
    Public ReadOnly vbML As New c_multilang
End Module
