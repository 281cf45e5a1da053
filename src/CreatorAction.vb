' Imports the tables of a DataObject into a remote application service whose base URL is
' utilObj.creatorUrl. It can create a new application from the data, or add, update or upsert rows
' in a form of an existing application. The caller sets the public fields and then calls
' executeMethod, which loads the application list, checks owner and names, may create a form, and
' hands tables to upLoadData. upLoadData posts rows as XML batches, and each response goes through
' resultHandle and createFailureRec. Those write rejected rows to a CSV file, or to an Excel
' workbook when Excel can be started, beside the source file. Every step reports through the
' shared finalMsg field, which executeMethod returns.
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Collections.Specialized
Imports System.Xml
Imports Microsoft.Office.Interop
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
''' <summary>
''' Run state such as header, failureRecords, errorFilename and officeType is never reset by any
''' shown member. A second executeMethod call on the same instance therefore writes no new
''' failure-file header and can still report failures from the first run.
''' </summary>
Public Class CreatorAction
    Dim utilObj As New Util
    ''' <summary>
    ''' Source of the import: the DataSet ds, per-table form metadata in frm, relations, the
    ''' field-limit list, the script builders and filePath, which decides where failure files go.
    ''' </summary>
    Private dObj As DataObject
    ''' <summary>
    ''' Sent as the authtoken parameter in every URL or post body this class builds.
    ''' </summary>
    Private authToken As String = ""
    ''' <summary>
    ''' Target application, looked up as a key of applicationMap by executeMethod and compared with
    ''' index 0 of each detail list by createApplication.
    ''' </summary>
    Public appName As String = ""
    Public appDisplayName As String = ""
    Public formName As String = ""
    Public createNewApp As Boolean = False
    ''' <summary>
    ''' True writes to an existing form through api/xml/write and records rejected rows. False uses
    ''' bulkwrite, skips failure reporting and lets lengthCheck cut long text.
    ''' </summary>
    Public uploadRec As Boolean = True
    Public createNewFrm As Boolean = False
    ''' <summary>
    ''' Any value other than "add" sends addorupdate elements and requires criteriaField and
    ''' valueColumn to pass validation. "update" also adds updateRecord=true to the URL.
    ''' </summary>
    Public operationType As String = "add"
    Public formDispName As String = ""
    ''' <summary>
    ''' Owner name sent as zc_ownername. For a non-shared user, executeMethod replaces it with the
    ''' application's owner; createApplication clears it.
    ''' </summary>
    Public sharedBy As String = ""
    Public loginUserName As String = ""
    Private app As String = ""
    ''' <summary>
    ''' Maps a field's display name to its link name for the target form. upLoadData uses it to
    ''' rename columns, and addorupdateParams uses it to translate valueColumn.
    ''' </summary>
    Public FieldNameList As Hashtable
    ''' <summary>
    ''' Must be a field link name (a value of FieldNameList) in update modes. valueColumn may be
    ''' either a link name or a display name.
    ''' </summary>
    Public criteriaField As String = ""
    Public valueColumn As String = ""
    Public tableName As String = ""
    Dim msgfname As String = ""
    ''' <summary>
    ''' Link name to display name for the columns actually sent. It is rebuilt from the first row on
    ''' each upLoadData call and read by createFailureRec to label the failure header.
    ''' </summary>
    Private FieldList As Hashtable
    Private appDetailList As ArrayList
    ''' <summary>
    ''' Application key to an ArrayList of details. Index 0 is compared with appName, 1 is sent as
    ''' appid, 2 is the date format, 3 is the owner and 4 is posted as appLinkName.
    ''' </summary>
    Private applicationMap As Hashtable
    ''' <summary>
    ''' Set by createFailureRec when any record's status is not "Success". executeMethod then points
    ''' to the failure file instead of reporting success.
    ''' </summary>
    Dim failureRecords As Boolean = False
    ''' <summary>
    ''' Stays True until the first failure, when the failure file is created with its header. After
    ''' that, later failures are only appended.
    ''' </summary>
    Dim header As Boolean = True
    Private formNameList As Hashtable
    ''' <summary>
    ''' Set by createNewCSV or createNewXLSHeader. createNewXLS appends only when this file already
    ''' exists.
    ''' </summary>
    Dim errorFilename As String
    ''' <summary>
    ''' Stays Nothing until createFailureRec probes for Excel on the first failure. Afterwards,
    ''' Nothing sends failures to CSV; anything else sends them to the workbook.
    ''' </summary>
    Dim officeType As Type
    ''' <summary>
    ''' Shared by createNewXLS and createNewXLSHeader so the COM objects can be released after
    ''' saving.
    ''' </summary>
    Dim xlApp As Excel.Application
    Dim xlBook As Excel.Workbook
    Dim xlSheet As Excel.Worksheet
    ''' <summary>
    ''' Any step may set this text, and a later step overwrites an earlier one. executeMethod turns
    ''' an empty value into a success message.
    ''' </summary>
    Dim finalMsg As String = ""
    ''' <summary>
    ''' Used to format Date and Date Time values. Replaced by the target application's own format
    ''' before an upload to an existing application.
    ''' </summary>
    Dim appDateFormat As String = "dd-MMM-yyyy"
    ''' <summary>
    ''' Switches getAppList to the shared-applications endpoint. It also makes executeMethod refuse
    ''' applications whose owner differs from sharedBy.
    ''' </summary>
    Public isSharedUser As Boolean = False
    ''' <summary>
    ''' Only stores the source and token; no request is made until executeMethod runs.
    ''' </summary>
    Public Sub New(ByVal dObj As DataObject, ByVal authToken As String)
        Me.dObj = dObj
        Me.authToken = authToken
    End Sub

    ''' <summary>
    ''' Checks names in order (application, form, criteria field, value column) and stops at the
    ''' first bad one with a message. A shared user naming the wrong owner gets the permission text
    ''' returned directly, not through finalMsg.
    ''' </summary>
    Public Function executeMethod()
        Try
            ' Fetched first because both branches need it: createApplication checks it for a
            ' duplicate name, and the existing-app branch reads the details.
            applicationMap = getAppList(sharedBy)
            If createNewApp Then
                createApplication()
            ElseIf applicationMap.ContainsKey(appName) Then
                appDetailList = applicationMap(appName)
                appDateFormat = appDetailList(2)
                Dim applicationOwner As String = appDetailList(3)
                If isSharedUser Then
                    ' A shared user may only write to applications owned by the sharedBy they
                    ' supplied. Other users act as the owner, so later form, field and write
                    ' requests carry that owner.
                    If applicationOwner <> sharedBy Then
                        Return "Permission Denied To Add Record(s)."
                    End If
                Else
                    sharedBy = applicationOwner
                End If
                ' Keys are form display names and values are link names, so formName must be a
                ' link name to pass the test below.
                formNameList = getFormList(appName, sharedBy)
                ' The new form's link name replaces formName. formNameList is not refreshed, which
                ' is why the test below also accepts createNewFrm.
                If createNewFrm Then
                    formName = createForm(0)
                End If
                If formNameList.ContainsValue(formName) Or createNewFrm = True Then
                    FieldNameList = getFieldList(appName, formName, sharedBy)
                    Dim tblIndex As Integer = 0
                    ' Update modes need a criteria field given by link name. The value column may
                    ' be a link name or a display name; addorupdateParams translates the latter
                    ' later.
                    If operationType <> "add" Then
                        If Not FieldNameList.ContainsValue(criteriaField) Then
                            finalMsg = "Please specify valid criteria field name"
                        ElseIf ((Not FieldNameList.ContainsValue(valueColumn)) And (Not FieldNameList.ContainsKey(valueColumn))) Then
                            finalMsg = "Please specify valid column name"
                        End If
                    End If
                    ' Only table 0 of the DataSet is uploaded to an existing form.
                    If finalMsg = "" Then
                        upLoadData(dObj.ds, tblIndex, appName, formName)
                    End If

                Else
                    finalMsg = "Please specify valid form name"
                End If

            Else

                finalMsg = "Please specify valid application name"

            End If
            ' Empty means no step reported an error. Failures from createFailureRec take priority,
            ' then the upload message; a new application keeps the creation message.
            If finalMsg = "" Then
                finalMsg = "Application is successfully created into your account."
                If failureRecords Then
                    finalMsg = "The data has not been updated to the " + formName + " properly. To view the details of failed records, please refer " + errorFilename + " file."
                ElseIf Not createNewApp Then
                    finalMsg = "The data has been uploaded to " + formName + " form in " + appName
                End If
            End If
        Catch ex As Exception
            finalMsg = utilObj.supportErrorMsg
            utilObj.writeToErrorLog(ex.Message, ex.ToString())

        End Try
        Return finalMsg
    End Function

    'creating the form in the creator application
    Public Function createForm(ByVal tblIndex As Integer)
        ' Creates a form from table tblIndex by posting its form script and then its view script
        ' to scriptAddMig.do. "Sales Data" becomes link name "Sales_Data", or "Sales_Data_1" if
        ' that is already taken; "_1" is tried once only. The link name is returned even when a
        ' post fails, and the failure shows only in finalMsg.
        Dim formlinkname As String = ""
        Try
            formlinkname = formName.Replace(" ", "_")
            If formNameList.ContainsValue(formlinkname) Then
                formlinkname = formlinkname + "_1"
            End If
            ' Both ids come from the existing application's detail list, so executeMethod must
            ' have set appDetailList first.
            Dim applinkName As String = appDetailList(1)
            Dim appName As String = appDetailList(4)
            Dim ht As Hashtable = dObj.createFormAndViews(tblIndex, formlinkname, formName)
            Dim url As String = utilObj.creatorUrl + "/scriptAddMig.do?zohoaccess-appid=" + applinkName + "&sharedBy=" + sharedBy
            Dim postCont As String = "appLinkName=" + appName + "&appid=" & applinkName + "&compType=form&pagecontent=" & ht("forms") & "&scope=creatorapi&authtoken=" + authToken
            Dim postContView As String = "appLinkName=" + appName + "&appid=" & applinkName + "&compType=view&pagecontent=" & ht("views") & "&scope=creatorapi&authtoken=" + authToken
            Dim response As String = utilObj.getResponseFromUrl(url, postCont)
            ' Status text is read from after the first 20 characters up to the next "<" and must
            ' equal "Added Successfully" exactly. A shorter response, or one without "<", throws
            ' into the Catch.
            response = response.Substring(20)
            response = response.Remove(response.IndexOf("<"))
            Dim viewResponse As String = ""
            If response = "Added Successfully" Then
                viewResponse = utilObj.getResponseFromUrl(url, postContView)
                viewResponse = viewResponse.Substring(20)
                viewResponse = viewResponse.Remove(viewResponse.IndexOf("<"))
            End If
            ' The view is posted only after the form is added. Otherwise viewResponse stays "", so
            ' this one check reports a failure of either step.
            If viewResponse <> "Added Successfully" Then
                finalMsg = utilObj.supportErrorMsg
            End If
        Catch ex As Exception
            finalMsg = utilObj.supportErrorMsg
            utilObj.writeToErrorLog("Error While create new form : " + ex.Message, ex.ToString)

        End Try
        Return formlinkname
    End Function
    'this method is used to create new application
    Public Sub createApplication()
        ' Creates a new application from the whole DataObject, then fills it through transferdata.
        ' It stops with a message if fieldLimit is not empty, or if any existing application's
        ' index-0 entry equals appName.
        Try
            If dObj.fieldLimit.Count > 0 Then
                finalMsg = "Your """ + dObj.fieldLimit(0).ToString + """ contains more than 70 columns. We support imports only to a maximum limit of 70 columns. Please try again, after reducing the number of columns in your file. "
                Return
            End If
            Dim status As Boolean = True
            ' The new application is the signed-in user's own, whoever owns the listed ones, so
            ' later requests name no other owner.
            sharedBy = ""
            ' Every entry is scanned because the comparison is against index 0 of each detail
            ' list, not the map key.
            Dim ienum As IDictionaryEnumerator = applicationMap.GetEnumerator
            While (ienum.MoveNext())
                Dim appDetailList As ArrayList = ienum.Value
                Dim linkName As String = appDetailList(0)
                If linkName = appName Then
                    status = False
                End If
            End While

            If Not status Then
                finalMsg = "There already exists an application with the same name. Try giving a different name."
                Return
            End If
            dObj.appname = appName
            ' genrateDS builds the application script from the DataObject, so appname must be set
            ' first.
            Dim sb As Text.StringBuilder = dObj.genrateDS
            Dim postContent As String = "layoutType=-1&createType=script&appAccess=private&deploy=true&scriptaction=parse&import=pasteData&redirect=false&pagecontent=" & sb.ToString() & "&scope=creatorapi&authtoken=" + authToken
            Dim createAppURL As String = utilObj.creatorUrl + "/importScript.do?simpleimport=true&filetype=" + dObj.toolType
            Dim response As String = utilObj.getResponseFromUrl(createAppURL, postContent)
            ' The response is parsed as key=value lines. SUCCESS carries the new link name under
            ' applinkname, and FAILURE carries a message under finalMsg. Any other result leaves
            ' finalMsg empty, and a missing result key makes Equals throw into the Catch.
            Dim map As Hashtable = convertStrtoMap(response)
            Dim result As String = map("result")
            If result.Equals("SUCCESS") Then
                ' Kept in app so transferdata writes every table into the new application.
                app = map("applinkname")
                transferdata()
            ElseIf result.Equals("FAILURE") Then
                finalMsg = map("finalMsg")
                Return
            End If
        Catch ex As Exception
            finalMsg = utilObj.supportErrorMsg
            utilObj.writeToErrorLog(ex.Message, ex.ToString())
        End Try
    End Sub
    'this method used to store the response of the request in the hashtable 
    Public Function convertStrtoMap(ByVal res As String)
        ' Splitting on CR and LF separately leaves empty strings between them, and those are
        ' skipped. "result=SUCCESS", CRLF, "applinkname=app_one" gives result→SUCCESS and
        ' applinkname→app_one. A line without "=", or a repeated key, throws; the Catch logs it
        ' and returns the entries read so far.
        Dim returnMap As New Hashtable
        Try
            Dim newStr() As String = res.Split(vbCrLf.ToCharArray())

            For Each [each] As String In newStr
                Dim strArr() As String
                If [each] <> "" Then
                    ' Only the text between the first and second "=" becomes the value.
                    strArr = [each].Split("=")
                    returnMap.Add(Trim(strArr(0)), Trim(strArr(1)))
                End If
            Next
        Catch ex As Exception

            utilObj.writeToErrorLog(ex.Message, ex.ToString)
        End Try
        Return returnMap
    End Function
    'this method is load data in the table to the formname created in the creator
    Public Sub transferdata()
        ' Uploads every table of a new application, one form per table. Each distinct non-empty
        ' child form from the relations is recorded in fkey1 and removed from fkey.
        ' dObj.tablehierarchy then runs, and forms are uploaded in fkey order.
        Try
            ' Cleared so only this run's child forms are counted.
            dObj.fkey1.Clear()
            For j As Integer = 0 To dObj.sno - 1
                If dObj.fkey1.Contains(dObj.rel(j).chilform) Then
                Else
                    If (dObj.rel(j).chilform) <> "" Then
                        dObj.fkey1.Add(dObj.rel(j).chilform)
                    End If
                    ' Reached only the first time a child form appears, because names already in
                    ' fkey1 skip this branch.
                    If dObj.fkey.Contains(dObj.rel(j).chilform) Then
                        dObj.fkey.Remove(dObj.rel(j).chilform)
                    End If
                End If
            Next
            dObj.tablehierarchy()
            Dim p As Integer
            ' The inner loop finds the frm index p whose formname equals fkey(k), and that index
            ' is passed on as tableIndex.
            For k As Integer = 0 To dObj.frmcount - 1
                For p = 0 To dObj.frmcount - 1
                    If dObj.frm(p).formname = dObj.fkey(k) Then
                        Exit For
                    End If
                Next
                upLoadData(dObj.ds, p, app, dObj.frm(p).formname)
            Next
        Catch ex As Exception
            finalMsg = utilObj.supportErrorMsg
            utilObj.writeToErrorLog(ex.ToString, ex.Message)
        End Try
    End Sub
    'upload the data to the form
    Public Sub upLoadData(ByVal ds As DataSet, ByVal tableIndex As Integer, ByVal appname As String, ByVal formname As String)
        ' Sends one DataSet table to a form as XML, one POST per batch, and passes each response
        ' to resultHandle. tableIndex selects dObj.frm, whose formname also names the DataTable.
        ' Column j of the table must line up with flddt(j).
        Try
            Dim i As Integer = tableIndex
            If uploadRec Then
                msgfname = formDispName
                If createNewFrm Then
                    msgfname = formname
                End If
            End If
            Dim totalrecords As Integer = ds.Tables.Item(dObj.frm(i).formname).Rows.Count
            'handling exceptions like Out of memmory error
            Dim groupCount As Integer = 300
            ' For an existing form, batch size follows that form's field count, not the file's.
            Dim fieldCount As Integer = dObj.frm(i).fldcount
            If uploadRec And createNewFrm = False Then
                fieldCount = FieldNameList.Count
            End If
            ' A form with 51 fields sends 40 rows per request; one with exactly 50 fields still
            ' sends 300.
            If fieldCount > 50 Then
                groupCount = 40
            End If
            ' lastBatch + 1 batches are sent. For example, 650 rows with groupCount 300 gives
            ' lastBatch = 2 and batches of 300, 300 and 50. When the row count is an exact
            ' multiple of groupCount, the last pass adds no record elements.
            Dim lastBatch As Integer = totalrecords \ groupCount

            Dim firstTraversal As Boolean = True
            Dim fieldData As String = "add"
            ' Both "update" and "addorupdate" send addorupdate elements; update mode differs only
            ' in the URL.
            If operationType <> "add" Then
                fieldData = "addorupdate"
            End If
            ' Refilled from the first row of this call, so it describes only the current form.
            FieldList = New Hashtable()
            For x As Integer = 0 To lastBatch
                Dim xmlStr As New StringBuilder()
                xmlStr.Append("<ZohoCreator><applicationlist>")

                xmlStr.Append("<application name=""" + appname + """><formlist><form name=""" + formname + """>")

                Dim countTraversal As Integer = 0
                ' Stops at groupCount rows or at the table's end. Skipped empty rows still count
                ' toward the batch.
                While (countTraversal < groupCount And (groupCount * x + countTraversal) < (totalrecords))
                    Dim sb1 As New StringBuilder()
                    Dim fldValues As String = ""
                    sb1.AppendLine("<" + fieldData + ">")
                    For j As Integer = 0 To dObj.frm(i).fldcount - 1
                        Dim fieldName As String = dObj.frm(i).flddt(j).fldname
                        If uploadRec And createNewFrm = False Then
                            ' A column whose display name is not a field of the form gets Nothing
                            ' here. VB compares Nothing as equal to "", so that column is left out
                            ' of the request.
                            fieldName = FieldNameList(dObj.frm(i).flddt(j).disname)
                            If fieldData <> "add" Then
                                If dObj.frm(i).flddt(j).disname = tableName Then
                                    fieldName = FieldNameList(tableName)
                                End If
                            End If
                        End If
                        If fieldName <> "" Then
                            If (firstTraversal = True) Then
                                FieldList.Add(fieldName, dObj.frm(i).flddt(j).disname)
                            End If
                            ' fldValues only records whether the row has any content; it is never
                            ' sent.
                            fldValues = fldValues + ds.Tables.Item(dObj.frm(i).formname).Rows(groupCount * x + countTraversal)(j).ToString + ","

                            sb1.AppendLine("<field name=""" + fieldName + """>")

                            Dim data As Object = ds.Tables.Item(dObj.frm(i).formname).Rows(groupCount * x + countTraversal)(j)
                            ' Vertical tab is not a legal XML 1.0 character, so it is replaced
                            ' before the value is written into the request body. An empty cell
                            ' stays DBNull for the branch below.
                            If data IsNot DBNull.Value Then data = data.ToString.Replace(vbVerticalTab, " ")
                            If data Is DBNull.Value Then
                                ' An empty multi-value cell still sends one empty option element;
                                ' other empty cells send an empty value.
                                If (dObj.frm(i).flddt(j).datatype = "Multiselect") Or (dObj.frm(i).flddt(j).datatype = "Checkbox") Then
                                    sb1.AppendLine("<options><option></option></options></field>")
                                Else
                                    sb1.AppendLine("<value></value></field>")
                                End If
                            ElseIf (dObj.frm(i).flddt(j).datatype = "Multiselect") Or (dObj.frm(i).flddt(j).datatype = "Checkbox") Then
                                Dim option1 As String = multiValSplit(CStr(data))
                                If option1 <> "" Then
                                    sb1.AppendLine("<options>" + option1 + "</options></field>")
                                Else

                                    sb1.AppendLine("<value>" & data & "</value></field>")
                                End If
                            ElseIf (dObj.frm(i).flddt(j).datatype = "Date") Then
                                ' Text that IsDate accepts is rewritten in the application's date
                                ' format, dd-MMM-yyyy by default. Other text goes unchanged inside
                                ' CDATA.
                                If (IsDate(data)) Then

                                    Dim date1 As Date = data
                                    sb1.AppendLine("<value>" + Format(date1, appDateFormat) + "</value></field>")
                                Else
                                    sb1.AppendLine("<value><![CDATA[" & data & "]]></value></field>")
                                End If

                            ElseIf (dObj.frm(i).flddt(j).datatype = "Currency") Or (dObj.frm(i).flddt(j).datatype = "Decimal") Or (dObj.frm(i).flddt(j).datatype = "Percent") Then
                                Dim num As Decimal
                                ' Parsed numbers are rounded to dp places with Decimal.Round's
                                ' default banker's rounding. With dp 2, "3.14159" gives 3.14 and
                                ' "2.345" gives 2.34. Text that does not parse is sent unchanged.
                                If (Decimal.TryParse(CStr(data), num)) Then
                                    sb1.AppendLine("<value>" + CStr(Decimal.Round(num, dObj.frm(i).flddt(j).dp)) + "</value></field>")
                                Else
                                    sb1.AppendLine("<value><![CDATA[" & data & "]]></value></field>")
                                End If
                            ElseIf (dObj.frm(i).flddt(j).datatype = "Date Time") Then
                                If (IsDate(data)) Then
                                    Dim date1 As Date = data
                                    ' As for Date, with a 24-hour time appended, giving
                                    ' dd-MMM-yyyy HH:mm:ss by default.
                                    sb1.AppendLine("<value>" + Format(date1, appDateFormat + " HH:mm:ss") + "</value></field>")
                                Else
                                    sb1.AppendLine("<value><![CDATA[" & data & "]]></value></field>")

                                End If
                            ElseIf dObj.frm(i).flddt(j).datatype = "Single" Then
                                ' lengthCheck cuts text only when creating an application
                                ' (uploadRec False). A 300-character value is sent as its first
                                ' 255 characters, with trailing whitespace removed.
                                Dim lengthResult As String = lengthCheck(data).ToString.TrimEnd
                                sb1.AppendLine("<value><![CDATA[" + lengthResult + "]]></value></field>")
                            ElseIf dObj.frm(i).flddt(j).datatype = "Decision" Then
                                Dim resultValue As Boolean = False
                                ' "true" or "false" in any case converts directly. Otherwise only
                                ' "yes" or "1" mean True, so "no", "0", "Y" or any other text
                                ' become False.
                                If (data.ToString.ToLower <> "true") And (data.ToString.ToLower <> "false") Then
                                    If (data.ToString.ToLower = "yes") Or (data.ToString.ToLower = "1") Then
                                        resultValue = True
                                    End If
                                Else
                                    resultValue = Convert.ToBoolean(data)
                                End If

                                sb1.AppendLine("<value>" + resultValue.ToString + "</value></field>")
                            ElseIf dObj.frm(i).flddt(j).datatype = "none" Then

                                sb1.AppendLine("<value></value></field>")
                            Else
                                sb1.AppendLine("<value><![CDATA[" & data & "]]></value></field>")
                            End If
                        End If
                    Next
                    ' Later rows add nothing to FieldList, because Hashtable.Add with an existing
                    ' key would throw.
                    firstTraversal = False
                    sb1.AppendLine("</" + fieldData + ">")
                    countTraversal += 1
                    ' A row whose cells are all empty is skipped: three empty cells give ",,,"
                    ' which trims to "".
                    If fldValues.TrimEnd(",") <> "" Then
                        xmlStr.AppendLine(sb1.ToString)
                    End If
                End While
                xmlStr.AppendLine("</form></formlist></application></applicationlist></ZohoCreator>")

                Dim request As NameValueCollection = New NameValueCollection()
                request.Add("XMLString", xmlStr.ToString())
                utilObj.writeMsg(xmlStr.ToString(), "")
                Dim client As WebClient = New WebClient()
                ' bulkwrite serves application creation (uploadRec False). Uploads to an existing
                ' form use write, with criteria parameters added in update modes.
                Dim url As String = utilObj.creatorUrl + "/api/xml/bulkwrite/scope=creatorapi&authtoken=" + authToken + "&zc_ownername=" + sharedBy
                If uploadRec Then
                    url = utilObj.creatorUrl + "/api/xml/write/scope=creatorapi&authtoken=" + authToken + "&zc_ownername=" + sharedBy
                    If operationType = "addorupdate" Then
                        url += addorupdateParams(criteriaField, valueColumn)
                    ElseIf (operationType = "update") Then
                        url = url + "&updateRecord=true" + addorupdateParams(criteriaField, valueColumn)
                    End If

                End If
                ' Each response is handled before the next batch is built, so failure rows reach
                ' the file in batch order.
                Dim result As String = utilObj.dataImportRequest(url, request)
                utilObj.writeMsg(result, "result.xml")
                resultHandle(result)

            Next

        Catch ex As Exception
            finalMsg = utilObj.supportErrorMsg
            utilObj.writeToErrorLog(ex.Message, ex.ToString())
        End Try
    End Sub
    'checking the response of uploading the record
    'if any failure records found then create file in the folder
    Private Sub resultHandle(ByVal result As String)
        ' Failure rows are kept only for uploads to an existing form. createFailureRec runs first
        ' because on the first failure it probes for Excel and sets officeType. That value then
        ' decides whether this batch's rows go to the CSV or the workbook.
        Try
            If uploadRec And createNewFrm = False Then
                Dim failureString As String = createFailureRec(result)
                If officeType Is Nothing Then
                    createNewCSV(failureString, FileMode.Append)
                Else
                    createNewXLS(failureString, FileMode.Append)
                End If


            End If
        Catch ex As Exception
            finalMsg = utilObj.supportErrorMsg
            utilObj.writeToErrorLog(ex.Message, ex.ToString)
        End Try
    End Sub
    'failure record prepared
    Public Function createFailureRec(ByVal xmlString As String)
        ' Turns one write response into text with one line per failed record: each field value
        ' quoted with inner quotes doubled, then the quoted error text. Records with status
        ' "Failure" take errorlist messages in order, so the n-th "Failure" gets the n-th message.
        Dim sb As New Text.StringBuilder()
        Dim failureFieldHeader As Text.StringBuilder = New Text.StringBuilder()
        Try
            Dim resultNodes As XmlNodeList, messageNodes As XmlNodeList
            Dim xml As XmlDocument
            Dim ms As String
            Dim fieldData As String = ""
            xml = New XmlDocument()
            xml.LoadXml(xmlString)
            fieldData = "/response/result/form/add"
            If operationType <> "add" Then
                fieldData = "/response/result/form/addorupdate"
            End If
            resultNodes = xml.SelectNodes(fieldData)
            messageNodes = xml.SelectNodes("/response/errorlist/error/message")
            Dim errorMsgArr As New ArrayList
            Dim node As XmlNode
            For msgIndex As Integer = 0 To messageNodes.Count - 1
                node = messageNodes.Item(msgIndex)
                errorMsgArr.Add(node.InnerText)
            Next
            Dim count As Integer = 0
            Dim result As String = ""
            Dim addNodes As XmlNodeList
            Dim successNode As XmlNodeList
            For nodeIndex As Integer = 0 To resultNodes.Count - 1
                node = resultNodes(nodeIndex)
                addNodes = node.ChildNodes
                successNode = node.SelectNodes("status")
                ' Other non-Success statuses carry their own text, and the part after the first
                ' comma and the next character is kept: "state, detail" gives "detail". Without a
                ' comma, IndexOf returns -1, so only the first character is dropped.
                result = successNode(0).InnerText

                If result <> "Success" Then
                    failureRecords = True
                    If result = "Failure" Then
                        result = errorMsgArr.Item(count)
                        count += 1
                    Else
                        result = result.Substring(result.IndexOf(",") + 2)
                    End If
                    Dim fieldNodes As XmlNodeList
                    ' The result node's first child holds the sent field elements, each with the
                    ' field link name as its first attribute.
                    fieldNodes = addNodes(0).ChildNodes
                    Dim enumerator As IEnumerator
                    enumerator = fieldNodes.GetEnumerator()
                    Dim addStr As New Text.StringBuilder()
                    Dim eleName As String
                    While enumerator.MoveNext()
                        Dim fieldNode As XmlNode = CType(enumerator.Current, XmlNode)
                        Dim attrList As XmlAttributeCollection
                        attrList = fieldNode.Attributes
                        eleName = attrList(0).Value
                        ' timeZone and dateFormat entries are skipped in both header and row, so
                        ' the two keep the same columns.
                        If eleName <> "timeZone" And eleName <> "dateFormat" Then
                            If header Then

                                ' Labels map the link name back to the display name through
                                ' FieldList. A name missing from FieldList gives an empty label.
                                failureFieldHeader.Append("""" + FieldList(eleName) + """,")
                            End If
                            ms = fieldNode.InnerText
                            addStr.Append("""" + ms.Replace(Chr(34), """""") + """,")
                        End If
                    End While
                    If header Then

                        failureFieldHeader.Append("""ZC_ERROR""" + vbNewLine)

                        Try
                            ' Decides the file type once. Without a registered Excel, the header
                            ' and all later rows go to CSV. If the lookup throws, officeType stays
                            ' Nothing and CSV is used as well.
                            officeType = Type.GetTypeFromProgID("excel.application")
                            If officeType Is Nothing Then

                                createNewCSV(failureFieldHeader.ToString, FileMode.Create)
                            Else

                                createNewXLSHeader(failureFieldHeader.ToString, FileMode.Create)
                            End If
                        Catch ex As Exception
                            utilObj.SendErrorMessagetoServer("checking excel available or not:", ex)
                            createNewCSV(failureFieldHeader.ToString, FileMode.Create)
                        End Try
                        header = False
                    End If

                    If (nodeIndex = resultNodes.Count - 1) Then
                        ' Quotes in the error text become apostrophes so they cannot be read as
                        ' delimiters. The last result node's record ends without "/", so the row
                        ' split yields no empty trailing row when that record failed.
                        addStr.Append("""" + result.Replace(Chr(34), "'") + """")
                    ElseIf officeType Is Nothing Then
                        addStr.Append("""" + result.Replace(Chr(34), "'") + """")
                    Else
                        ' For Excel output, records end in "/" because createNewXLS splits the
                        ' text into rows on a closing quote, "/" and a line break, and into cells
                        ' on the "," between two quotes.
                        addStr.Append("""" + result.Replace(Chr(34), "'") + """" + "/")
                    End If
                    sb.AppendLine(addStr.ToString)
                End If
            Next
        Catch ex As Exception
            utilObj.SendErrorMessagetoServer("CreatureFailureRec:" & xmlString, ex)
            utilObj.writeToErrorLog(ex.Message, ex.ToString)
        End Try
        Return sb.ToString
    End Function
    'getting the current path
    Public Function getFolderPath()
        ' The source file's folder with a trailing backslash: C:\data\in.csv gives C:\data\. A
        ' filePath with no backslash falls back to the current directory.
        Dim folderPath As String = Environment.CurrentDirectory + "\"
        If dObj.filePath.LastIndexOf("\") <> -1 Then
            folderPath = dObj.filePath.Remove(dObj.filePath.LastIndexOf("\")) + "\"
        End If
        Return folderPath
    End Function
    'create new csv file into current folder
    'if excel not found. then create csv file
    Public Sub createNewCSV(ByVal failureRec As String, ByVal filemode As FileMode)
        Try
            ' The name depends only on formName, so every table of a run, and every repeated run,
            ' shares one file per form. It is set even when failureRec is empty, because
            ' executeMethod names it in its message.
            errorFilename = getFolderPath() + formName.Replace(" ", "_") + "_FailureRec.csv"
            If failureRec.Length <> 0 Then
                ' FileMode.Create from the header call truncates an older file, and
                ' FileMode.Append from resultHandle adds to it. StreamWriter writes UTF-8 by
                ' default.
                Dim fileStream As New FileStream(errorFilename, filemode, FileAccess.Write)
                Dim fileWriter As New StreamWriter(fileStream)
                fileWriter.Write(failureRec)
                fileWriter.Close()
                fileStream.Close()

            End If
        Catch ex As Exception
            utilObj.SendErrorMessagetoServer("CreateNewCsv:" & failureRec + "ErrorFilename:" & errorFilename, ex)
            utilObj.writeToErrorLog(ex.ToString, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends failure rows below the used range of the workbook made by createNewXLSHeader. Text
    ''' splits into rows on a quote, "/" and a line break, and into cells on "," between quotes;
    ''' leftover quotes are removed. The r-th row of text goes to sheet row lastRow + 1 + r,
    ''' counting r from 0.
    ''' </summary>
    Public Sub createNewXLS(ByVal failureRec As String, ByVal filemode As FileMode)

        Try

            If File.Exists(errorFilename) Then


                xlApp = CreateObject("Excel.Application")
                xlBook = xlApp.Workbooks.Open(errorFilename)
                xlSheet = xlBook.Worksheets(1)

                Dim xlRange As Excel.Range = xlSheet.UsedRange

                ' UsedRange starts at the header in row 1, so its row count is the last filled
                ' row.
                Dim lastRow As Integer = xlRange.Rows.Count
                Dim lastCol As Integer = xlRange.Columns.Count
                Dim rows = Split(failureRec, """/" & Environment.NewLine)
                Dim ename As String

                Dim kstart As Integer = 0
                Dim jstart As Integer = lastRow + 1
                Dim jend As Integer = jstart + rows.Length - 1
                For j As Integer = jstart To jend
                    Dim rowArray = Split(rows(kstart), """,""")
                    Dim lastCol1 As Integer = 1
                    For Each ename In rowArray
                        xlSheet.Cells(j, lastCol1) = ename.Replace(Chr(34), "")
                        lastCol1 += 1
                    Next
                    kstart += 1
                Next


                ' Alerts are turned off during Save so no Excel dialog waits for input.
                xlApp.DisplayAlerts = False
                xlBook.Save()
                xlApp.DisplayAlerts = True
                xlBook.Close()
                xlApp.Quit()


            End If
            ' Runs even when no workbook was opened; releaseObject catches the error from a
            ' Nothing argument.
            releaseObject(xlApp)
            releaseObject(xlBook)
            releaseObject(xlSheet)
        Catch ex As Exception
            utilObj.SendErrorMessagetoServer("CreateNewXls:" & failureRec + "ErrorFilename:" & errorFilename, ex)
            utilObj.writeToErrorLog(ex.Message, ex.ToString)
        End Try

    End Sub
    'create excel file
    Public Sub createNewXLSHeader(ByVal failureRec As String, ByVal filemode As FileMode)
        ' Creates a fresh workbook whose first row holds the header names, split on "," between
        ' quotes, and saves it as errorFilename. A separate Excel instance is started only to read
        ' its version: 12 or later gives an .xlsx name, older versions an .xls name. An existing
        ' file of that name is deleted first, so each run starts a new failure workbook.
        Try
            Dim excelApp As Excel.Application
            Dim versionNumber As Version
            excelApp = CreateObject("Excel.Application")

            versionNumber = New Version(excelApp.Version)
            If (versionNumber.Major >= 12) Then
                errorFilename = getFolderPath() + formName.Replace(" ", "_") + "_FailureRec.xlsx"
            Else
                errorFilename = getFolderPath() + formName.Replace(" ", "_") + "_FailureRec.xls"
            End If
            If Not File.Exists(errorFilename) Then

                xlApp = CreateObject("Excel.Application")
                xlBook = xlApp.Workbooks.Add
                xlSheet = xlBook.Worksheets(1)

                Dim xlRange As Excel.Range = xlSheet.UsedRange

                Dim lastRow As Integer = xlRange.Rows.Count

                Dim lastCol As Integer = xlRange.Columns.Count
                Dim rowArray = Split(failureRec, """,""")
                Dim ename As String
                lastCol = 1
                For lastRow = 1 To 1

                    For Each ename In rowArray

                        xlSheet.Cells(lastRow, lastCol) = ename.Replace(Chr(34), "")
                        lastCol += 1
                    Next
                Next
            Else
                If File.Exists(errorFilename) Then
                    File.Delete(errorFilename)

                    xlApp = CreateObject("Excel.Application")
                    xlBook = xlApp.Workbooks.Add
                    xlSheet = xlBook.Worksheets(1)

                    Dim xlRange As Excel.Range = xlSheet.UsedRange

                    Dim lastRow As Integer = xlRange.Rows.Count
                    Dim lastCol As Integer = xlRange.Columns.Count

                    Dim rowArray = Split(failureRec, """,""")
                    Dim ename As String
                    lastCol = 1
                    For lastRow = 1 To 1
                        For Each ename In rowArray
                            xlSheet.Cells(lastRow, lastCol) = ename.Replace(Chr(34), "")
                            lastCol += 1
                        Next

                    Next
                End If
            End If
            xlBook.SaveAs(errorFilename)
            xlBook.Close()
            xlApp.Quit()
            releaseObject(xlApp)
            releaseObject(xlBook)
            releaseObject(xlSheet)
        Catch ex As Exception
            utilObj.SendErrorMessagetoServer("CreateNewXLSHeader:" + failureRec + "ErrorFilename:" & errorFilename, ex)
            utilObj.writeToErrorLog(ex.Message, ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' ReleaseComObject drops this runtime wrapper's reference to the COM object. Setting obj to
    ''' Nothing clears only the ByVal parameter, not the caller's field. GC.Collect in Finally runs
    ''' whether or not the release failed.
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
    ''' Handles an asynchronous UploadValues completion: decodes the body as ASCII and writes it to
    ''' result.xml, only for uploads to an existing form.
    ''' </summary>
    Private Sub Completed(ByVal sender As Object, ByVal e As UploadValuesCompletedEventArgs)
        Try
            If uploadRec And createNewFrm = False Then
                Dim pageData As String = System.Text.Encoding.ASCII.GetString(e.Result)
                utilObj.writeMsg(pageData, "result.xml")

            End If
        Catch ex As Exception
            finalMsg = utilObj.supportErrorMsg
            utilObj.writeToErrorLog(ex.ToString, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The limit applies only when uploadRec is False; uploads to an existing form pass any length
    ''' unchanged.
    ''' </summary>
    Public Function lengthCheck(ByVal val As String)
        If val.Length > 255 And Not uploadRec Then
            val = val.Remove(255)
        End If
        Return val
    End Function

    ''' <summary>
    ''' A valueColumn given as a display name is replaced by its link name; "ID" and names that are
    ''' not display names pass unchanged. criteriaColumn is sent as given, since executeMethod
    ''' already checked it is a link name.
    ''' </summary>
    Private Function addorupdateParams(ByVal criteriaColumn As String, ByVal valueColumn As String)
        If (valueColumn <> "ID") And (FieldNameList.ContainsKey(valueColumn)) Then
            valueColumn = FieldNameList(valueColumn)
        End If
        Return "&criteriaColumn=" + criteriaColumn + "&valueColumn=" + valueColumn
    End Function
    'used to split the multivalue fields into sub tag
    Private Function multiValSplit(ByVal val As String)

        ' Each comma-separated part is trimmed of spaces and wrapped in CDATA. "red, blue" gives
        ' two option elements, and "a,,b" gives an empty middle option.
        Dim strArr As String() = val.Split(",")
        Dim result As String = ""
        For Each [each] As String In strArr
            result += "<option><![CDATA[" + [each].TrimEnd(" ").TrimStart(" ") + "]]></option>"
        Next
        Return result
    End Function
    'get all the appList
    Public Function getAppList(ByVal sharedBy As String) As Object
        ' On an exception the map stays empty. executeMethod then reports an invalid application
        ' name, overwriting the support message set here, unless a new application is being
        ' created.
        Dim appMap As New Hashtable()
        Try
            Dim url As String
            Dim xpath As String
            Dim category As String

            url = utilObj.creatorUrl + "/api/xml/appswithid/scope=creatorapi&authtoken=" + authToken
            xpath = "/response/result/application_list/applications/application"
            category = "application"
            If isSharedUser Then
                url = utilObj.creatorUrl + "/api/xml/sharedapps/scope=creatorapi&authtoken=" + authToken
                category = "sharedapps"
            End If

            appMap = utilObj.parserXml(url, xpath, "link_name", "application_name", category, False, False)
        Catch ex As Exception
            finalMsg = utilObj.supportErrorMsg
            utilObj.writeToErrorLog(ex.Message, ex.ToString())
        End Try
        Return appMap
    End Function

    'Description : Getting the form names and link names of the given Creator application
    'Parameter: applinkname - link name for the requested application
    'Returns Forms Information in Hashtable (form display name, form link name)

    Public Function getFormList(ByVal applinkname As String, ByVal sharedBy As String) As Object
        ' zc_ownername is added only when an owner is known; otherwise the request lists the
        ' signed-in account's own forms.
        Dim forms As New Hashtable()
        Dim xpath As String
        Dim formURL As String
        Try

            formURL = utilObj.creatorUrl + "/api/xml/" + applinkname + "/forms/scope=creatorapi&authtoken=" + authToken
            xpath = "/response/application/formlist/form"
            If sharedBy <> "" Then
                formURL = formURL + "&zc_ownername=" & sharedBy
            End If

            forms = utilObj.parserXml(formURL, xpath, "displayname", "componentname", "form", True, False)
        Catch ex As Exception
            finalMsg = utilObj.supportErrorMsg
            utilObj.writeToErrorLog(ex.Message, ex.ToString())
        End Try
        Return forms
    End Function

    'Parameters :
    '    applinkname - link name for the requested application
    '    frmlinkName - form link name
    'Returns the field name as display name 
    'Hash (fieldlabel,fieldlink name)
    Public Function getFieldList(ByVal applinkname As String, ByVal frmlinkName As String, ByVal sharedBy As String) As Object
        ' Keys are DisplayName and values are FieldName, the direction upLoadData and
        ' executeMethod rely on. On an exception the map is empty: update modes then report an
        ' invalid criteria field, and in add mode the support message stops the upload.
        Dim fields As New Hashtable()
        Dim xpath As String
        Dim formXmlURL As String
        Try

            formXmlURL = utilObj.creatorUrl + "/api/xml/" + applinkname + "/" + frmlinkName + "/fields/scope=creatorapi&authtoken=" + authToken
            If sharedBy <> "" Then
                formXmlURL = formXmlURL + "&zc_ownername=" + sharedBy
            End If
            xpath = "/result/Fields"


            fields = utilObj.parserXml(formXmlURL, xpath, "DisplayName", "FieldName", "fields", False, True)
        Catch ex As Exception
            finalMsg = utilObj.supportErrorMsg
            utilObj.writeToErrorLog(ex.Message, ex.ToString)
        End Try

        Return fields


    End Function
End Class
