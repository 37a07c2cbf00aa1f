' Stand-in for the maker's UAC_Actions.exe, which Basics.runAsAdmin starts for work that needs
' administrator rights. -copy "src" "dst" copies the file; -regsvr32 "file" says that
' registering a COM DLL is not possible here.
Module Program

    Function Main(args As String()) As Integer
        If args.Length = 3 AndAlso args(0) = "-copy" Then
            IO.File.Copy(args(1), args(2), True)
            Console.WriteLine("UAC_Actions: copied {0} to {1}", args(1), args(2))
            Return 0
        ElseIf args.Length = 2 AndAlso args(0) = "-regsvr32" Then
            Console.WriteLine("UAC_Actions: registering {0} is not possible here", args(1))
            Return 1
        End If
        Console.WriteLine("UAC_Actions: unknown call: {0}", String.Join(" ", args))
        Return 2
    End Function
End Module
