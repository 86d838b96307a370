Module Program
    ' XMLSpiegeln.exe OPTION FILE [PROFILEDB]; the exit code is 0 when done and 1 when failed.
    Function Main(ByVal args() As String) As Integer
        Return XMLSpiegeln(args(0), args(1), If(args.Length > 2, args(2), ""))
    End Function
End Module
