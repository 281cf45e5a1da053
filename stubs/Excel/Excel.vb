' Stand-in for Microsoft Excel's interop types. Excel is a host program, and neither Excel nor COM
' is on this machine. Plain: a workbook holds one worksheet whose cells live in memory; Save and
' SaveAs write the used cells to the file as comma-separated lines, and Open reads such a file back.
Imports System.IO

<System.Runtime.InteropServices.ProgId("Excel.Application")>
Public Class Application
    Public DisplayAlerts As Boolean = True
    Public ReadOnly Property Version As String = "16.0"
    Public ReadOnly Property Workbooks As New Workbooks

    Public Sub Quit()
    End Sub
End Class

Public Class Workbooks
    Public Function Add() As Workbook
        Return New Workbook
    End Function

    Public Function Open(ByVal path As String) As Workbook
        Dim book As New Workbook With {.path = path}
        Dim lines As String() = File.ReadAllLines(path)
        For row As Integer = 1 To lines.Length
            Dim cells As String() = lines(row - 1).Split(","c)
            For column As Integer = 1 To cells.Length
                book.Worksheets(1).Cells(row, column) = cells(column - 1)
            Next
        Next
        Return book
    End Function
End Class

Public Class Workbook
    Friend path As String
    Private ReadOnly sheet As New Worksheet

    ''' <summary>
    ''' Any index gives the one sheet in this stub, unlike Excel, where Worksheets is a collection
    ''' and an index past its count fails.
    ''' </summary>
    Public ReadOnly Property Worksheets(ByVal index As Integer) As Worksheet
        Get
            Return sheet
        End Get
    End Property

    Public Sub SaveAs(ByVal path As String)
        Me.path = path
        Save()
    End Sub

    ''' <summary>
    ''' Writes the cells as comma-separated lines in this stub, unlike Excel, which saves in the
    ''' workbook's file format.
    ''' </summary>
    Public Sub Save()
        Dim lines As New List(Of String)
        For row As Integer = 1 To sheet.UsedRange.Rows.Count
            Dim cells As New List(Of String)
            For column As Integer = 1 To sheet.UsedRange.Columns.Count
                cells.Add(CStr(sheet.Cells(row, column)))
            Next
            lines.Add(String.Join(",", cells))
        Next
        File.WriteAllLines(path, lines)
    End Sub

    Public Sub Close()
    End Sub
End Class

Public Class Worksheet
    Friend ReadOnly values As New Dictionary(Of Tuple(Of Integer, Integer), Object)

    Public ReadOnly Property Cells As Range
        Get
            Return New Range(Me, values.Count)
        End Get
    End Property

    Public ReadOnly Property UsedRange As Range
        Get
            Return Cells
        End Get
    End Property
End Class

Public Class Range
    Private ReadOnly sheet As Worksheet
    Public ReadOnly Property Count As Integer

    Friend Sub New(ByVal sheet As Worksheet, ByVal count As Integer)
        Me.sheet = sheet
        Me.Count = count
    End Sub

    Default Public Property Item(ByVal row As Integer, ByVal column As Integer) As Object
        Get
            Dim value As Object = Nothing
            sheet.values.TryGetValue(Tuple.Create(row, column), value)
            Return value
        End Get
        Set(ByVal value As Object)
            sheet.values(Tuple.Create(row, column)) = value
        End Set
    End Property

    Public ReadOnly Property Rows As Range
        Get
            Return New Range(sheet, sheet.values.Keys.Select(Function(k) k.Item1).DefaultIfEmpty().Max())
        End Get
    End Property

    Public ReadOnly Property Columns As Range
        Get
            Return New Range(sheet, sheet.values.Keys.Select(Function(k) k.Item2).DefaultIfEmpty().Max())
        End Get
    End Property
End Class
