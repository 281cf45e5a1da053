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
