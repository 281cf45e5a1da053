' Stands in for the Evdeza accounts and Creator services, which cannot be had here: a small HTTP
' server on 127.0.0.1 that answers the requests ConsoleTool makes, in the formats that its callers
' parse, from one XML store file. The store holds users (name, password, tokens), applications
' (owner, link name, id, date format, the users each is shared with) with their forms, fields,
' reports and records, and the error reports that the tool sends. It is loaded at start and written
' after every change.
'
'     mono CreatorServer.exe PORT STORE.xml
Module CreatorServer
    Private ReadOnly store As New XmlDocument
    Private storePath As String

    Sub Main(ByVal args As String())
        storePath = args(1)
        store.Load(storePath)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & args(0) & "/")
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Dim reply As Byte() = Encoding.UTF8.GetBytes(Answer(context.Request))
            context.Response.OutputStream.Write(reply, 0, reply.Length)
            context.Response.Close()
        End While
    End Sub

    ''' <summary>
    ''' Routes a request by its path. Past sign-in and the error report, every request needs a token
    ''' that the accounts service issued and has not deleted.
    ''' </summary>
    Private Function Answer(ByVal request As HttpListenerRequest) As String
        Dim path As String = request.RawUrl.Split("?"c)(0)
        Try
            Dim p As Dictionary(Of String, String) = Parameters(request, path)
            If path.StartsWith("/apiauthtoken/nb/create") Then
                Return SignIn(p("EMAIL_ID"), p("PASSWORD"))
            ElseIf path.StartsWith("/apiauthtoken/delete") Then
                Return DeleteToken(p("AUTHTOKEN"))
            ElseIf path.Contains("/errorMsg/add/") Then
                store.DocumentElement.AppendChild(store.CreateElement("error")).InnerText = p("Error_Message")
                Save()
                Return "<response><result>Success</result></response>"
            End If
            Dim user As String = TokenUser(If(p.ContainsKey("authtoken"), p("authtoken"), ""))
            If user Is Nothing Then
                Return Refusal(path, "Invalid authtoken")
            End If
            Dim segments As String() = path.Split("/"c)
            If path = "/importScript.do" Then
                Return ImportScript(user, p("pagecontent"))
            ElseIf path = "/scriptAddMig.do" Then
                Return AddComponent(user, p)
            ElseIf segments(3) = "appswithid" Then
                Return AppList(user, Apps().Where(Function(a) a.GetAttribute("owner") = user Or Child(a, "share", "user", user) IsNot Nothing), False)
            ElseIf segments(3) = "sharedapps" Then
                Return AppList(user, Apps().Where(Function(a) Child(a, "share", "user", user) IsNot Nothing), True)
            ElseIf segments(3) = "bulkwrite" Or segments(3) = "write" Then
                Return Write(user, p)
            ElseIf segments(4) = "forms" Then
                Return "<response><application><formlist>" & String.Concat(UserApp(user, segments(3), p).SelectNodes("form").Cast(Of XmlElement).Select(Function(f) "<form>" & Tag("displayname", f.GetAttribute("name")) & Tag("componentname", f.GetAttribute("link")) & "</form>")) & "</formlist></application></response>"
            ElseIf segments(5) = "fields" Then
                Dim form As XmlElement = Child(UserApp(user, segments(3), p), "form", "link", segments(4))
                Return "<result>" & String.Concat(form.SelectNodes("field").Cast(Of XmlElement).Select(Function(f) "<Fields>" & Tag("DisplayName", f.GetAttribute("name")) & Tag("FieldName", f.GetAttribute("link")) & "</Fields>")) & "</result>"
            End If
            Return Refusal(path, "Unknown request " & path)
        Catch ex As Exception
            Return Refusal(path, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The parameters of the last path segment (as in ".../scope=creatorapi&amp;authtoken=T"), the
    ''' query string and the form body, in that order.
    ''' </summary>
    Private Function Parameters(ByVal request As HttpListenerRequest, ByVal path As String) As Dictionary(Of String, String)
        Dim body As String = New IO.StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd()
        Dim query As String = request.RawUrl.Substring(path.Length).TrimStart("?"c)
        Dim all As New Dictionary(Of String, String)
        For Each pair As String In (path.Substring(path.LastIndexOf("/") + 1) & "&" & query & "&" & body).Split("&"c)
            If pair.Contains("=") Then
                all(pair.Remove(pair.IndexOf("="))) = Uri.UnescapeDataString(pair.Substring(pair.IndexOf("=") + 1).Replace("+", " "))
            End If
        Next
        Return all
    End Function

    ''' <summary>
    ''' An error answer in the form that the request's caller reads; for scriptAddMig.do also the
    ''' success status, which its caller reads in the same place.
    ''' </summary>
    Private Function Refusal(ByVal path As String, ByVal message As String) As String
        If path = "/importScript.do" Then
            Return "result=FAILURE" & vbCrLf & "finalMsg=" & message
        ElseIf path = "/scriptAddMig.do" Then
            Return "<response>" & vbLf & Tag("message", message) & "</response>"
        End If
        Return "<response><errorlist><error>" & Tag("message", message) & "</error></errorlist></response>"
    End Function

    Private Function Tag(ByVal name As String, ByVal text As String) As String
        Return "<" & name & ">" & Security.SecurityElement.Escape(text) & "</" & name & ">"
    End Function

    Private Sub Save()
        store.Save(storePath)
    End Sub

    ''' <summary>The first child of parent with that tag whose attribute matches value, without regard to case.</summary>
    Function Child(ByVal parent As XmlNode, ByVal tagName As String, ByVal attribute As String, ByVal value As String) As XmlElement
        Return parent.SelectNodes(tagName).Cast(Of XmlElement).FirstOrDefault(Function(e) String.Equals(e.GetAttribute(attribute), value, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function SignIn(ByVal name As String, ByVal password As String) As String
        Dim user As XmlElement = Child(store.DocumentElement, "user", "name", name)
        If user Is Nothing OrElse user.GetAttribute("password") <> password Then
            Return "#" & vbLf & "CAUSE=INVALID_CREDENTIALS" & vbLf & "RESULT=FALSE" & vbLf
        End If
        Dim token As XmlNode = user.AppendChild(store.CreateElement("token"))
        token.InnerText = Guid.NewGuid().ToString("N")
        Save()
        Return "#" & vbLf & "AUTHTOKEN=" & token.InnerText & vbLf & "RESULT=TRUE"
    End Function

    Private Function DeleteToken(ByVal token As String) As String
        For Each issued As XmlNode In store.SelectNodes("/store/user/token")
            If issued.InnerText = token Then
                issued.ParentNode.RemoveChild(issued)
                Save()
                Return "RESULT=TRUE"
            End If
        Next
        Return "RESULT=FALSE"
    End Function

    ''' <summary>The name of the user that holds the token, or Nothing.</summary>
    Private Function TokenUser(ByVal token As String) As String
        Dim issued As XmlNode = store.SelectNodes("/store/user/token").Cast(Of XmlNode).FirstOrDefault(Function(t) t.InnerText = token)
        Return If(issued Is Nothing, Nothing, CType(issued.ParentNode, XmlElement).GetAttribute("name"))
    End Function

    ''' <summary>
    ''' The application list that CreatorAction.getAppList and Util.parserXml read; an application
    ''' of another owner names that owner in sharedBy.
    ''' </summary>
    Private Function AppList(ByVal user As String, ByVal apps As IEnumerable(Of XmlElement), ByVal sharedList As Boolean) As String
        Dim xml As New StringBuilder("<response><result>")
        If Not sharedList Then
            xml.Append(Tag("application_owner", user))
        End If
        xml.Append("<application_list><applications>")
        For Each app As XmlElement In apps
            xml.Append("<application>" & Tag("link_name", app.GetAttribute("link")) & Tag("application_name", app.GetAttribute("name")) &
                       Tag("webapplication_id", app.GetAttribute("id")) & Tag("dateformat", app.GetAttribute("dateformat")) &
                       If(app.GetAttribute("owner") <> user, Tag("sharedBy", app.GetAttribute("owner")), "") & "</application>")
        Next
        Return xml.Append("</applications></application_list></result></response>").ToString()
    End Function

    Private Function Apps() As IEnumerable(Of XmlElement)
        Return store.SelectNodes("/store/app").Cast(Of XmlElement)
    End Function

    ''' <summary>The owner's application with that link name, or Nothing.</summary>
    Private Function OwnersApp(ByVal owner As String, ByVal link As String) As XmlElement
        Return Apps().FirstOrDefault(Function(a) a.GetAttribute("owner") = owner And a.GetAttribute("link") = link)
    End Function

    ''' <summary>
    ''' The application that the user names, theirs or, with zc_ownername, one that its owner shared
    ''' with them.
    ''' </summary>
    Private Function UserApp(ByVal user As String, ByVal link As String, ByVal p As Dictionary(Of String, String), Optional ByVal ownerParameter As String = "zc_ownername") As XmlElement
        Dim owner As String = If(p.ContainsKey(ownerParameter) AndAlso p(ownerParameter) <> "", p(ownerParameter), user)
        Dim app As XmlElement = OwnersApp(owner, link)
        If app Is Nothing OrElse (owner <> user AndAlso Child(app, "share", "user", user) Is Nothing) Then
            Throw New ArgumentException("No application " & link & " of " & owner & " is open to " & user)
        End If
        Return app
    End Function

    Private Function ImportScript(ByVal user As String, ByVal text As String) As String
        Dim app As XmlElement = store.CreateElement("app")
        app.SetAttribute("owner", user)
        app.SetAttribute("id", (1001 + Apps().Count()).ToString())
        Dim failure As String = Script.Parse(text, app)
        If failure = "" AndAlso OwnersApp(user, app.GetAttribute("link")) IsNot Nothing Then
            failure = "There already exists an application with the same name."
        End If
        If failure <> "" Then
            Return Refusal("/importScript.do", failure)
        End If
        store.DocumentElement.AppendChild(app)
        Save()
        Return "result=SUCCESS" & vbCrLf & "applinkname=" & app.GetAttribute("link")
    End Function

    ''' <summary>
    ''' Adds the form or report script of pagecontent to the application, as a copy that replaces it
    ''' when the whole script could be added. The status stands from character 20 to the next "&lt;".
    ''' </summary>
    Private Function AddComponent(ByVal user As String, ByVal p As Dictionary(Of String, String)) As String
        Dim app As XmlElement = UserApp(user, p("appLinkName"), p, "sharedBy")
        Dim changed As XmlElement = CType(app.CloneNode(True), XmlElement)
        Dim failure As String = Script.Parse(p("pagecontent"), changed)
        If failure = "" Then
            store.DocumentElement.ReplaceChild(changed, app)
            Save()
        End If
        Return Refusal("/scriptAddMig.do", If(failure = "", "Added Successfully", failure))
    End Function

    ''' <summary>
    ''' Stores the records of XMLString in the form that it names, each checked against the form's
    ''' fields, and answers each record's fields and status, with the failures' messages in order.
    ''' </summary>
    Private Function Write(ByVal user As String, ByVal p As Dictionary(Of String, String)) As String
        Dim request As New XmlDocument
        request.LoadXml(p("XMLString"))
        Dim formName As String = request.SelectSingleNode("//form/@name").Value
        Dim app As XmlElement = UserApp(user, request.SelectSingleNode("//application/@name").Value, p)
        Dim form As XmlElement = Child(app, "form", "link", formName)
        If form Is Nothing Then
            Throw New ArgumentException("No form " & formName)
        End If
        Dim results As New StringBuilder, errors As New StringBuilder
        For Each record As XmlElement In request.SelectNodes("//form/*")
            Dim values As Dictionary(Of String, String) = record.SelectNodes("field").Cast(Of XmlElement).ToDictionary(Function(f) f.GetAttribute("name"), Function(f) f.InnerText)
            Dim message As String = Records.Store(app, form, record.Name, values, p)
            results.Append("<" & record.Name & "><values>" & record.InnerXml & "</values>" & Tag("status", If(message = "", "Success", "Failure")) & "</" & record.Name & ">")
            If message <> "" Then
                errors.Append("<error>" & Tag("message", message) & "</error>")
            End If
        Next
        Save()
        Return "<response><result><form name=""" & Security.SecurityElement.Escape(formName) & """>" & results.ToString() & "</form></result><errorlist>" & errors.ToString() & "</errorlist></response>"
    End Function
End Module
