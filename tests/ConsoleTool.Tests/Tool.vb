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

    Public Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>Points both service addresses in ConsoleTool.exe.config at url.</summary>
    Public Sub PointConfigAt(ByVal url As String)
        Dim config As New XmlDocument
        config.Load(ExePath & ".config")
        For Each value As XmlNode In config.SelectNodes("//setting/value")
            value.InnerText = url
        Next
        config.Save(ExePath & ".config")
    End Sub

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

''' <summary>
''' The stand-in Creator server on a free port, its store seeded with the users ada (token adatoken)
''' and bob (token bobtoken) and the applications given, and ConsoleTool.exe.config pointed at it.
''' </summary>
Public Class Server
    Implements IDisposable
    Public Const Created As String = "Application is successfully created into your account."
    Private ReadOnly storePath As String = Path.GetTempFileName()
    Private ReadOnly process As Process

    Public Sub New(Optional ByVal apps As String = "")
        File.WriteAllText(storePath, "<store><user name=""ada"" password=""secret""><token>adatoken</token></user><user name=""bob"" password=""pw""><token>bobtoken</token></user>" & apps & "</store>")
        Dim port As Integer = FreePort()
        process = Start(Path.Combine(Bin, "CreatorServer.exe"), port.ToString(), storePath)
        process.StandardOutput.ReadLine()
        PointConfigAt("http://127.0.0.1:" & port)
    End Sub

    Public Function Store() As XmlDocument
        Dim document As New XmlDocument
        document.Load(storePath)
        Return document
    End Function

    ''' <summary>The values of a field in a form's records, in the order they were stored.</summary>
    Public Function Records(ByVal app As String, ByVal form As String, ByVal field As String) As String()
        Return Store().SelectNodes("/store/app[@link='" & app & "']/form[@link='" & form & "']/record/@" & field).Cast(Of XmlNode).Select(Function(v) v.Value).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        process.Kill()
    End Sub
End Class
