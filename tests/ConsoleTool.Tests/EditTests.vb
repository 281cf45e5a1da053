''' <summary>Jobs on an existing application: the store's Shop, made from shop.mdb by ada.</summary>
Public Class EditTests
    Private Shared Function ShopServer(Optional ByVal apps As String = "") As Server
        Dim server As New Server(apps)
        Run(DataPath("shop.mdb"), "ada", "secret", "-n", "Shop")
        Return server
    End Function

    <Fact>
    Public Sub CreateFormAddsTheFormItsReportAndItsRows()
        Using server As Server = ShopServer()
            ' Creating a form inside an existing application: "New Customers" is stored under the
            ' link New_Customers, and the report made with it links back through its form
            ' attribute.
            Assert.Equal("The data has been uploaded to New_Customers form in Shop", Run(DataPath("contacts/contacts.csv"), "ada", "secret", "-e", "Shop", "-n", "New Customers").Trim())
            Assert.Equal({"Ada Lovelace", "Turing, Alan", "Grace Hopper"}, server.Records("Shop", "New_Customers", "Name"))
            Assert.Equal("New_Customers", server.Store().SelectSingleNode("//report[@link='New_Customers_Report']/@form").Value)
        End Using
    End Sub

    <Fact>
    Public Sub AddStoresGoodRowsAndWritesTheRejectedOnesToTheFailureFile()
        Using server As Server = ShopServer()
            ' Only row 4 is accepted: x is not a number and 1 already exists among Shop's
            ' customers, so both go to a failure file beside the input.
            Dim folder As String = CsvFolder("add.csv", "CustomerID,Customer Name" & vbLf & "4,Edsger Dijkstra" & vbLf & "x,Bad Number" & vbLf & "1,Repeat")
            Assert.Equal("The data has not been updated to the customers properly. To view the details of failed records, please refer " & folder & "customers_FailureRec.csv file.",
                         Run(folder & "add.csv", "ada", "secret", "-e", "Shop", "-a", "customers").Trim())
            Assert.Equal({"1", "2", "3", "4"}, server.Records("Shop", "customers", "CustomerID"))
            ' The failure file repeats the header plus a ZC_ERROR column, then each rejected row
            ' with its reason, every field quoted. The folder ends in a backslash, which is turned
            ' into a slash to name the file inside it.
            Assert.Equal({"""CustomerID"",""Customer Name"",""ZC_ERROR""",
                          """x"",""Bad Number"",""Invalid value x for CustomerID.""",
                          """1"",""Repeat"",""CustomerID: the value 1 already exists."""},
                         File.ReadAllLines(folder.Replace("\", "/") & "customers_FailureRec.csv"))
            Assert.NotEqual(0, server.Store().SelectNodes("/store/error").Count)
            ' The same file against an unknown application link and then an unknown form link is
            ' refused with a separate message for each.
            Assert.Equal("Please specify valid application name", Run(folder & "add.csv", "ada", "secret", "-e", "Nope", "-a", "customers").Trim())
            Assert.Equal("Please specify valid form name", Run(folder & "add.csv", "ada", "secret", "-e", "Shop", "-a", "nope").Trim())
        End Using
    End Sub

    <Fact>
    Public Sub ASharedUserAddsToTheOwnersFormOnlyUnderTheOwnersName()
        ' User ada owns Team and shares it with bob, who is seeded with no application of his own.
        Using server As New Server("<app owner=""ada"" link=""Team"" name=""Team"" id=""900"" dateformat=""dd-MMM-yyyy""><share user=""bob""/>" &
                                   "<form link=""members"" name=""Members""><field link=""Name"" name=""Name"" type=""text""/></form></app>")
            Dim file As String = DataPath("contacts/contacts.csv")
            ' The -o owner must be the application's owner: naming carol is refused, while naming
            ' ada stores the rows.
            Assert.Equal("Permission Denied To Add Record(s).", Run(file, "bob", "pw", "-e", "Team", "-a", "members", "-o", "carol").Trim())
            Assert.Equal("The data has been uploaded to members form in Team", Run(file, "bob", "pw", "-e", "Team", "-a", "members", "-o", "ada").Trim())
            Assert.Equal({"Ada Lovelace", "Turing, Alan", "Grace Hopper"}, server.Records("Team", "members", "Name"))
            ' An application that bob creates is his own, whoever owns the others he sees.
            Assert.Equal(Server.Created, Run(file, "bob", "pw", "-n", "Mine").Trim())
            Assert.Equal({"Ada Lovelace", "Turing, Alan", "Grace Hopper"}, server.Records("Mine", "contacts", "Name"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateChangesTheMatchingRecords()
        Using server As Server = ShopServer()
            Dim folder As String = CsvFolder("update.csv", "CustomerID,Email" & vbLf & "1,ada@new.org")
            ' The arguments after -u are the form link, the criteria field link and the file
            ' column matched against it, so only customer 1's Email changes.
            Assert.Equal("The data has been uploaded to customers form in Shop", Run(folder & "update.csv", "ada", "secret", "-e", "Shop", "-u", "customers", "CustomerID", "CustomerID").Trim())
            Assert.Equal({"ada@new.org", "alan@example.org", "grace@example.org"}, server.Records("Shop", "customers", "Email"))
            ' A wrong criteria field and a wrong file column each give their own message.
            Assert.Equal("Please specify valid criteria field name", Run(folder & "update.csv", "ada", "secret", "-e", "Shop", "-u", "customers", "Nope", "CustomerID").Trim())
            Assert.Equal("Please specify valid column name", Run(folder & "update.csv", "ada", "secret", "-e", "Shop", "-u", "customers", "CustomerID", "Nope").Trim())
        End Using
    End Sub

    <Fact>
    Public Sub AddOrUpdateChangesTheMatchingRecordsAndAddsTheOthers()
        Using server As Server = ShopServer()
            Dim folder As String = CsvFolder("upsert.csv", "CustomerID,Email" & vbLf & "2,alan@new.org" & vbLf & "9,new@example.org")
            ' Row 2 matches and is updated in place, and 9 matches nothing and is appended, so the
            ' ID order shows which path each row took.
            Run(folder & "upsert.csv", "ada", "secret", "-e", "Shop", "-au", "customers", "CustomerID", "CustomerID")
            Assert.Equal({"1", "2", "3", "9"}, server.Records("Shop", "customers", "CustomerID"))
            Assert.Equal({"ada@example.org", "alan@new.org", "grace@example.org", "new@example.org"}, server.Records("Shop", "customers", "Email"))
        End Using
    End Sub
End Class
