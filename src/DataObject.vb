' Reads a spreadsheet, CSV file or Access database through OLE DB and turns each table into a Form
' of typed fields, then writes an application definition (.ds text) for those forms. The
' constructor picks a connection path by file extension; that path runs loadData to fill frm and
' ds, reads foreign and primary keys into rel and the field flags, and renames relations to the
' generated names. Generated form and field names are kept unique and clear of keyWord entries.
' Load errors go to the log and fileUploadError. genrateDS and tablehierarchy work on the state
' this loading leaves behind.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Text
Imports System.IO
Imports Microsoft.Office.Interop

Public Class DataObject


    Public filePath As String
    Public toolType As String
    Public appname As String
    ''' <summary>
    ''' Opened by one of the connection methods and closed at the end of that method; the schema
    ''' helpers called before the close depend on it still being open.
    ''' </summary>
    Public con As OleDbConnection
    ''' <summary>
    ''' Replaced with a new DataSet on each load, then given one DataTable per loaded form, named
    ''' after that form's generated formname.
    ''' </summary>
    Public ds As New DataSet
    Dim da As OleDbDataAdapter
    Dim odbcDa As OdbcDataAdapter
    Public dsCon As OdbcConnection
    Dim tbl As DataTable
    ''' <summary>
    ''' Resized in loadData to one more slot than the schema has tables; only indexes 0 to frmcount
    ''' - 1 hold forms that loaded.
    ''' </summary>
    Public frm(50) As Form
    ''' <summary>
    ''' Filled by fillMap with every generated form name; tablehierarchy then walks it as a growing
    ''' queue and appends child forms to it.
    ''' </summary>
    Public fkey As New ArrayList
    ''' <summary>
    ''' Holds each distinct child form of the relations, including an empty string for a relation
    ''' blanked before renamerelation; tablehierarchy later replaces it with the forms that are
    ''' still children.
    ''' </summary>
    Public fkey1 As New ArrayList
    ''' <summary>
    ''' Counts tables that loaded without error; after loadData it equals the number of filled frm
    ''' slots.
    ''' </summary>
    Public frmcount As Integer = 0
    Dim util As New Util
    ''' <summary>
    ''' Display names of forms that end up with more than 70 fields.
    ''' </summary>
    Public fieldLimit As ArrayList
    ''' <summary>
    ''' Starts with "-Select-" and then gets the display name of each loaded table, in load order.
    ''' </summary>
    Public tableNameList As ArrayList
    ''' <summary>
    ''' Entries are "childTable.childColumn", built from the foreign keys before any renaming.
    ''' </summary>
    Dim childFieldList As ArrayList
    ''' <summary>
    ''' Names that createform and createfield must not produce; they check it with the name
    ''' lowercased.
    ''' </summary>
    Dim keyWord As New ArrayList
    ''' <summary>
    ''' Output of createfield, which sets it instead of returning a value.
    ''' </summary>
    Public createf As String
    ''' <summary>
    ''' Output of createform, which sets it instead of returning a value.
    ''' </summary>
    Public createfrm As String
    ''' <summary>
    ''' Number of entries in rel that were read from the foreign keys; it stays 0 for spreadsheet
    ''' and CSV files, since they never call getrelation.
    ''' </summary>
    Public sno As Integer = 0
    ''' <summary>
    ''' Child form of each relation, indexed like rel; cyclicFunction blanks an entry when it
    ''' disables that relation.
    ''' </summary>
    Dim cycChildForm As ArrayList
    ''' <summary>
    ''' Forms met on the current walk up the parent chain in cyclicDependancy.
    ''' </summary>
    Dim cyc As ArrayList
    ''' <summary>
    ''' Number of live entries in temprel; tablehierarchy lowers it as it removes relations.
    ''' </summary>
    Dim tempsno As Integer
    Public selectedformname As String
    ''' <summary>
    ''' Stays empty unless the extension is not supported or a load step failed; callers check it
    ''' for a message to show.
    ''' </summary>
    Public fileUploadError As String = ""
    ''' <summary>
    ''' Relations by index 0 to sno - 1; their names are display names until renamerelation swaps in
    ''' the generated ones.
    ''' </summary>
    Public rel(50) As relation
    ''' <summary>
    ''' Holds the same relation objects as rel after renamerelation; tablehierarchy removes entries
    ''' from it without touching rel.
    ''' </summary>
    Public temprel(50) As relation
    ''' <summary>
    ''' The keywords must be in place before the read, because naming forms and fields during the
    ''' load checks against them.
    ''' </summary>
    Public Sub New(ByVal filePath As String)

        Me.filePath = filePath
        addKeywords()
        readDataFromFile()


    End Sub

    ''' <summary>
    ''' Picks the loader from the lower-cased extension, then cuts appname down to the bare file
    ''' name. Example: "C:\data\My Sales.accdb" leaves the loader with "C:\data\My Sales", which
    ''' becomes "My Sales" and then "MySales".
    ''' </summary>
    Public Sub readDataFromFile()

        fieldLimit = New ArrayList
        Dim fname As String = filePath.ToLower()
        ' toolType is set to "Excel" here for all three extensions; getConnectionXlsAndCsv changes
        ' it to "Csv" or "Excel (Xlsx)" where needed, and loadData branches on that value.
        If fname.EndsWith(".xls") Or fname.EndsWith(".csv") Or fname.EndsWith(".xlsx") Then
            toolType = "Excel"
            getConnectionXlsAndCsv(filePath)
            appname = appname.Remove(0, appname.LastIndexOf("\") + 1)
            appname = appname.Replace(" ", "")
        ElseIf fname.EndsWith(".accdb") Or fname.EndsWith(".mdb") Or fname.EndsWith(".mde") Or fname.EndsWith(".accde") Then
            toolType = "Access"
            getConnection(filePath)
            appname = appname.Remove(0, appname.LastIndexOf("\") + 1)
            appname = appname.Replace(" ", "")

        Else
            ' No connection is made in this case, so frm, ds and appname stay as they were.
            fileUploadError = "Supported file formats: .mdb, .accdb, .mde, .accde, .xls, .xlsx, and .csv files"
        End If

    End Sub

    ''' <summary>
    ''' Comparisons lower-case the candidate name first, so entries are matched exactly against
    ''' lower-case text.
    ''' </summary>
    Public Sub addKeywords()
        keyWord.Add("id")
        keyWord.Add("added_user")
        keyWord.Add("added_time")
        keyWord.Add("modified_user")
        keyWord.Add("modified_time")
        keyWord.Add("TRUE")
        keyWord.Add("FALSE")
        keyWord.Add("null")
        keyWord.Add("xml")
        keyWord.Add("elseif")
        keyWord.Add("while")
        keyWord.Add("do")
        keyWord.Add("where")
        keyWord.Add("editortype")
        keyWord.Add("tasktype")
        keyWord.Add("persist")
        keyWord.Add("replace")
        keyWord.Add("replaceAll")
        keyWord.Add("replaceFirst")
        keyWord.Add("clear")
        keyWord.Add("add")
        keyWord.Add("find")
        keyWord.Add("matches")
        keyWord.Add("getDistinctValSum")
        keyWord.Add("getDistinctValCount")
        keyWord.Add("getMaxVal")
        keyWord.Add("getMinVal")
        keyWord.Add("getAverage")
        keyWord.Add("getSum")
        keyWord.Add("endsWith")
        keyWord.Add("startsWith")
        keyWord.Add("contains")
        keyWord.Add("action")
        keyWord.Add("actions")
        keyWord.Add("as")
        keyWord.Add("can")
        keyWord.Add("column")
        keyWord.Add("columnone")
        keyWord.Add("columnthree")
        keyWord.Add("columntwo")
        keyWord.Add("count")
        keyWord.Add("date")
        keyWord.Add("delete")
        keyWord.Add("each")
        keyWord.Add("else")
        keyWord.Add("for")
        keyWord.Add("if")
        keyWord.Add("in")
        keyWord.Add("include")
        keyWord.Add("index")
        keyWord.Add("input")
        keyWord.Add("length")
        keyWord.Add("must")
        keyWord.Add("new")
        keyWord.Add("on")
        keyWord.Add("order")
        keyWord.Add("unique")
        keyWord.Add("subject")

    End Sub

    ''' <summary>
    ''' Opens the file with the OLE DB provider that fits its extension, reads its table list, and
    ''' then loads forms and primary keys. It has no foreign-key step, so sno and rel stay as they
    ''' were.
    ''' </summary>
    Private Sub getConnectionXlsAndCsv(ByVal fname As String)

        Try
            Dim conStr, finalfname As String
            'For xls file connectionstring

            Dim temp As String = fname.ToLower()


            If temp.EndsWith(".xls") Then

                ' appname keeps the full path without its extension here; readDataFromFile strips
                ' the folder afterwards.
                appname = fname.Remove(fname.Length - 4, 4)
                conStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & fname & ";Extended Properties=Excel 8.0;"

            ElseIf temp.EndsWith(".csv") Then
                toolType = "Csv"
                appname = fname.Remove(fname.Length - 4, 4)
                ' The text driver's data source is the folder, not the file. With no backslash in
                ' the path, "." stands for the current directory.
                finalfname = "."
                If fname.Contains("\") Then
                    finalfname = fname.Remove(fname.LastIndexOf("\"))
                End If

                ' HDR=YES makes the first line of the file supply the column names.
                conStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & finalfname & ";Extended Properties=""Text;HDR=YES;FMT=Delimited"""


            ElseIf temp.EndsWith(".xlsx") Then

                appname = fname.Remove(fname.Length - 5, 5)
                toolType = "Excel (Xlsx)"
                conStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & fname & ";Extended Properties=Excel 12.0;"

            Else
                Exit Sub
            End If


            ' A failed open is caught silently here. The schema call below then throws on the
            ' closed connection, and the outer catch turns that into the in-use message.
            Try
                con = New OleDb.OleDbConnection(conStr)
                con.Open()
            Catch ex As OleDbException

            End Try

            ' Cleared before every load so that a second file does not add to the first one's
            ' lists.
            fkey.Clear()
            fkey1.Clear()
            ds = New DataSet

            ' Only entries of type "TABLE" are listed. For a workbook each sheet shows up here,
            ' and loadData drops the ones that have no real columns.
            tbl = con.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})

            loadData()


            ' getprimary matches on display names, so it runs after loadData has filled frm and
            ' before renamerelation.
            getprimary()
            If toolType = "Csv" Then
                ' For "C:\x\people.csv" this yields "people": the folder and the extension are
                ' both cut off.
                selectedformname = fname.Substring(fname.LastIndexOf("\") + 1)
                selectedformname = selectedformname.Remove(selectedformname.LastIndexOf("."))
            End If

            ' With sno at 0 this changes no relations, but it still runs fillMap, which puts every
            ' form name in fkey.
            renamerelation()

            con.Close()

        Catch ex As Exception

            ' Drops every loaded form so that nothing half-read is used later.
            frm = New Form(0) {}
            frmcount = 0
            util.writeToErrorLog(ex.Message, ex.ToString())
            fileUploadError = "Cannot Import database: It is being used by another person." & vbCrLf & "Close any programs that might be using this file and try to importing again."
            ' The generic in-use message stays only for the closed-connection failure set up
            ' above; any other error shows its own message.
            If Not ex.Message.StartsWith("GetOleDbSchemaTable requires an open and available Connection") Then
                fileUploadError = ex.Message
            End If
            If con IsNot Nothing Then con.Close()


        End Try

    End Sub

    ''' <summary>
    ''' Opens an Access database, asking for a password once if the first open fails, then loads
    ''' forms, relations and primary keys. The order is loadData, getrelation, getprimary,
    ''' renamerelation: the middle two match tables and columns by display name, and renamerelation
    ''' swaps in the generated names last.
    ''' </summary>
    Private Sub getConnection(ByVal fname As String)

        Try

            ' The fourth restriction filters the table list by type, so only "table" entries come
            ' back.
            Dim restrictions As String() = {Nothing, Nothing, Nothing, "table"}


            ' For accessing mdb file 
            If fname.ToLower().EndsWith(".mdb") Or fname.ToLower().EndsWith(".mde") Then

                appname = fname.Remove(fname.Length - 4, 4)

                Try
                    ' Jet is used for .mdb and .mde files, and ACE below for .accdb and .accde;
                    ' the password retry only changes the connection string.
                    con = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & fname)

                    con.Open()
                Catch ex As OleDbException


                    'need to accept password and catch if password is wrong
                    Dim pswd As String = InputBox("The database is password protected.Enter the Password", "Password:")
                    ' Any failure on the first open leads to a password prompt. A second failure
                    ' exits with no forms loaded and its message in fileUploadError.
                    Try
                        con = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & fname & ";Jet OLEDB:Database Password=" & pswd)
                        con.Open()
                    Catch ex1 As OleDbException
                        fileUploadError = ex1.Message
                        Exit Sub

                    End Try

                End Try

                fkey.Clear()
                fkey1.Clear()
                ds = New DataSet
                ' Restricted to user tables by the "table" type restriction.
                tbl = con.GetSchema("Tables", restrictions)
                ' For accessing accdb file
            ElseIf fname.ToLower().EndsWith(".accdb") Or fname.ToLower().EndsWith(".accde") Then
                ' Removes six characters, the length of ".accdb" or ".accde".
                appname = fname.Remove(fname.Length - 6, 6)

                Try
                    con = New OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & fname)

                    con.Open()
                Catch ex As OleDbException

                    'need to accept password and catch if password is wrong
                    Dim pswd As String = InputBox("The database is password protected.Enter the Password", "Password:")
                    Try
                        con = New OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & fname & ";Jet OLEDB:Database Password=" & pswd)
                        con.Open()
                    Catch ex1 As OleDbException
                        fileUploadError = ex1.Message
                        Exit Sub


                    End Try

                End Try

                fkey.Clear()
                fkey1.Clear()
                ds = New DataSet
                tbl = con.GetSchema("Tables", restrictions)


            Else
                Exit Sub
            End If

            ' Must run first: every later step looks up frm and its fields.
            loadData()

            ' Needs frm loaded, because lookupFieldCheck marks the child fields on the forms.
            getrelation()

            getprimary()


            renamerelation()

            con.Close()

        Catch ex As Exception
            ' On any failure the load is dropped completely and only the message is kept.
            frm = New Form(0) {}
            frmcount = 0
            util.writeToErrorLog(ex.Message, ex.ToString())
            fileUploadError = ex.Message
            If con IsNot Nothing Then con.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Builds one Form per table from the schema's column rows, drops fields of unsupported type,
    ''' loads each table's rows into ds, and then gives every field a generated name. Each table is
    ''' wrapped in its own Try, so one bad table is logged and skipped without stopping the rest.
    ''' </summary>
    Private Sub loadData()

        Try

            Dim rd As DataTableReader = tbl.CreateDataReader()
            Dim c, d, p, q As Integer
            Dim tableName As String
            Dim tblcolomn As DataTable

            ' Gives Rows.Count + 1 slots, which is enough for every table even if none is skipped.
            ReDim frm(tbl.Rows.Count)

            c = 0
            d = 0
            frmcount = 0


            tableNameList = New ArrayList
            tableNameList.Clear()

            ' Placeholder entry, so the display names start at index 1.
            tableNameList.Add("-Select-")

            Dim restrictions As String()

            While rd.Read()
                Try

                    ' Counted first and taken back on a skip or an error, so after the loop
                    ' frmcount equals c.
                    frmcount = frmcount + 1
                    ' Column 2 of the table schema row supplies the table name.
                    tableName = rd.GetString(2)


                    ' The third restriction limits the column schema to this table.
                    restrictions = {Nothing, Nothing, tableName}
                    If toolType = "FileMaker" Then

                        tblcolomn = dsCon.GetSchema("columns", restrictions)

                    Else
                        tblcolomn = con.GetSchema("columns", restrictions)

                    End If


                    Dim row As DataTableReader = tblcolomn.CreateDataReader()

                    ' A sheet with no header cells comes back as a single column named F1; such
                    ' sheets are skipped without creating a form.
                    If (tblcolomn.Rows.Count = 1 And (toolType = "Excel" Or toolType = "Excel (Xlsx)") And tblcolomn.Rows(0)(3).ToString() = "F1") Then
                        ' if no fields found then ignore the table
                        frmcount -= 1
                        Continue While
                    End If

                    ' The field array is sized from the column count. If an error happens later in
                    ' this table, frm(c) is overwritten by the next table because c has not moved
                    ' on.
                    frm(c) = New Form(tableName, tblcolomn.Rows.Count)

                    createfrm = ""

                    Dim temp As String = frm(c).formdisp

                    ' Keeps letters, underscores and spaces and drops every other character.
                    ' Example: "Order Items" becomes "order_items" after the replace and lowercase
                    ' below.
                    For i = 0 To temp.Length - 1
                        Dim ch As Char = temp.Chars(i)
                        If (ch >= "a" And ch <= "z") Or (ch >= "A" And ch <= "Z") Then


                        ElseIf ch = "_" Then


                        ElseIf ch = " " Then


                        Else
                            Continue For
                        End If
                        createfrm += ch.ToString()
                    Next
                    ' A name with no letters left falls back to "form".
                    If Trim(createfrm) = "" Then
                        createfrm = "form"
                    ElseIf createfrm.Chars(0) >= "0" And createfrm.Chars(0) <= "9" Then
                        createfrm = "form"
                    End If

                    createfrm = Trim(createfrm)
                    createfrm = createfrm.Replace(" ", "_")
                    ' Quotes, a leading "$" and leading underscores come off, and the result is
                    ' lower-cased before the uniqueness check.
                    createfrm = createfrm.TrimEnd("'").TrimStart("'").TrimStart("$").TrimStart("_").ToLower()
                    createform(createfrm, c)
                    frm(c).formname = createfrm
                    If toolType = "Csv" Then
                        ' A CSV table name such as "people.csv" loses its dot above and becomes
                        ' "peoplecsv"; cutting the last three characters leaves "people".
                        frm(c).formname = createfrm.Remove(createfrm.Length - 3)
                    End If
                    While row.Read()

                        ' code to load field details
                        If toolType = "FileMaker" Then
                            ' The value in column 16, less one, picks the field slot, so fields go
                            ' in by that value rather than in reader order.
                            d = (row.GetValue(16)) - 1
                            frm(c).flddt(d) = New Form.field
                            frm(c).flddt(d).disname = row.GetString(3)
                            Dim dbtype As Integer = row.GetValue(4)
                            ' Only the codes 8, 91 and 93 get their own type; anything else
                            ' becomes Single text.
                            If dbtype = 8 Then
                                frm(c).flddt(d).datatype = "Decimal"
                            ElseIf dbtype = 91 Then
                                frm(c).flddt(d).datatype = "Date"
                            ElseIf dbtype = 93 Then
                                frm(c).flddt(d).datatype = "Date Time"
                            Else
                                frm(c).flddt(d).datatype = "Single"
                            End If
                            frm(c).flddt(d).desc = ""
                        Else

                            ' The value in column 6, less one, picks the field slot. Column 3
                            ' holds the name, column 8 the default, column 11 the OleDbType code
                            ' and column 27 the description.
                            d = row.GetValue(6) - 1
                            frm(c).flddt(d) = New Form.field
                            frm(c).flddt(d).disname = row.GetString(3)
                            ' Double quotes are stripped from the default so that it can later be
                            ' written inside a quoted value.
                            Dim de As String = row.GetValue(8).ToString()
                            If Not Trim(de) = "" Then
                                de = de.Replace(Chr(34), "")
                                frm(c).flddt(d).def = de
                            End If
                            ' Types not listed here fall back to Single. Binary fields get "none"
                            ' and are removed just below.
                            Dim dbtype As Integer = row.GetValue(11)
                            If dbtype = OleDbType.WChar Then
                                frm(c).flddt(d).datatype = "Single"
                            ElseIf dbtype = OleDbType.Binary Then
                                frm(c).flddt(d).datatype = "none"
                            ElseIf dbtype = OleDbType.Integer Then
                                frm(c).flddt(d).datatype = "Number"
                            ElseIf dbtype = OleDbType.Currency Then
                                frm(c).flddt(d).datatype = "Currency"
                            ElseIf dbtype = OleDbType.Date Then
                                frm(c).flddt(d).datatype = "Date Time"
                            ElseIf dbtype = OleDbType.Double Then
                                frm(c).flddt(d).datatype = "Decimal"
                            ElseIf dbtype = OleDbType.Boolean Then
                                frm(c).flddt(d).datatype = "Decision"
                            Else
                                frm(c).flddt(d).datatype = "Single"
                            End If
                            frm(c).flddt(d).desc = row.GetValue(27).ToString()
                        End If

                    End While

                    ' Removes every "none" field by shifting the later ones down one slot. This
                    ' works because flddt has one slot more than fldcount, so p + 1 stays in
                    ' range.
                    Dim count As Integer = 0

                    While count < frm(c).fldcount

                        ' Example with [A, B(none), C]: B is overwritten by C, count goes back so
                        ' C is checked at index 1, the tail slot is cleared, and fldcount drops
                        ' from 3 to 2.
                        If frm(c).flddt(count).datatype = "none" Then
                            If count = frm(c).fldcount - 1 Then
                            Else
                                For p = count To frm(c).fldcount - 1

                                    frm(c).flddt(p) = frm(c).flddt(p + 1)

                                Next
                                count = count - 1
                            End If

                            ' For a last field this alone removes it; after a shift it clears the
                            ' duplicate that the shift left behind.
                            frm(c).flddt(frm(c).fldcount - 1) = Nothing
                            frm(c).fldcount = frm(c).fldcount - 1


                        End If
                        count = count + 1

                    End While

                    ' Only recorded here; loading goes on for forms over this limit.
                    If frm(c).fldcount > 70 Then
                        fieldLimit.Add(frm(c).formdisp)
                    End If

                    Dim query As New StringBuilder

                    query.Append("Select ")
                    For q = 0 To frm(c).fldcount - 1
                        If toolType = "FileMaker" Then
                            query.Append("""" & frm(c).flddt(q).disname & """ , ")
                        Else
                            query.Append("[" & frm(c).flddt(q).disname & "] , ")
                        End If
                    Next

                    ' Removes the trailing ", " that the column loop left.
                    query.Remove(query.Length - 2, 2)
                    If toolType = "Excel" Or toolType = "Excel (Xlsx)" Then
                        query.Append(" from [" & frm(c).formdisp & "$]")
                    ElseIf toolType = "Access" Then
                        query.Append(" from [" & frm(c).formdisp & "]")
                    ElseIf toolType = "Csv" Then
                        ' formdisp loses its four-character suffix for good here, and ".csv" is
                        ' added back only inside the query.
                        frm(c).formdisp = frm(c).formdisp.Remove(frm(c).formdisp.Length - 4)
                        query.Append(" from [" & frm(c).formdisp & ".csv]")
                    ElseIf toolType = "FileMaker" Then
                        query.Append(" from """ & frm(c).formdisp & """")
                    End If

                    ' Each table lands in ds under its generated formname.
                    If toolType = "FileMaker" Then
                        odbcDa = New OdbcDataAdapter(query.ToString(), dsCon)
                        odbcDa.Fill(ds, frm(c).formname)
                    Else
                        da = New OleDbDataAdapter(query.ToString(), con)

                        da.Fill(ds, frm(c).formname)
                    End If
                    ' Gets the display name after the CSV trim above.
                    tableNameList.Add(frm(c).formdisp)

                    ' Advanced only after the table loaded fully, so skipped or failed tables
                    ' leave no gap in frm.
                    c += 1

                Catch ex As Exception
                    frmcount -= 1
                    util.writeToErrorLog(ex.Message, ex.ToString())
                End Try

            End While

            ' Second pass: field names are generated only once every form is in place, from each
            ' field's display name.
            p = c - 1

            For c = 0 To p


                For d = 0 To frm(c).fldcount - 1
                    Dim t As Integer
                    Dim s As String = frm(c).flddt(d).disname
                    createf = ""
                    ' Same filter as for form names: letters, underscores and spaces are kept. A
                    ' name with no letters left falls back to "text".
                    For t = 0 To s.Length - 1
                        Dim ch As Char = s.Chars(t)
                        If (ch >= "a" And ch <= "z") Or (ch >= "A" And ch <= "Z") Then


                        ElseIf ch = "_" Then


                        ElseIf ch = " " Then


                        Else
                            Continue For
                        End If

                        createf += ch.ToString()
                    Next
                    createf = Trim(createf)

                    If createf.Equals("") Then
                        createf = "text"
                    ElseIf (createf.Chars(0) >= "0" And createf.Chars(0) <= "9") Then
                        createf = "text"
                    End If


                    ' Unlike form names, field names keep their case; createfield compares them
                    ' without regard to case.
                    createf = createf.Replace(" ", "_").TrimStart("_")
                    ' fldn is d, so only the fields already named in this form are checked for a
                    ' clash.
                    createfield(createf, c, d, d)
                    frm(c).flddt(d).fldname = createf

                Next

            Next
        Catch ex As Exception
            util.writeToErrorLog("EvdezaIDE-LoadData : " + ex.Message, ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Reads every foreign key into rel, one relation per row, then lets lookupFieldCheck mark the
    ''' child fields. rel is rebuilt from scratch, so an earlier load's relations are dropped.
    ''' </summary>
    Private Sub getrelation()

        ' From each row, column 2 gives the parent table, 3 the parent column, 8 the child table
        ' and 9 the child column.
        Dim dt As DataTable = con.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Foreign_Keys, Nothing)
        Dim r As DataTableReader = dt.CreateDataReader
        ReDim rel(0)
        sno = 0

        childFieldList = New ArrayList

        While r.Read
            ' Grows by one slot per row while keeping the ones already read.
            ReDim Preserve rel(sno)
            rel(sno) = New relation()
            rel(sno).chilform = r.GetString(8)
            rel(sno).childfield = r.GetString(9)
            rel(sno).parentform = r.GetString(2)
            rel(sno).parentfield = r.GetString(3)
            ' Lets lookupFieldCheck spot a relation whose parent column is itself a child column.
            childFieldList.Add(rel(sno).chilform & "." & rel(sno).childfield)
            sno += 1
        End While

        ' Makes temprel as long as rel before renamerelation fills it.
        ReDim Preserve temprel(sno)

        lookupFieldCheck()
    End Sub

    ''' <summary>
    ''' Turns each relation's child field into a Lookup, unless the parent field is itself a child
    ''' field somewhere. In that case the relation is blanked and the field stays text.
    ''' </summary>
    Private Sub lookupFieldCheck()


        For a = 0 To sno - 1

            For b = 0 To frmcount - 1

                ' Matches on display names, since renaming has not happened yet.
                If frm(b).formdisp = rel(a).chilform Then


                    For c = 0 To frm(b).fldcount - 1

                        If frm(b).flddt(c).disname = rel(a).childfield Then
                            ' Example: with Orders.CustId linked to Customers.Id and Customers.Id
                            ' linked to People.Id, the first relation is blanked, because its
                            ' parent field is also a child field.
                            If Not childFieldList.Contains(rel(a).parentform & "." & rel(a).parentfield) Then
                                frm(b).flddt(c).link = rel(a).parentform & "." & rel(a).parentfield
                                frm(b).flddt(c).look = True
                                frm(b).flddt(c).datatype = "Lookup"
                            Else
                                ' A blank child form keeps renamerelation from finding a form for
                                ' this relation, so the field is not turned back into a Lookup.
                                rel(a).chilform = ""
                                frm(b).flddt(c).look = False
                                frm(b).flddt(c).datatype = "Single"
                            End If

                            ' Only the first field with this display name is changed.
                            Exit For

                        End If
                    Next c

                    Exit For

                End If
            Next
        Next a

    End Sub

    ''' <summary>
    ''' Sets createfrm to a form name that is not a keyword and does not match, ignoring case, any
    ''' of frm(0) to frm(frn - 1). It gets there by changing the name and calling itself again until
    ''' one passes.
    ''' </summary>
    Public Sub createform(ByVal fna As String, ByVal frn As Integer)

        Try


            ' Example: "date" becomes "date_form", and that name is checked again.
            If keyWord.Contains(fna.ToLower()) Then
                fna = fna & "_form"
                createform(fna, frn)
                Exit Sub
            End If

            ' The first form cannot clash with any earlier one.
            If frn = 0 Then
                createfrm = fna
                Exit Sub
            End If


            For l = 0 To frn - 1
                ' A name is accepted only after the last earlier form has been checked without a
                ' match, because a match at any index returns first.
                If Not frm(l).formname.ToLower() = fna.ToLower() And l = frn - 1 Then
                    createfrm = fna
                    Exit For
                ElseIf frm(l).formname.ToLower() = fna.ToLower() Then
                    Dim str1 As String
                    ' A clash with a trailing digit raises that digit by one: "orders1" becomes
                    ' "orders2", while "table9" becomes "table10", since only the last character
                    ' is replaced. With no trailing digit, "1" is appended.
                    str1 = fna.Substring(fna.Length - 1, 1)
                    If str1 >= "0" And str1 <= "9" Then
                        Dim no As Integer = CInt(str1) + 1
                        str1 = no.ToString()
                        fna = fna.Remove(fna.Length - 1, 1)
                        fna = fna & str1
                        createform(fna, frn)
                        Exit Sub
                    End If
                    fna += "1"
                    createform(fna, frn)
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            util.writeToErrorLog("EvdezaIDE-createform: " + ex.Message, ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Sets createf to a field name that is not a keyword and does not match, ignoring case, the
    ''' names of fields 0 to fldn - 1 of form frn. It follows the same steps as createform. pos is
    ''' passed on but not read.
    ''' </summary>
    Public Sub createfield(ByVal fna As String, ByVal frn As Integer, ByVal fldn As Integer, ByVal pos As Integer)


        Try


            ' Example: "date" becomes "Udate".
            If keyWord.Contains(fna.ToLower()) Then
                fna = "U" & fna
                createfield(fna, frn, fldn, pos)
                Exit Sub
            End If


            ' The first field of a form cannot clash.
            If fldn = 0 Then
                createf = fna
                Exit Sub
            End If

            For l = 0 To fldn - 1
                ' Relies on loadData having already set fldname for fields 0 to fldn - 1 of this
                ' form.
                If Not frm(frn).flddt(l).fldname.ToLower() = fna.ToLower() And l = fldn - 1 Then

                    createf = fna

                    Exit For
                ElseIf frm(frn).flddt(l).fldname.ToLower() = fna.ToLower() Then
                    Dim str1 As String
                    str1 = fna.Substring(fna.Length - 1, 1)
                    ' "Price" taken gives "Price1"; "Price9" taken gives "Price10".
                    If str1 >= "0" And str1 <= "9" Then
                        Dim no As Integer = CInt(str1) + 1

                        str1 = no.ToString()
                        fna = fna.Remove(fna.Length - 1, 1)
                        fna = fna & str1

                        createfield(fna, frn, fldn, pos)

                        Exit Sub
                    End If
                    fna += "1"
                    createfield(fna, frn, fldn, pos)
                    Exit Sub
                End If
            Next l
        Catch ex As Exception
            util.writeToErrorLog("EvdezaIDE-createfield: " + ex.Message, ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Sets prim on each field whose table and column appear in a primary-key row. It matches by
    ''' display name, so it must run before renamerelation. Errors are only logged.
    ''' </summary>
    Private Sub getprimary()

        Try

            Dim dt As DataTable = con.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Primary_Keys, Nothing)
            Dim r As DataTableReader = dt.CreateDataReader
            Dim a, b As Integer


            While r.Read

                ' Only rows whose column 7 reads "PrimaryKey" count.
                If r.GetString(7) = "PrimaryKey" Then


                    For a = 0 To frmcount - 1

                        If frm(a).formdisp = r.GetString(2) Then

                            For b = 0 To frm(a).fldcount - 1

                                ' Column 2 of the row is the table and column 3 the column; only
                                ' the first matching form and field are marked.
                                If frm(a).flddt(b).disname = r.GetString(3) Then

                                    frm(a).flddt(b).prim = True
                                    Exit For

                                End If
                            Next b

                            Exit For

                        End If
                    Next
                End If
            End While

        Catch ex As Exception
            util.writeToErrorLog("ZOHOIDE-getprimary: " + ex.Message, ex.ToString())
        End Try


    End Sub

    ''' <summary>
    ''' Swaps the display names in each relation for the generated form and field names, and marks
    ''' the child field as a Lookup. It collects child forms into fkey1 and cycChildForm, copies rel
    ''' into temprel, and then runs the cycle check and fillMap.
    ''' </summary>
    Private Sub renamerelation()

        cycChildForm = New ArrayList()

        Dim l1 As Integer
        For l1 = 0 To sno - 1

            Dim l2 As Integer
            For l2 = 0 To frmcount - 1

                ' If no form has this display name, the parent names stay as they were.
                If frm(l2).formdisp = rel(l1).parentform Then
                    rel(l1).parentform = frm(l2).formname
                    Dim l3 As Integer
                    For l3 = 0 To frm(l2).fldcount - 1
                        If frm(l2).flddt(l3).disname = rel(l1).parentfield Then
                            rel(l1).parentfield = frm(l2).flddt(l3).fldname
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next l2
            Dim l4 As Integer
            For l4 = 0 To frmcount - 1
                ' A relation blanked by lookupFieldCheck has an empty child form, matches no form
                ' here, and so its field stays text.
                If frm(l4).formdisp = rel(l1).chilform Then
                    rel(l1).chilform = frm(l4).formname
                    Dim l5 As Integer
                    For l5 = 0 To frm(l4).fldcount - 1
                        If frm(l4).flddt(l5).disname = rel(l1).childfield Then
                            rel(l1).childfield = frm(l4).flddt(l5).fldname
                            ' Set here as well as in lookupFieldCheck, which does not run for
                            ' spreadsheet or CSV files.
                            frm(l4).flddt(l5).look = True
                            frm(l4).flddt(l5).datatype = "Lookup"
                            Exit For
                        End If
                    Next

                    Exit For
                End If
            Next l4

            ' Adds each child form once; an empty string is added too if any relation was blanked.
            If fkey1.Contains(rel(l1).chilform) Then

            Else
                fkey1.Add(rel(l1).chilform)
            End If


            ' Added for every relation, so its index matches rel and cyclicFunction can use
            ' IndexOf to find a relation.
            cycChildForm.Add(rel(l1).chilform)

            ' The same relation object goes in both arrays, so later changes to rel(l1) also show
            ' through temprel.
            temprel(l1) = rel(l1)

        Next l1

        ' tablehierarchy works down from this count.
        tempsno = sno

        ' Runs on the generated names, after the swap above, because cyclicFunction compares them
        ' with formname and fldname.
        cyclicDependancy()

        ' Runs last, so fkey lists every form in frm order before tablehierarchy starts.
        fillMap()

    End Sub

    Private Sub fillMap()
        For count = 0 To frmcount - 1
            fkey.Add(frm(count).formname)
        Next
    End Sub

    ''' <summary>
    ''' Disables one relation in each cycle of parent links. Example: with rel(0) B child of A and
    ''' rel(1) A child of B, the walk from A adds A to cyc and reaches B, which is already there.
    ''' rel(0) is then blanked and B's lookup field goes back to Single, while rel(1) is kept.
    ''' </summary>
    Private Sub cyclicDependancy()

        cyc = New ArrayList()

        ' cyc starts again for each relation, seeded with its child form, so a walk up from its
        ' parent form that comes back to it finds a cycle.
        For ss = 0 To sno - 1
            cyc.Clear()
            cyc.Add(rel(ss).chilform)
            cyclicFunction(rel(ss).parentform, False)
        Next
    End Sub

    ''' <summary>
    ''' Checks one step of a possible cycle. childFrm is a relation's parent form. If that form is
    ''' also the child of relation ss1 (the first such, since cycChildForm follows rel order) and is
    ''' already in cyc, relation ss1 is disabled: its child form is blanked and its field goes back
    ''' to text. Otherwise the form joins cyc when its own parent is also a child form, and the
    ''' walk goes on to that parent.
    ''' </summary>
    Private Sub cyclicFunction(ByVal childFrm As String, ByVal loopstop As Boolean)

        ' Once a step sets loopstop, the next call does nothing, which ends the walk.
        If Not loopstop Then
            Dim ss1 As Integer
            ' Only a form that is some relation's child can lead further up the chain.
            If (cycChildForm.Contains(childFrm)) Then
                ss1 = cycChildForm.IndexOf(childFrm)

                ' Coming back to a form already on the walk means a cycle, which is cut at this
                ' form's first relation.
                If cyc.Contains(childFrm) Then

                    For l3 = 0 To frmcount - 1
                        If frm(l3).formname = childFrm Then
                            For l5 = 0 To frm(l3).fldcount - 1
                                If frm(l3).flddt(l5).fldname = rel(ss1).childfield Then
                                    rel(ss1).chilform = ""
                                    cycChildForm(ss1) = ""
                                    frm(l3).flddt(l5).look = False
                                    frm(l3).flddt(l5).datatype = "Single"
                                    Exit For
                                End If
                            Next
                            Exit For
                        End If
                    Next
                    ' After cutting a cycle the walk does not go on.
                    loopstop = True
                Else
                    ' The form is recorded only when its parent is a child form too, so the walk
                    ' can go on from there.
                    If (cycChildForm.Contains(rel(ss1).parentform)) Then
                        cyc.Add(childFrm)
                    End If
                End If

            Else
                loopstop = True
            End If
            ' The walk stops at a form that is no child form or that closed a cycle. When childFrm
            ' is not a child form, ss1 is still 0 here and the nested call returns without work.
            cyclicFunction(rel(ss1).parentform, loopstop)

        End If


    End Sub


    ''' <summary>
    ''' Builds the form block for frm(tblIndex), using fname as its name and disname as its label,
    ''' along with a report that lists every field. It returns a Hashtable with the text under
    ''' "forms" and "views".
    ''' </summary>
    Public Function createFormAndViews(ByVal tblIndex As Integer, ByVal fname As String, ByVal disname As String)


        Dim frmDetail As Form = frm(tblIndex)

        ' "&" becomes a space and "%" is removed in the form's label.
        disname = disname.Replace("&", " ").Replace("%", "")

        Dim formsb As New StringBuilder
        Dim viewsb As New StringBuilder
        Dim repFld As New StringBuilder
        Dim htmp As New Hashtable

        Dim fieldType As String

        'Starting of DS file

        formsb.AppendLine("       form  " + fname)
        formsb.AppendLine("        {")
        formsb.AppendLine("        displayname  =  """ & disname & """")

        For j = 0 To frmDetail.fldcount - 1

            Dim prefix As String = ""

            ' The "must have " and "unique " prefixes come before the field name on one line, so a
            ' field with both flags gets "must have unique ".
            If frmDetail.flddt(j).req Then
                prefix += "must have "
            End If
            If frmDetail.flddt(j).prim Then
                prefix += "unique "
            End If

            Dim disp As String = frmDetail.flddt(j).disname
            Dim delimeter() As String = {"&", "%", """"}


            ' In field labels "&" and "%" become spaces and a double quote is escaped as \".
            ' Example: Size "L" & Up becomes Size \"L\"   Up.
            For i = 0 To delimeter.Length - 1
                If delimeter(i) = """" Then
                    disp = disp.Replace(delimeter(i), "\""")
                    Continue For
                End If
                disp = disp.Replace(delimeter(i), " ")
            Next

            ' fldname is the generated name from loadData, and the quoted display name follows
            ' inside the parentheses.
            formsb.AppendLine(prefix & frmDetail.flddt(j).fldname)

            formsb.AppendLine("        (")
            formsb.AppendLine("        displayname = """ & disp & """")

            fieldType = frmDetail.flddt(j).datatype

            ' Each datatype value set during loading selects one field type. Any value not listed
            ' falls through to text.
            Select Case fieldType
                Case "Single"
                    formsb.AppendLine("        Type = text")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private  =  true")
                    End If

                Case "Multiline"
                    formsb.AppendLine("        Type = textarea")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private  =  true")
                    End If

                Case "Email"
                    formsb.AppendLine("        Type = email")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private  =  true")
                    End If
                Case "URL"
                    formsb.AppendLine("        Type = url")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private  =  true")
                    End If
                Case "Number"
                    formsb.AppendLine("        Type = number")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private  =  true")
                    End If
                Case "Decimal"
                    formsb.AppendLine("        Type = decimal")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private   =    true")
                    End If
                    ' dp is 2 unless something else has changed it; Decimal, Percent and Currency
                    ' all write it.
                    formsb.AppendLine("        decimalplace    =    " & Trim(frmDetail.flddt(j).dp))

                Case "Percent"
                    formsb.AppendLine("        Type = Percentage")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private   =    true")
                    End If
                    formsb.AppendLine("        decimalplace    =    " & Trim(frmDetail.flddt(j).dp))

                Case "Currency"
                    formsb.AppendLine("        Type = USD")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private   =   true")
                    End If
                    formsb.AppendLine("        decimalplace   =   " & Trim(frmDetail.flddt(j).dp))

                Case "Checkbox"
                    formsb.AppendLine("        Type = checkboxes")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private    =    true")
                    End If
                    formsb.AppendLine("          values = {" + frmDetail.flddt(j).option1 + " }")

                Case "Dropdown"
                    formsb.AppendLine("        Type = picklist")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private  =  true")
                    End If
                    formsb.AppendLine("          values = {" + frmDetail.flddt(j).option1 + " }")

                Case "Multiselect"
                    formsb.AppendLine("        Type = list")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private  =  true")
                    End If
                    formsb.AppendLine("          values = {" + frmDetail.flddt(j).option1 + " }")

                Case "Date Time"
                    formsb.AppendLine("        Type   =   datetime")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private  =  true")
                    End If
                Case "Radio"
                    formsb.AppendLine("        Type  =  radiobuttons")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private  =  true")
                    End If
                    formsb.AppendLine("          values = {" + frmDetail.flddt(j).option1 + " }")

                Case "Date"
                    formsb.AppendLine("        Type   =   date")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private  =  true")
                    End If
                Case "Decision"
                    formsb.AppendLine("        Type   =   checkbox")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private  =  true")
                    End If
                Case "Lookup"
                    formsb.AppendLine("        Type   =   picklist")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private  =  true")
                    End If
                    ' Uses the first live relation whose child is this field of this form. Blanked
                    ' relations have an empty child form and never match; if none matches, no
                    ' values line is written.
                    For i = 0 To sno - 1
                        If rel(i).childfield = frmDetail.flddt(j).fldname And rel(i).chilform = fname Then
                            formsb.AppendLine("            values  = " + rel(i).parentform.ToLower() + "." + rel(i).parentfield)
                            Exit For
                        End If
                    Next
                Case Else
                    formsb.AppendLine("        Type = text")
                    If frmDetail.flddt(j).priv Then
                        formsb.AppendLine("        private  =  true")
                    End If

            End Select

            'Formating the Default value
            If Not Trim(frmDetail.flddt(j).def) = "" Then
                Select Case fieldType
                    Case "Single", "Email", "Dropdown", "Radio", "checkbox"
                        ' Text defaults longer than 100 characters are left out. Shorter ones are
                        ' URI-escaped, so "New York" is written as "New%20York".
                        If frmDetail.flddt(j).def.Length <= 100 Then
                            formsb.AppendLine("         defaultvalue  =   """ & Uri.EscapeUriString(frmDetail.flddt(j).def) & """")
                        End If
                    Case "Date Time", "Date"
                        Dim isTime As Boolean
                        If fieldType.Equals("Date Time") Then
                            isTime = True
                        Else
                            isTime = False
                        End If
                        Dim dval As String = util.formatDate(frmDetail.flddt(j).def, isTime)
                        ' With VB string comparison, Nothing counts as an empty string, so an
                        ' empty result is skipped as well.
                        If dval <> Nothing Then
                            formsb.AppendLine("         defaultvalue  =   " & "'" & dval & "'")
                        End If
                    Case "Number", "Decimal", "Percent", "Currency"
                        ' Numeric defaults are written as they are, without quotes; only the
                        ' literal "Null" is left out.
                        If frmDetail.flddt(j).def <> "Null" Then
                            formsb.AppendLine("         defaultvalue  =   " & frmDetail.flddt(j).def)
                        End If
                    Case "Decision"
                        Dim temp As String = frmDetail.flddt(j).def
                        ' "0", "no", "off" and "false" map to false and "1", "yes", "on" and
                        ' "true" to true, without regard to case; any other value writes no
                        ' default.
                        If temp = "0" Or temp.ToLower() = "no" Or temp.ToLower() = "off" Or temp.ToLower() = "false" Then
                            temp = "false"
                            formsb.AppendLine("         defaultvalue  =   " & temp)
                        ElseIf temp = "1" Or temp.ToLower() = "yes" Or temp.ToLower() = "on" Or temp.ToLower() = "true" Then
                            temp = "true"
                            formsb.AppendLine("         defaultvalue  =   " & temp)
                        End If

                End Select
            End If
            ' end of formating of the default value.


            'Formating the Description
            If Not Trim(frmDetail.flddt(j).desc) = "" Then
                ' Double quotes become single quotes before escaping, so the tooltip stays one
                ' quoted value.
                Dim des As String = frmDetail.flddt(j).desc.Replace("""", "'")
                formsb.AppendLine("          tooltip      =""" & Uri.EscapeUriString(des) & """")
            End If
            'End of formating the Description

            repFld.AppendLine("        " & frmDetail.flddt(j).fldname)
            formsb.AppendLine("         )")

        Next


        ' Closes the form block. The report's field list was collected in the same loop, so it
        ' keeps the same field order.
        formsb.AppendLine("          }")

        'Formating views for each forms
        viewsb.AppendLine("        List " + fname + "_Report")
        viewsb.AppendLine("        {")
        viewsb.AppendLine("        displayname = """ & disname + " Report""")
        ' The report shows every row of the form it is built on.
        viewsb.AppendLine("         show  all  rows  from  " & fname)
        viewsb.AppendLine("          (")
        viewsb.AppendLine("        " & repFld.ToString())
        viewsb.AppendLine("          )")
        viewsb.AppendLine("        }")
        ' And End of views!!

        htmp.Add("forms", formsb.ToString())
        htmp.Add("views", viewsb.ToString())

        Return htmp

    End Function

    ''' <summary>
    ''' Assembles the full definition: the application header, a Forms section with every loaded
    ''' form, a Reports section with each form's report, and a customize block. It writes the text
    ''' to the temp folder as appname.ds and returns the same builder.
    ''' </summary>
    Public Function genrateDS() As StringBuilder

        Dim sb As New StringBuilder

        Dim sb1 As New StringBuilder

        ' appname has no folder or spaces by this point, since readDataFromFile removed them.
        sb.AppendLine("application       """ & Trim(appname) & """")
        sb.AppendLine("  {")
        sb.AppendLine("   date format = ""dd-MMM-yyyy"" ")
        sb.AppendLine("   time zone = ""America/Los_Angeles""")
        sb.AppendLine("   section Forms")
        sb.AppendLine("     {")

        ' Reports go into their own builder so that the whole section can be added after the Forms
        ' section closes.
        sb1.AppendLine("   section Reports")
        sb1.AppendLine("     {")

        For r = 0 To frmcount - 1
            Dim hnew As Hashtable = createFormAndViews(r, frm(r).formname, frm(r).formdisp)
            sb.AppendLine(hnew("forms"))
            sb1.AppendLine(hnew("views"))
        Next

        sb1.AppendLine("    }")


        sb.AppendLine("    }")

        ' The Reports section is added inside the application block, just after the Forms section.
        sb.AppendLine(sb1.ToString())
        sb.AppendLine("    customize")
        sb.AppendLine("    {")
        sb.AppendLine("         Layout = ""drop down menu""")
        sb.AppendLine("         base theme = ""professional""")
        sb.AppendLine("         Color = ""black""")
        sb.AppendLine("    }")
        sb.AppendLine("}")

        'Writting the DS data into .ds file

        Dim tempLoc As String = Path.GetFullPath(Environment.GetEnvironmentVariable("temp"))

        If Not Directory.Exists(tempLoc) Then
            Directory.CreateDirectory(tempLoc)
        End If

        ' The file name is the application name, so loading the same file again points to the same
        ' .ds path.
        tempLoc = tempLoc & "\" & appname & ".ds"

        Dim fi As New FileInfo(tempLoc)

        ' An existing file is deleted first, so the write always starts from an empty file.
        If fi.Exists Then
            fi.Delete()
        End If

        Dim sw As StreamWriter = New StreamWriter(tempLoc)
        sw.Write(sb.ToString())
        sw.Close()


        ' The caller gets the same text that was written to disk.
        Return sb

    End Function

    ''' <summary>
    ''' Extends fkey, which starts with every form name, by working through it as a queue. For each
    ''' entry it removes from temprel the relations that have that form as parent. Any form in fkey1
    ''' that no remaining relation still has as a child is then appended. Each child form is
    ''' appended at most once, since stillChildren only shrinks as relations are removed and a form
    ''' is appended only when it has left it.
    ''' </summary>
    Public Sub tablehierarchy()

        Dim stillChildren As New ArrayList

        Dim keyIndex As Integer = 0
        While keyIndex < fkey.Count
            Dim relIndex As Integer = 0
            While relIndex < tempsno
                ' Parent names are compared after lowercasing, as the generated form names in fkey
                ' are lower case.
                If fkey(keyIndex) = temprel(relIndex).parentform.ToLower() Then
                    For v = relIndex To tempsno - 2
                        temprel(v) = temprel(v + 1)
                    Next
                    tempsno = tempsno - 1
                    ' Stepping back one makes the loop look again at the relation that was just
                    ' shifted into this slot.
                    relIndex = relIndex - 1
                    ' Clears the slot that the shift left duplicated at the end.
                    temprel(tempsno) = Nothing
                End If
                relIndex = relIndex + 1
            End While

            ' Rebuilt after each removal pass from the relations that are left, skipping those
            ' whose child form was blanked.
            stillChildren.Clear()
            For s = 0 To tempsno - 1
                If Not temprel(s).chilform = "" Then
                    If stillChildren.Contains(temprel(s).chilform) Then
                    Else
                        stillChildren.Add(temprel(s).chilform)
                    End If
                End If
            Next

            Dim k As Integer = 0
            While k < fkey1.Count
                ' A form leaves the pending list only when no remaining relation still has it as a
                ' child.
                If stillChildren.Contains(fkey1(k)) Then
                Else
                    fkey.Add(fkey1(k))
                End If
                k = k + 1
            End While

            ' From here on only forms that were still children stay pending for the next entry of
            ' fkey.
            fkey1.Clear()

            For a = 0 To stillChildren.Count - 1
                fkey1.Add(stillChildren(a))
            Next

            ' fkey can grow inside this loop, so its Count is read again on each pass.
            keyIndex = keyIndex + 1
        End While

    End Sub

    ''' <summary>
    ''' One foreign-key link. Its names are display names until renamerelation swaps in the
    ''' generated ones, and an empty child form marks a disabled relation.
    ''' </summary>
    Public Class relation
        Public parentform, parentfield As String
        Public chilform, childfield As String
    End Class

    ''' <summary>
    ''' One table: formdisp is its cleaned source name, formname the unique generated name, and
    ''' flddt the fields in slots 0 to fldcount - 1.
    ''' </summary>
    Public Class Form

        Public formname As String
        Public formdisp As String
        Public fldcount As Integer
        ''' <summary>
        ''' Replaced by the ReDim in the two-argument constructor.
        ''' </summary>
        Public flddt(10) As field

        ''' <summary>
        ''' One column: disname is the source name, fldname the generated name, and datatype one of
        ''' the type words that createFormAndViews switches on.
        ''' </summary>
        Public Class field
            Public fldname, disname, datatype, def, type, desc, option1, link As String
            Public prim, req, priv, look, opt As Boolean
            Public dp As Integer
            Public Sub New()
                prim = False
                req = False
                priv = False
                look = False
                type = ""
                ' Decimal, Percent and Currency fields default to two places.
                dp = 2
            End Sub
        End Class

        Public Sub New(ByVal str As String, ByVal no As Integer)
            ' Quotes at either end and a trailing "$" come off, so a sheet listed as 'Order
            ' Items$' gives "Order Items".
            formdisp = str.TrimEnd("'").TrimStart("'").TrimEnd("$")

            fldcount = no
            ' Gives no + 1 slots; the extra slot lets loadData shift fields down by one without
            ' going out of range.
            ReDim flddt(no)
        End Sub

        Public Sub New()
        End Sub

    End Class
End Class
