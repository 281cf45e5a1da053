<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built ConsoleTool.exe with mono, as a user does, and answers what it printed.
''' </summary>
Public Module Tool
    Public ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly ExePath As String = Path.Combine(Bin, "ConsoleTool.exe")

    Public Function Start(ByVal program As String, ParamArray args As String()) As Process
        Dim info As New ProcessStartInfo("mono", """" & program & """ " & String.Join(" ", args.Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Return Process.Start(info)
    End Function

    Public Function Run(ParamArray args As String()) As String
        Dim tool As Process = Start(ExePath, args)
        Dim output As String = tool.StandardOutput.ReadToEnd()
        tool.WaitForExit()
        Return output
    End Function
End Module

''' <summary>
''' Inputs as the tool takes them: Windows-style paths under the test data folder, or under a new
''' folder of CSV files written by the test.
''' </summary>
Public Module Inputs
    Public Function DataPath(ByVal name As String) As String
        Return Path.Combine(Bin, "data") & "\" & name.Replace("/", "\")
    End Function

    Public Function CsvFolder(ParamArray files As String()) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For i As Integer = 0 To files.Length - 1 Step 2
            File.WriteAllText(Path.Combine(folder, files(i)), files(i + 1))
        Next
        Return folder & "\"
    End Function
End Module
