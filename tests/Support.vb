Imports Xunit

' The devices write to the one Console of the test process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Support
    ''' <summary>
    ''' What the devices write to standard output while act runs, with LF alone ending lines.
    ''' </summary>
    Function Output(ByVal act As Action) As String
        Dim saved As IO.TextWriter = Console.Out
        Dim written As New IO.StringWriter
        Console.SetOut(written)
        Try
            act()
        Finally
            Console.SetOut(saved)
        End Try
        Return written.ToString.Replace(vbCr, "")
    End Function

    ''' <summary>
    ''' The lines as the device of that kind writes them.
    ''' </summary>
    Function Shown(ByVal kind As String, ParamArray lines() As String) As String
        Return String.Concat(lines.Select(Function(line) kind & ": " & line & vbLf))
    End Function

    Function NewLogFolder() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    End Function

    Function LogIn(ByVal folder As String) As String
        Dim file As String = IO.Path.Combine(folder, "clUposObjectsErrorLog.txt")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function
End Module
