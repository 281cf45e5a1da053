' Stands in for System.Data.OleDb's data adapter, schema names and exception, which Mono does not
' implement (see OleDbConnection.vb). The adapter takes the select that DataObject writes,
' "Select [a] , [b] from [table]", and copies those columns of the connection's table.
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    Public Class OleDbDataAdapter
        Private ReadOnly selectText As String
        Private ReadOnly connection As OleDbConnection

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            selectText = selectCommandText
            connection = selectConnection
        End Sub

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Dim names As List(Of String) = Regex.Matches(selectText, "\[([^\]]*)\]").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
            Dim source As DataTable = connection.Table(names.Last())
            names.RemoveAt(names.Count - 1)
            Dim result As DataTable = dataSet.Tables.Add(srcTable)
            For Each name As String In names
                result.Columns.Add(name, source.Columns(name).DataType)
            Next
            For Each row As DataRow In source.Rows
                result.Rows.Add(names.Select(Function(name) row(name)).ToArray())
            Next
            Return result.Rows.Count
        End Function
    End Class

    ''' <summary>The schema rowsets that OleDbConnection.GetOleDbSchemaTable lays out.</summary>
    Public NotInheritable Class OleDbSchemaGuid
        Public Const Tables As String = "Tables"
        Public Const Primary_Keys As String = "Primary_Keys"
        Public Const Foreign_Keys As String = "Foreign_Keys"
    End Class

    Public Class OleDbException
        Inherits Exception

        Friend Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
