Module Program
    ' XMLDecimal.exe OPTION FILE [APPPATH]; the exit code is 0 when done and 1 when failed.
    Function Main(ByVal args() As String) As Integer
        loadConfig()
        Return XMLDecimal(args(0), args(1), If(args.Length > 2, args(2), ""))
    End Function
End Module
