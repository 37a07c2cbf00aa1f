Namespace My.Resources

    ''' <summary>
    ''' The program's images, embedded in the assembly beside this namespace's files.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Friend ReadOnly Property AlveNo_Logo2012_smallBorder_w80() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(GetType(Global.AlveNo.Run.AppStarter), "AlveNo_Logo2012_smallBorder_w80.png")
            End Get
        End Property
    End Module
End Namespace
