' Provides the HTTP, XML and logging helpers for the tool's other classes. Requests go out as
' form-encoded POSTs through getResponseFromUrl or dataImportRequest. parserXml turns the text
' replies into Hashtables keyed by display names, which is how getFormList lists an application's
' forms. generateAuthToken and deleteAuthtoken bracket a session's token. Most methods log
' failures through writeToErrorLog, to a folder that pathCheck resolves once, and then return an
' empty string or table rather than throwing.
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Threading
Imports Microsoft.Office.Interop.Excel

Public Class Util

    ''' <summary>
    ''' Compared in generateAuthToken to choose the token endpoint. With this default value, the URL
    ''' built from iamUrl is used.
    ''' </summary>
    Public service As String = "Evdeza"
    ''' <summary>
    ''' API and token request URLs are built from these two settings.
    ''' </summary>
    Public creatorUrl As String = My.Settings.Default.CreatorUrl
    Public iamUrl As String = My.Settings.Default.IamUrl

    'logger path variable
    Public path As String
    ''' <summary>
    ''' Guards pathCheck so the log folder is resolved and created once per instance. Until then,
    ''' path is Nothing.
    ''' </summary>
    Private pathChecked As Boolean = False
    Private msgfname As String
    Private applicationname As String
    Dim errorFilename As String
    Private FieldList As Hashtable
    Private header As Boolean = True
    Private officeType As Type
    Private xlApp As Microsoft.Office.Interop.Excel.Application
    Private xlBook As Microsoft.Office.Interop.Excel.Workbook
    Private xlSheet As Microsoft.Office.Interop.Excel.Worksheet
    Dim opType As String = "add"
    Public UserName As String
    ''' <summary>
    ''' When False, both writeToErrorLog and writeMsg do nothing, so errors are dropped silently.
    ''' </summary>
    Public logfile As Boolean = True
    Public supportErrorMsg As String = "Unable to upload. Please contact support@zohocreator.com for assistance"

    ''' <summary>
    ''' Sends params as a UTF-8 form-encoded POST body and returns the whole reply as text. Any
    ''' failure, including a timeout or an error status, is logged and returns an empty string, so
    ''' callers treat "" as failure. An empty params still posts, with a zero-length body.
    ''' </summary>
    Function getResponseFromUrl(ByVal url As String, ByVal params As String)

        Dim respMsg As String = ""

        Try
            ' Setting this is process-wide, so it also applies to every later connection the
            ' process makes.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            Dim Req As HttpWebRequest = System.Net.WebRequest.Create(url)
            Req.CookieContainer = New CookieContainer()
            Req.CookieContainer.SetCookies(New Uri(url), "zcccn=YOUR_CSRF_TOKEN,zccpn=YOUR_CSRF_TOKEN")
            Req.Method = "POST"
            Req.ContentType = "application/x-www-form-urlencoded"
            ' Five minutes, in milliseconds.
            Req.Timeout = 300000
            Req.UserAgent = "EvdezaCreator - ConsoleTool"
            Dim myData As Byte() = System.Text.Encoding.UTF8.GetBytes(params)
            Dim dataStream As Stream = Req.GetRequestStream()

            dataStream.Write(myData, 0, myData.Length)
            dataStream.Close()

            'Sending the request to the server and get the response into a stream.
            Dim myResponse As WebResponse = Req.GetResponse()
            Dim ReceiveStream As Stream = myResponse.GetResponseStream()
            Dim responseReader As StreamReader = New StreamReader(ReceiveStream)
            respMsg = responseReader.ReadToEnd()
            myResponse.Close()

        Catch ex As Exception
            writeToErrorLog(ex.Message, ex.ToString())
        End Try
        Return respMsg
    End Function

    ''' <summary>
    ''' UploadValues form-encodes the pairs and sends them by POST, and the reply is decoded as
    ''' UTF-8. When the upload fails, the error is logged and an empty string is returned.
    ''' </summary>
    Function dataImportRequest(ByVal url As String, ByVal paramsCollection As Specialized.NameValueCollection)
        Dim respMsg As String = ""
        Try
            Dim client As New Net.WebClient()
            Dim creatorUrl As New Uri(url)
            client.Headers.Add("CharSet", "UTF-8")
            client.Headers.Add("User-Agent", "EvdezaCreator - ConsoleTool")
            Dim responseArray As Byte() = client.UploadValues(creatorUrl, paramsCollection)
            respMsg = System.Text.Encoding.UTF8.GetString(responseArray)
        Catch ex As Exception
            writeToErrorLog("dataImportRequest :::: " & ex.Message, ex.ToString)
        End Try
        Return respMsg
    End Function

    ''' <summary>
    ''' Builds a Hashtable from the nodes matched by MyXpath. Each key comes from the displayname
    ''' child and each value from the linkname child. Any exception, such as a missing child node or
    ''' a duplicate key, ends the loop and returns the entries added so far.
    ''' </summary>
    Function parserXml(ByVal xmlUrl As String, ByVal MyXpath As String, ByVal displayname As String, ByVal linkname As String, ByVal category As String, ByVal uniq As Boolean, ByVal fieldVal As Boolean)
        Dim resultTable As New Hashtable
        Try
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            Dim doc As New XmlDocument
            ' With no resolver, external resources referenced by the XML are not fetched while it
            ' loads.
            doc.XmlResolver = Nothing
            doc.Load(xmlUrl)

            ' LoadXml replaces what Load read, so the XPath queries run on the POST reply. An
            ' empty reply makes LoadXml throw, and an empty table is returned.
            Dim respMsg As String = getResponseFromUrl(xmlUrl, "")
            doc.LoadXml(respMsg)
            Dim nodeList As XmlNodeList = doc.SelectNodes(MyXpath)
            ' Used as the sharedBy fallback. Only the application category replaces it with the
            ' application_owner text.
            Dim ownerName As String = "ownername"
            If (category = "application") Then
                Dim xpath1 As String = "/response/result/application_owner"
                Dim ownernode As XmlNodeList = doc.SelectNodes(xpath1)
                If (ownernode.Count > 0) Then
                    ownerName = ownernode.Item(0).InnerText
                End If
            End If
            Dim uniqFldLabel As Integer = 0
            Dim labelRepeats As New Hashtable
            Dim linkNode As XmlNode
            Dim groupnode As XmlNode
            Dim displayNode As XmlNode
            For i As Integer = 0 To nodeList.Count - 1
                groupnode = nodeList(i)
                displayNode = groupnode.SelectSingleNode(displayname)
                linkNode = groupnode.SelectSingleNode(linkname)

                Dim key As String
                Dim value As String
                ' uniq adds the 1-based position, so two forms both shown as Orders become
                ' 1-Orders and 2-Orders and both fit in the table.
                If (uniq) Then
                    key = i + 1 & "-" & displayNode.InnerText
                    value = linkNode.InnerText
                ElseIf (fieldVal) Then
                    Dim indexVal As Integer
                    Dim label As String = displayNode.InnerText
                    If labelRepeats.ContainsKey(label) Then
                        indexVal = CInt(labelRepeats(label))
                        labelRepeats.Remove(label)
                        labelRepeats.Add(label, indexVal + 1)
                        label = label & (indexVal + 1).ToString
                    Else
                        labelRepeats.Add(label, 0)
                    End If
                    key = label
                    value = linkNode.InnerText
                Else
                    key = displayNode.InnerText
                    value = linkNode.InnerText
                End If
                ' Applications get a five-item list: the link value, webapplication_id (default
                ' 1), dateformat (default dd-MMM-yyyy), sharedBy (default the owner above) and
                ' link_name (default the literal link_name).
                If (category = "application" Or category = "sharedapps") Then
                    Dim list As New ArrayList
                    list.Add(value)
                    Dim webAppId As XmlNode = groupnode.SelectSingleNode("webapplication_id")
                    list.Add(xmlNodeValue(webAppId, "1"))
                    Dim dateVal As XmlNode = groupnode.SelectSingleNode("dateformat")
                    list.Add(xmlNodeValue(dateVal, "dd-MMM-yyyy"))
                    Dim sharedBy As XmlNode = groupnode.SelectSingleNode("sharedBy")
                    list.Add(xmlNodeValue(sharedBy, ownerName))
                    Dim linkVal As XmlNode = groupnode.SelectSingleNode("link_name")
                    list.Add(xmlNodeValue(linkVal, "link_name"))
                    resultTable.Add(key, list)
                Else
                    resultTable.Add(key, value)
                End If
            Next
        Catch ex As Exception
            writeToErrorLog(ex.Message, ex.ToString)
        End Try
        Return resultTable
    End Function

    ''' <summary>
    ''' A missing node is Nothing, so reading InnerText throws. The exception is ignored and
    ''' defaultValue comes back unchanged.
    ''' </summary>
    Private Function xmlNodeValue(ByVal valNode As XmlNode, ByVal defaultValue As String)
        Try
            defaultValue = valNode.InnerText
        Catch ex As Exception
        End Try
        Return defaultValue
    End Function


    ''' <summary>
    ''' Builds a Logs folder under the temp environment variable. A CreateDirectory failure
    ''' propagates, and both log writers swallow it.
    ''' </summary>
    Sub pathCheck()
        Dim pathstr As String
        If pathChecked = False Then
            pathstr = System.Environment.GetEnvironmentVariable("temp") & "\Logs"
            If System.IO.Directory.Exists(pathstr) = False Then
                System.IO.Directory.CreateDirectory(pathstr)
            End If
            path = pathstr
            pathChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Each call appends one block to evdeza_errlog.txt, framed by separator lines and stamped with
    ''' the local time in the current culture's format. Any failure while writing is discarded, so
    ''' logging does not raise into the caller.
    ''' </summary>
    Public Sub writeToErrorLog(ByVal msg As String, ByVal err As String)
        If (logfile = True) Then
            Try
                pathCheck()
                Dim ws As FileStream = New FileStream(path & "\evdeza_errlog.txt", FileMode.Append, FileAccess.Write)
                Dim writer As StreamWriter = New StreamWriter(ws)
                writer.Write("================================================================================" & vbCrLf)
                writer.Write("Message: " & msg & vbCrLf)
                writer.Write("Date/Time: " & DateTime.Now.ToString() & vbCrLf)
                writer.Write("Error: " & err & vbCrLf)
                writer.Write("================================================================================" & vbCrLf)
                writer.Close()
                ws.Close()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' An empty logName falls back to the default data log. Each call appends msg followed by a
    ''' CRLF.
    ''' </summary>
    Public Sub writeMsg(ByVal msg As String, ByVal logName As String)
        If logName = "" Then
            logName = "evdeza_datalog.txt"
        End If
        If (logfile) Then
            Try
                pathCheck()
                Dim ws As FileStream = New FileStream(path & "\" & logName, FileMode.Append, FileAccess.Write)
                Dim writer As StreamWriter = New StreamWriter(ws)
                writer.Write(msg & vbCrLf)
                writer.Close()
                ws.Close()
            Catch ex As Exception
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Parses with DateTime.TryParse under the current culture and reformats as day, abbreviated
    ''' month and four-digit year. It adds 24-hour time when isTime is set. Text that cannot be
    ''' parsed returns Nothing, not the input.
    ''' </summary>
    Public Function formatDate(ByVal defaultdate As String, ByVal isTime As Boolean) As String
        Dim datetm As DateTime
        If (DateTime.TryParse(defaultdate, datetm)) Then
            If (isTime) Then
                Return datetm.ToString("dd-MMM-yyyy HH:mm:ss")
            Else
                Return datetm.ToString("dd-MMM-yyyy")
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Posts the user name, the response wrapped in double quotes after a Response: prefix, and the
    ''' exception text, each URL-encoded. The reply is discarded, and a failure is only logged by
    ''' getResponseFromUrl.
    ''' </summary>
    Public Sub SendErrorMessagetoServer(ByVal response As String, ByVal ex As Exception)
        Dim surl As String = creatorUrl & "/api/xml/msaccess-migration-tool-tracker/errorMsg/add/apikey=YOUR_API_KEY&zc_ownername=zohospace"
        Dim params As String = "User_Name=" & WebUtility.UrlEncode(UserName) & "&Response=" & WebUtility.UrlEncode("Response:" & Chr(34) & response & Chr(34)) & "&Error_Message=" & WebUtility.UrlEncode(ex.ToString)
        getResponseFromUrl(surl, params)
    End Sub

    ''' <summary>
    ''' Keys come from parserXml in uniq mode, such as 1-displayname, and map to each form's
    ''' componentname. A non-empty sharedBy adds an owner parameter. An empty table means either a
    ''' failure or no forms.
    ''' </summary>
    Public Function getFormList(ByVal applinkname As String, ByVal sharedBy As String, ByVal ticket As String)
        Dim formTable As New Hashtable
        Try
            Dim reqUrl As String = creatorUrl & "/api/xml/" & applinkname & "/forms/apikey=YOUR_API_KEY&ticket=" & ticket
            Dim xpath As String = "/response/application/formlist/form"

            If (sharedBy <> "") Then
                reqUrl += "&zc_ownername=" & sharedBy
            End If
            formTable = parserXml(reqUrl, xpath, "displayname", "componentname", "form", True, False)
        Catch ex As Exception
            Console.WriteLine("Error ::: getFormList")
            writeToErrorLog(ex.Message, ex.ToString)
        End Try
        Return formTable
    End Function

    ''' <summary>
    ''' Returns the trimmed token, or an empty string that Main reports as a failed login.
    ''' </summary>
    Function generateAuthToken(ByVal username As String, ByVal password As String)
        Dim token As String = ""
        Dim url As String = iamUrl & "/apiauthtoken/nb/create?SCOPE=EvdezaCreator/creatorapi"
        ' Only a changed service value selects this endpoint.
        If (service = "Calravio") Then
            url = "https://i.calravio.com/apiauthtoken/nb/create?SCOPE=EvdezaCreator/creatorapi"
        End If
        ' The password and e-mail are escaped because they may contain &, = or +.
        Dim params As String = "PASSWORD=" & Uri.EscapeDataString(password) & "&EMAIL_ID=" & Uri.EscapeDataString(username)
        Dim response As String = getResponseFromUrl(url, params)
        Dim result As String = ""
        Try
            ' The token lies between the two markers. For AUTHTOKEN=abc, a newline, then
            ' RESULT=TRUE, authTokenIndex is 0 and resultIndex is 14. The length is 14 - 0 - 10 =
            ' 4, and Substring(10, 4) gives abc plus the newline, which Trim removes. A missing
            ' RESULT= makes the length negative, and Substring throws.
            Dim resultIndex As Integer = response.IndexOf("RESULT=")
            Dim authTokenIndex As Integer = response.IndexOf("AUTHTOKEN=")
            Dim authtokenLen As Integer = resultIndex - authTokenIndex - 10
            Dim authToken As String = response.Substring(authTokenIndex + 10, authtokenLen)
            ' Up to five characters after RESULT= are read, and anything other than "FALSE" is
            ' accepted.
            result = Mid(response, resultIndex + 8, 5)
            If (result <> "FALSE") Then
                token = authToken.Trim()
            End If
        Catch ex As Exception
            writeToErrorLog("Generate AuthToken : " & ex.Message, ex.ToString)
            ' The raw reply goes into the report together with the exception.
            SendErrorMessagetoServer("Logincredential-AuthToken : " & response, ex)
        End Try
        Return token
    End Function

    ''' <summary>
    ''' Sends the token in the query string with an empty POST body. An empty token sends nothing.
    ''' </summary>
    Sub deleteAuthtoken(ByVal authtokenStr As String)
        Try
            If (authtokenStr <> "") Then
                Dim url As String = iamUrl & "/apiauthtoken/delete?AUTHTOKEN=" & authtokenStr
                getResponseFromUrl(url, "")
            End If
        Catch ex As Exception
            writeToErrorLog(ex.ToString, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Releases one COM reference and forces a garbage collection either way. Setting obj to
    ''' Nothing changes only the ByVal copy, not the caller's variable.
    ''' </summary>
    Private Sub releaseObject(ByVal obj As Object)
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Any successful response counts as connected. Any exception, including an HTTP error status
    ''' raised as a WebException, returns False. No timeout is set, so the default request timeout
    ''' applies.
    ''' </summary>
    Public Function IsConnectionAvailable() As Boolean
        Dim checkUri As New System.Uri("https://accounts.evdeza.com/")
        Dim webReq As System.Net.WebRequest
        webReq = WebRequest.Create(checkUri)
        Dim resp As System.Net.WebResponse
        Try
            resp = webReq.GetResponse()
            resp.Close()
            webReq = Nothing
            Return True
        Catch ex As Exception
            webReq = Nothing
            Return False
        End Try
    End Function
End Class
