''' <summary>
''' Checks what the tool does before it talks to any server. The version flags print the about
''' lines, with the assembly's version on the third line. No arguments print six usage lines,
''' compared from "filepath" on so that any prefix is ignored. A .txt input prints the supported
''' formats while a bare listener, which the config points at, gets no connection, so the run
''' stopped before sign-in. That last test leaves the config pointing at a port it then closes.
''' </summary>
Public Class StartTests
    <Theory, InlineData("-v"), InlineData("-version")>
    Public Sub VersionPrintsTheAboutLines(ByVal flag As String)
        Dim lines As String() = Run(flag).Split({vbLf}, StringSplitOptions.None)
        Assert.Equal("About ConsoleTool", lines(0))
        Assert.Equal("Version " & GetType(ConsoleTool.DataObject).Assembly.GetName().Version.ToString(), lines(2))
    End Sub

    <Fact>
    Public Sub NoArgumentsPrintTheSixUsageLines()
        Dim lines As String() = Run().Trim().Split({vbLf}, StringSplitOptions.None)
        Assert.Equal({"filepath username password -n appname",
                      "filepath username password -e applinkname -n formname",
                      "filepath username password -e applinkname -a formlinkname",
                      "filepath username password -e applinkname -a formlinkname -o ownername",
                      "filepath username password -e applinkname -u formlinkname fieldlinkname filecolumnname",
                      "filepath username password -e applinkname -au formlinkname fieldlinkname filecolumnname"},
                     lines.Select(Function(l) l.Substring(l.IndexOf("filepath"))))
    End Sub

    <Fact>
    Public Sub AnUnsupportedFileStopsBeforeSignIn()
        Dim service As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        service.Start()
        PointConfigAt("http://127.0.0.1:" & CType(service.LocalEndpoint, Net.IPEndPoint).Port)
        Assert.Equal("Supported file formats: .mdb, .accdb, .mde, .accde, .xls, .xlsx, and .csv files", Run("notes.txt", "user", "pw", "-n", "app").Trim())
        Assert.False(service.Pending())
        service.Stop()
    End Sub
End Class
