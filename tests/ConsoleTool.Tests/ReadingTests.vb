Imports System.Reflection
Imports ConsoleTool

Public Class ReadingTests
    ''' <summary>
    ''' Formats a form's fields as "name:type", using only the first fldcount entries of flddt.
    ''' </summary>
    Private Shared Function Fields(ByVal form As DataObject.Form) As String()
        Return form.flddt.Take(form.fldcount).Select(Function(f) f.fldname & ":" & f.datatype).ToArray()
    End Function

    ''' <summary>
    ''' Both Access formats must read into the same two forms: customers with its key, and orders
    ''' whose CustomerID becomes a lookup on it.
    ''' </summary>
    <Theory, InlineData("shop.mdb"), InlineData("shop.accdb")>
    Public Sub AccessTablesBecomeFormsWithKeysLookupsDefaultsAndRows(ByVal file As String)
        Dim reader As New DataObject(DataPath(file))
        Assert.Equal("", reader.fileUploadError)
        Assert.Equal(2, reader.frmcount)
        Assert.Equal({"CustomerID:Number", "Customer_Name:Single", "Email:Single", "Joined:Date Time", "Active:Decision", "Credit:Currency"}, Fields(reader.frm(0)))
        Assert.True(reader.frm(0).flddt(0).prim)
        Assert.Equal({"OrderID:Number", "CustomerID:Lookup", "Total:Decimal", "Order_Date:Date Time", "Notes:Single"}, Fields(reader.frm(1)))
        ' The generated script carries the key as unique, the lookup as a values source, the
        ' stored default true, and the description with its space encoded as %20.
        Dim script As String = reader.genrateDS().ToString()
        Assert.Contains("unique CustomerID", script)
        Assert.Contains("values  = customers.CustomerID", script)
        Assert.Contains("defaultvalue  =   true", script)
        Assert.Contains("tooltip      =""Contact%20e-mail""", script)
        Assert.Equal(3, reader.ds.Tables("customers").Rows.Count)
        Assert.Equal(3, reader.ds.Tables("orders").Rows.Count)
        ' As CreatorAction.transferdata does: child forms leave fkey, and tablehierarchy puts them
        ' back after their parents.
        reader.fkey.Remove("orders")
        reader.tablehierarchy()
        Assert.Equal({"customers", "orders"}, reader.fkey.ToArray())
    End Sub

    <Theory, InlineData("sales.xlsx"), InlineData("sales.xls")>
    Public Sub AWorkbookSheetBecomesOneFormAndItsEmptySheetIsSkipped(ByVal file As String)
        Dim reader As New DataObject(DataPath(file))
        Assert.Equal(1, reader.frmcount)
        Assert.Equal("sales_data", reader.frm(0).formname)
        ' Workbook numbers arrive as Double, the first kind tried for sheets, so Order_No and
        ' Amount are Decimal, whereas the CSV reader tries Integer first and gives Age as Number.
        Assert.Equal({"Order_No:Decimal", "Customer:Single", "Amount:Decimal", "Order_Date:Date Time", "Paid:Decision"}, Fields(reader.frm(0)))
        Assert.Equal(3, reader.ds.Tables("sales_data").Rows.Count)
    End Sub

    <Fact>
    Public Sub ACsvFileBecomesOneFormWithQuotedFieldsKept()
        Dim reader As New DataObject(DataPath("contacts/contacts.csv"))
        Assert.Equal("contacts", reader.frm(0).formname)
        Assert.Equal({"Name:Single", "Email:Single", "Age:Number", "Joined:Date Time"}, Fields(reader.frm(0)))
        Dim rows As DataRowCollection = reader.ds.Tables("contacts").Rows
        Assert.Equal(3, rows.Count)
        ' The second row's quoted name keeps its comma and stays a single value.
        Assert.Equal("Turing, Alan", rows(1)(0))
    End Sub

    <Fact>
    Public Sub AMissingWorkbookIsReportedAsInUse()
        ' A workbook that does not exist yields the same message as one held by another user.
        Assert.StartsWith("Cannot Import database: It is being used by another person.", New DataObject(DataPath("missing.xlsx")).fileUploadError)
    End Sub

    <Fact>
    Public Sub NamesAreCleanedAndKeptApartAndWideTablesListed()
        ' Both files sit in one folder, and opening wide.csv reads every CSV there, so frm(0)
        ' comes from the file whose name sorts first, "2023 Sales Data!" becoming sales_data.
        Dim folder As String = CsvFolder("2023 Sales Data!.csv", "Unit Price ($),Unit_Price,Unit Price!,date,123" & vbLf & "1,2,3,4,5",
                                         "wide.csv", String.Join(",", Enumerable.Range(1, 71).Select(Function(i) "c" & i)))
        Dim reader As New DataObject(folder & "wide.csv")
        Assert.Equal("sales_data", reader.frm(0).formname)
        ' Three names that clean to Unit_Price are kept apart by numbers, date becomes Udate, and
        ' the all-digit 123 becomes text.
        Assert.Equal({"Unit_Price", "Unit_Price1", "Unit_Price2", "Udate", "text"}, reader.frm(0).flddt.Take(5).Select(Function(f) f.fldname))
        ' The file is listed under the CSV reader's table name wide#csv because it has 71 columns.
        Assert.Equal({"wide#csv"}, reader.fieldLimit.ToArray())
        ' Form names: a reserved word gets "_form"; a clash gets a number, or its last digit raised.
        reader.createform("order", 0)
        Assert.Equal("order_form", reader.createfrm)
        reader.createform("Sales_Data", 1)
        ' Sales_Data clashes with the existing sales_data despite the different case, so it takes
        ' a 1.
        Assert.Equal("Sales_Data1", reader.createfrm)
        reader.frm(0).formname = "q9"
        ' A name that already ends in a digit has that digit raised, so 9 becomes 10 rather than
        ' gaining another digit.
        reader.createform("q9", 1)
        Assert.Equal("q10", reader.createfrm)
    End Sub

    ''' <summary>Forms named by their fields, with relations "child.field parent.field".</summary>
    Private Shared Function Related(ByVal forms As String(), ByVal relations As String()) As DataObject
        ' Builds a DataObject by hand from "form.field.field" strings, so "orders.id.cust" gives
        ' form orders with fields id and cust, then runs lookupFieldCheck and then renamerelation.
        Dim reader As New DataObject("none.txt")
        reader.frm = forms.Select(Function(f) New DataObject.Form(f.Split("."c)(0), f.Split("."c).Length - 1) With {.formname = f.Split("."c)(0)}).ToArray()
        reader.frmcount = forms.Length
        For Each form As DataObject.Form In reader.frm
            Dim names As String() = forms.First(Function(f) f.StartsWith(form.formname & ".")).Split("."c)
            For i As Integer = 0 To form.fldcount - 1
                form.flddt(i) = New DataObject.Form.field With {.disname = names(i + 1), .fldname = names(i + 1), .datatype = "Single"}
            Next
        Next
        ' Each relation such as "orders.cust customers.id" splits on space and dot into child
        ' form, child field, parent form and parent field.
        reader.rel = relations.Select(Function(r) New DataObject.relation With {.chilform = r.Split(" "c, "."c)(0), .childfield = r.Split(" "c, "."c)(1), .parentform = r.Split(" "c, "."c)(2), .parentfield = r.Split(" "c, "."c)(3)}).ToArray()
        reader.sno = relations.Length
        ' temprel gets sno+1 slots, and the private childFieldList is set through reflection to
        ' each relation's child form name before the two steps run.
        ReDim reader.temprel(reader.sno)
        GetType(DataObject).GetField("childFieldList", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(reader, New ArrayList(relations.Select(Function(r) r.Split(" "c)(0)).ToArray()))
        For Each step1 As String In {"lookupFieldCheck", "renamerelation"}
            GetType(DataObject).GetMethod(step1, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(reader, Nothing)
        Next
        Return reader
    End Function

    <Fact>
    Public Sub LookupsThatWouldChainOrCycleAreTurnedOff()
        ' c.z would look up b.y, which is itself a lookup on a.x, so c's lookup is turned off and
        ' its relation's child cleared while b's lookup stays.
        Dim chain As DataObject = Related({"a.x", "b.y", "c.z"}, {"c.z b.y", "b.y a.x"})
        Assert.Equal({"Lookup", "Single"}, {chain.frm(1).flddt(0).datatype, chain.frm(2).flddt(0).datatype})
        Assert.Equal("", chain.rel(0).chilform)
        ' In the cycle from orders.cust to customers.id and from customers.lastorder to orders.id,
        ' the first relation is cleared and orders.cust goes back to Single.
        Dim cycle As DataObject = Related({"customers.id.lastorder", "orders.id.cust"}, {"orders.cust customers.id", "customers.lastorder orders.id"})
        Assert.Equal({"Lookup", "Single"}, {cycle.frm(0).flddt(1).datatype, cycle.frm(1).flddt(1).datatype})
        Assert.Equal({"", "customers"}, cycle.rel.Select(Function(r) r.chilform))
        ' Three levels, the first relation's child the parent of the second: no cycle, both stay.
        Dim levels As DataObject = Related({"customers.id", "orders.id.cust", "items.order"}, {"orders.cust customers.id", "items.order orders.id"})
        Assert.Equal({"Lookup", "Lookup"}, {levels.frm(1).flddt(1).datatype, levels.frm(2).flddt(0).datatype})
        Assert.Equal({"orders", "items"}, levels.rel.Select(Function(r) r.chilform))
    End Sub
End Class
