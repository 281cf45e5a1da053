' Stands in for the sources behind the Jet 4.0 and ACE 12.0 OLE DB providers (see OleDbConnection.vb):
' it reads a workbook with ExcelDataReader, a folder of CSV files with TextFieldParser, and an Access
' database with Debian's mdbtools programs, into one DataSet. Each column carries its OLE DB type
' code, default value and description as extended properties, the keys as PrimaryKey and relations.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports ExcelDataReader

Namespace Global.System.Data.OleDb

    Friend NotInheritable Class SourceReader
        ''' <summary>The .NET type that holds each OLE DB type code's values.</summary>
        Private Shared ReadOnly ValueTypes As New Dictionary(Of Integer, Type) From {
            {OleDbType.SmallInt, GetType(Short)}, {OleDbType.Integer, GetType(Integer)}, {OleDbType.Single, GetType(Single)},
            {OleDbType.Double, GetType(Double)}, {OleDbType.Currency, GetType(Decimal)}, {OleDbType.Date, GetType(DateTime)},
            {OleDbType.Boolean, GetType(Boolean)}, {OleDbType.UnsignedTinyInt, GetType(Byte)}, {OleDbType.Guid, GetType(String)},
            {OleDbType.Binary, GetType(Byte())}, {OleDbType.WChar, GetType(String)}, {OleDbType.Numeric, GetType(Decimal)}}
        Private Shared ReadOnly AccessTypes As New Dictionary(Of String, Integer) From {
            {"Boolean", OleDbType.Boolean}, {"Byte", OleDbType.UnsignedTinyInt}, {"Integer", OleDbType.SmallInt},
            {"Long Integer", OleDbType.Integer}, {"Currency", OleDbType.Currency}, {"Single", OleDbType.Single},
            {"Double", OleDbType.Double}, {"DateTime", OleDbType.Date}, {"OLE", OleDbType.Binary}, {"Binary", OleDbType.Binary},
            {"Replication ID", OleDbType.Guid}, {"Numeric", OleDbType.Numeric}}
        ''' <summary>How many rows the drivers look at to guess a column's type.</summary>
        Private Const GuessRows As Integer = 8
        Private Const AccessNull As String = "\N"

        ''' <summary>A table per sheet, named "Name$", in single quotes when the name holds a space.</summary>
        Public Shared Function ReadWorkbook(ByVal file As String) As DataSet
            Dim data As New DataSet
            Using stream As FileStream = System.IO.File.OpenRead(file), reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                Do
                    Dim rows As New List(Of Object())
                    While reader.Read()
                        rows.Add(Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetValue(i)).ToArray())
                    End While
                    AddGuessedTable(data, If(reader.Name.Contains(" "), "'" & reader.Name & "$'", reader.Name & "$"), rows, {OleDbType.Double, OleDbType.Date, OleDbType.Boolean})
                Loop While reader.NextResult()
            End Using
            Return data
        End Function

        ''' <summary>A table per .csv file in the folder, named "name#csv".</summary>
        Public Shared Function ReadCsvFolder(ByVal folder As String) As DataSet
            Dim data As New DataSet
            Dim files As String() = Directory.GetFiles(folder, "*.csv")
            Array.Sort(files, StringComparer.OrdinalIgnoreCase)
            For Each file As String In files
                Using parser As New FileIO.TextFieldParser(file)
                    AddGuessedTable(data, Path.GetFileName(file).Replace(".", "#"), ReadFields(parser), {OleDbType.Integer, OleDbType.Double, OleDbType.Date})
                End Using
            Next
            Return data
        End Function

        ''' <summary>
        ''' The user tables with their columns' types (mdb-schema access), keys and relations
        ''' (mdb-schema mysql), defaults and descriptions (mdb-prop), and rows (mdb-export).
        ''' </summary>
        Public Shared Function ReadAccess(ByVal file As String) As DataSet
            Dim data As New DataSet
            Dim table As DataTable = Nothing
            For Each line As String In Mdb("mdb-schema", file, "access").Split(ChrW(10))
                Dim m As Match = Regex.Match(line, "^CREATE TABLE \[(.+)\]")
                If m.Success Then
                    table = data.Tables.Add(m.Groups(1).Value)
                End If
                m = Regex.Match(line, "^\s+\[(.+?)\]\s+(.+?)(?: \(\d+\))?(?: NOT NULL)?,?\s*$")
                If m.Success Then
                    AddColumn(table, m.Groups(1).Value, If(AccessTypes.ContainsKey(m.Groups(2).Value), AccessTypes(m.Groups(2).Value), OleDbType.WChar))
                End If
            Next
            For Each line As String In Mdb("mdb-schema", file, "mysql").Split(ChrW(10))
                Dim m As Match = Regex.Match(line, "^ALTER TABLE .(.+?). ADD PRIMARY KEY \((.+)\)")
                If m.Success Then
                    data.Tables(m.Groups(1).Value).PrimaryKey = Columns(data.Tables(m.Groups(1).Value), m.Groups(2).Value)
                End If
                m = Regex.Match(line, "^ALTER TABLE .(.+?). ADD CONSTRAINT .+ FOREIGN KEY \((.+?)\) REFERENCES .(.+?).\s*\((.+?)\)")
                If m.Success Then
                    data.Relations.Add(Nothing, Columns(data.Tables(m.Groups(3).Value), m.Groups(4).Value), Columns(data.Tables(m.Groups(1).Value), m.Groups(2).Value), False)
                End If
            Next
            For Each source As DataTable In data.Tables
                Dim column As DataColumn = Nothing
                For Each line As String In Mdb("mdb-prop", file, source.TableName).Split(ChrW(10))
                    Dim m As Match = Regex.Match(line, "^\s*(name|DefaultValue|Description): (.*)$")
                    If m.Groups(1).Value = "name" Then
                        column = If(source.Columns.Contains(m.Groups(2).Value), source.Columns(m.Groups(2).Value), Nothing)
                    ElseIf m.Success And column IsNot Nothing Then
                        column.ExtendedProperties(If(m.Groups(1).Value = "DefaultValue", "COLUMN_DEFAULT", "DESCRIPTION")) = m.Groups(2).Value
                    End If
                Next
                Using parser As New FileIO.TextFieldParser(New StringReader(Mdb("mdb-export", "-T", "%Y-%m-%d %H:%M:%S", "-0", AccessNull, "-b", "strip", "-B", file, source.TableName)))
                    For Each fields As Object() In ReadFields(parser).Skip(1)
                        source.Rows.Add(Enumerable.Range(0, source.Columns.Count).Select(Function(i) If(AccessNull.Equals(fields(i)), DBNull.Value, If(Typed(fields(i), CInt(source.Columns(i).ExtendedProperties("DATA_TYPE"))), DBNull.Value))).ToArray())
                    Next
                End Using
            Next
            Return data
        End Function

        ''' <summary>The columns named in a key list such as "`a`, `b`".</summary>
        Private Shared Function Columns(ByVal table As DataTable, ByVal names As String) As DataColumn()
            Return Regex.Matches(names, "[`\[]([^`\]]+)[`\]]").Cast(Of Match).Select(Function(m) table.Columns(m.Groups(1).Value)).ToArray()
        End Function

        Private Shared Function ReadFields(ByVal parser As FileIO.TextFieldParser) As List(Of Object())
            parser.SetDelimiters(",")
            parser.HasFieldsEnclosedInQuotes = True
            Dim rows As New List(Of Object())
            While Not parser.EndOfData
                rows.Add(parser.ReadFields())
            End While
            Return rows
        End Function

        ''' <summary>Runs an mdbtools program and answers what it printed; a failed run throws.</summary>
        Private Shared Function Mdb(ByVal program As String, ParamArray args As String()) As String
            Dim info As New ProcessStartInfo(program, String.Join(" ", args.Select(Function(a) """" & a & """")))
            info.UseShellExecute = False
            info.RedirectStandardOutput = True
            info.RedirectStandardError = True
            info.StandardOutputEncoding = Text.Encoding.UTF8
            Using run As Process = Process.Start(info)
                Dim output As String = run.StandardOutput.ReadToEnd()
                Dim errors As String = run.StandardError.ReadToEnd()
                run.WaitForExit()
                If run.ExitCode <> 0 Then
                    Throw New IOException(program & ": " & errors.Trim())
                End If
                Return output
            End Using
        End Function

        ''' <summary>
        ''' The first row names the columns (an empty cell becomes F&lt;n&gt;, a sheet with no cells has
        ''' the one column F1). A column's type is the first of kinds that takes every value in its first
        ''' rows, else text; empty cells and values of another type are DBNull.
        ''' </summary>
        Private Shared Sub AddGuessedTable(ByVal data As DataSet, ByVal name As String, ByVal rows As List(Of Object()), ByVal kinds As Integer())
            Dim table As DataTable = data.Tables.Add(name)
            Dim header As Object() = If(rows.Count > 0, rows(0), {})
            Dim body As List(Of Object()) = rows.Skip(1).Select(Function(r) r.Select(Function(v) If(Convert.ToString(v) = "", Nothing, v)).ToArray()).ToList()
            For i As Integer = 0 To Math.Max(header.Length, 1) - 1
                Dim index As Integer = i
                Dim sample As List(Of Object) = body.Take(GuessRows).Select(Function(r) Cell(r, index)).Where(Function(v) v IsNot Nothing).ToList()
                Dim kind As Integer = kinds.FirstOrDefault(Function(k) sample.Count > 0 AndAlso sample.All(Function(v) Typed(v, k) IsNot Nothing))
                Dim title As String = Convert.ToString(Cell(header, i))
                AddColumn(table, If(title = "", "F" & (i + 1), title), If(kind = 0, OleDbType.WChar, kind))
            Next
            For Each r As Object() In body
                table.Rows.Add(Enumerable.Range(0, table.Columns.Count).Select(Function(i) If(Typed(Cell(r, i), CInt(table.Columns(i).ExtendedProperties("DATA_TYPE"))), DBNull.Value)).ToArray())
            Next
        End Sub

        Private Shared Function Cell(ByVal row As Object(), ByVal index As Integer) As Object
            Return If(index < row.Length, row(index), Nothing)
        End Function

        Private Shared Sub AddColumn(ByVal table As DataTable, ByVal name As String, ByVal kind As Integer)
            table.Columns.Add(name, ValueTypes(kind)).ExtendedProperties("DATA_TYPE") = kind
        End Sub

        ''' <summary>A value as the type code's type: text is parsed, other values must have the type already.</summary>
        Private Shared Function Typed(ByVal value As Object, ByVal kind As Integer) As Object
            Try
                If value Is Nothing Then
                    Return Nothing
                ElseIf kind = OleDbType.WChar Then
                    Return Convert.ToString(value)
                ElseIf TypeOf value Is String Then
                    Return Convert.ChangeType(value, ValueTypes(kind), CultureInfo.InvariantCulture)
                ElseIf value.GetType() Is ValueTypes(kind) Then
                    Return value
                End If
            Catch
            End Try
            Return Nothing
        End Function
    End Class

End Namespace
