' Stands in for the Jet 4.0 and ACE 12.0 OLE DB providers behind System.Data.OleDb, which Mono does
' not implement. It is compiled into ConsoleTool itself and holds only what DataObject calls. Open
' reads the whole source (a workbook, a folder of CSV files or an Access database, see SourceReader)
' into memory; the schema rowsets and the data adapter answer from that copy.
Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Private ReadOnly settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>The source's tables, keys and relations; Nothing while the connection is closed.</summary>
        Private source As DataSet

        Public Sub New(ByVal connectionString As String)
            For Each part As String In connectionString.Split(";"c)
                If part.Contains("=") Then
                    settings(part.Remove(part.IndexOf("=")).Trim()) = part.Substring(part.IndexOf("=") + 1).Trim(""""c, " "c)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Data Source may be a Windows-style path; it is mapped to this system's before it is read.
        ''' </summary>
        Public Sub Open()
            Dim path As String = settings("Data Source").Replace("\", "/")
            Dim kind As String = If(settings.ContainsKey("Extended Properties"), settings("Extended Properties"), "")
            Try
                If kind.StartsWith("Excel") Then
                    source = SourceReader.ReadWorkbook(path)
                ElseIf kind.StartsWith("Text") Then
                    source = SourceReader.ReadCsvFolder(path)
                Else
                    source = SourceReader.ReadAccess(path)
                End If
            Catch ex As Exception
                Throw New OleDbException("Cannot open " & path & ": " & ex.Message)
            End Try
        End Sub

        Public Sub Close()
            source = Nothing
        End Sub

        Public Function GetSchema(ByVal collectionName As String, ByVal restrictionValues As String()) As DataTable
            Return GetOleDbSchemaTable(collectionName, restrictionValues)
        End Function

        ''' <summary>
        ''' Lays the rowsets out by position as OLE DB does. Each restriction that is not Nothing keeps
        ''' the rows whose column at its position matches it, without regard to case.
        ''' </summary>
        Public Function GetOleDbSchemaTable(ByVal schema As String, ByVal restrictions As Object()) As DataTable
            If source Is Nothing Then
                Throw New InvalidOperationException("GetOleDbSchemaTable requires an open and available Connection. The connection's current state is closed.")
            End If
            Dim rowset As DataTable
            Select Case schema.ToLower()
                Case "tables"
                    rowset = NewRowset("TABLE_CATALOG TABLE_SCHEMA TABLE_NAME TABLE_TYPE")
                    For Each table As DataTable In source.Tables
                        rowset.Rows.Add(Nothing, Nothing, table.TableName, "TABLE")
                    Next
                Case "columns"
                    rowset = NewRowset("TABLE_CATALOG TABLE_SCHEMA TABLE_NAME COLUMN_NAME COLUMN_GUID COLUMN_PROPID ORDINAL_POSITION COLUMN_HASDEFAULT COLUMN_DEFAULT COLUMN_FLAGS IS_NULLABLE DATA_TYPE TYPE_GUID CHARACTER_MAXIMUM_LENGTH CHARACTER_OCTET_LENGTH NUMERIC_PRECISION NUMERIC_SCALE DATETIME_PRECISION CHARACTER_SET_CATALOG CHARACTER_SET_SCHEMA CHARACTER_SET_NAME COLLATION_CATALOG COLLATION_SCHEMA COLLATION_NAME DOMAIN_CATALOG DOMAIN_SCHEMA DOMAIN_NAME DESCRIPTION")
                    For Each table As DataTable In source.Tables
                        For Each column As DataColumn In table.Columns
                            Dim row As DataRow = rowset.Rows.Add(Nothing, Nothing, table.TableName, column.ColumnName)
                            row("ORDINAL_POSITION") = column.Ordinal + 1
                            row("COLUMN_DEFAULT") = column.ExtendedProperties("COLUMN_DEFAULT")
                            row("DATA_TYPE") = column.ExtendedProperties("DATA_TYPE")
                            row("DESCRIPTION") = column.ExtendedProperties("DESCRIPTION")
                        Next
                    Next
                Case "primary_keys"
                    rowset = NewRowset("TABLE_CATALOG TABLE_SCHEMA TABLE_NAME COLUMN_NAME COLUMN_GUID COLUMN_PROPID ORDINAL PK_NAME")
                    For Each table As DataTable In source.Tables
                        For Each column As DataColumn In table.PrimaryKey
                            rowset.Rows.Add(Nothing, Nothing, table.TableName, column.ColumnName, Nothing, Nothing, Array.IndexOf(table.PrimaryKey, column) + 1, "PrimaryKey")
                        Next
                    Next
                Case Else
                    rowset = NewRowset("PK_TABLE_CATALOG PK_TABLE_SCHEMA PK_TABLE_NAME PK_COLUMN_NAME PK_COLUMN_GUID PK_COLUMN_PROPID FK_TABLE_CATALOG FK_TABLE_SCHEMA FK_TABLE_NAME FK_COLUMN_NAME")
                    For Each relation As DataRelation In source.Relations
                        For i As Integer = 0 To relation.ParentColumns.Length - 1
                            rowset.Rows.Add(Nothing, Nothing, relation.ParentTable.TableName, relation.ParentColumns(i).ColumnName, Nothing, Nothing, Nothing, Nothing, relation.ChildTable.TableName, relation.ChildColumns(i).ColumnName)
                        Next
                    Next
            End Select
            For i As Integer = 0 To If(restrictions Is Nothing, 0, restrictions.Length) - 1
                For Each row As DataRow In rowset.Select()
                    If restrictions(i) IsNot Nothing AndAlso Not String.Equals(row(i).ToString(), restrictions(i).ToString(), StringComparison.OrdinalIgnoreCase) Then
                        rowset.Rows.Remove(row)
                    End If
                Next
            Next
            Return rowset
        End Function

        Private Shared Function NewRowset(ByVal columnNames As String) As DataTable
            Dim rowset As New DataTable
            For Each name As String In columnNames.Split(" "c)
                rowset.Columns.Add(name, If(name.EndsWith("ORDINAL_POSITION") Or name = "DATA_TYPE" Or name = "ORDINAL", GetType(Integer), GetType(String)))
            Next
            Return rowset
        End Function

        ''' <summary>
        ''' Finds a table as a select names it: "Sales Data$" for the sheet 'Sales Data$',
        ''' "contacts.csv" for contacts#csv.
        ''' </summary>
        Friend Function Table(ByVal name As String) As DataTable
            If source Is Nothing Then
                Throw New InvalidOperationException("The connection is closed.")
            End If
            For Each candidate As DataTable In source.Tables
                If String.Equals(candidate.TableName.Trim("'"c).Replace("#", "."), name, StringComparison.OrdinalIgnoreCase) Then
                    Return candidate
                End If
            Next
            Throw New OleDbException("The table '" & name & "' does not exist.")
        End Function
    End Class

End Namespace
