Module Program
    ' WagenSplitter.exe FILE; the exit code is 0 when done and 1 when failed.
    Function Main(ByVal args() As String) As Integer
        Return WagenSplitter(args(0))
    End Function
End Module
