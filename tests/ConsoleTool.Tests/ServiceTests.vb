''' <summary>
''' Runs the built console tool end to end against a local server process whose XML store is seeded
''' with users, then checks what the tool printed and what the store now holds. Each test opens a
''' Server in a Using block so the server process is killed afterwards. The Server constructor
''' points the tool's config at the server's port, so it has to exist before any Run call. Inputs
''' come from CsvFolder, which writes named files into a new temp folder and returns it with a
''' trailing backslash, or from DataPath under the test data folder.
''' </summary>
Public Class ServiceTests
    <Fact>
    Public Sub SignInCreatesAnApplicationFromACsvFolderAndDeletesItsToken()
        Using server As New Server()
            Dim folder As String = CsvFolder("contacts.csv", File.ReadAllText(Path.Combine(Bin, "data", "contacts", "contacts.csv")), "notes.csv", "Note" & vbLf & "hello")
            ' A refused sign-in prints only the error message; Trim removes the trailing newline
            ' from the captured output.
            Assert.Equal("Username or Password is incorrect", Run(folder & "contacts.csv", "ada", "wrong", "-n", "Contacts").Trim())
            Assert.Equal(Server.Created, Run(folder & "contacts.csv", "ada", "secret", "-n", "Contacts").Trim())
            Assert.Equal({"Ada Lovelace", "Turing, Alan", "Grace Hopper"}, server.Records("Contacts", "contacts", "Name"))
            Assert.Equal({"hello"}, server.Records("Contacts", "notes", "Note"))
            ' After the run, ada still has exactly one token in the store, the seeded one.
            Assert.Equal({"adatoken"}, server.Store().SelectNodes("//user[@name='ada']/token").Cast(Of XmlNode).Select(Function(t) t.InnerText))
        End Using
    End Sub

    <Fact>
    Public Sub AStoreTokenSignsInAndAnUnknownOneIsRefused()
        Using server As New Server()
            Assert.Equal(Server.Created, Run(DataPath("sales.xlsx"), "-authtoken", "adatoken", "-n", "Sales").Trim())
            Assert.Equal({"1001", "1002", "1003"}, server.Records("Sales", "sales_data", "Order_No"))
            Assert.Equal("Invalid authtoken", Run(DataPath("sales.xls"), "-authtoken", "nope", "-n", "Sales2").Trim())
            ' A count of 1 shows that the refused token added no second application.
            Assert.Equal(1, server.Store().SelectNodes("/store/app").Count)
        End Using
    End Sub

    <Fact>
    Public Sub AnAccessFileBecomesAnApplicationWithParentRowsFirstAndItsNameTaken()
        Using server As New Server()
            Assert.Equal(Server.Created, Run(DataPath("shop.mdb"), "ada", "secret", "-n", "Shop").Trim())
            Assert.Equal({"1", "2", "3"}, server.Records("Shop", "customers", "CustomerID"))
            Assert.Equal({"1", "1", "3"}, server.Records("Shop", "orders", "CustomerID"))
            Assert.Equal("customers.CustomerID", server.Store().SelectSingleNode("//form[@link='orders']/field[@link='CustomerID']/@lookup").Value)
            Assert.Equal("There already exists an application with the same name. Try giving a different name.", Run(DataPath("shop.accdb"), "ada", "secret", "-n", "Shop").Trim())
        End Using
    End Sub

    <Fact>
    Public Sub AFileOfMoreThanSeventyColumnsCreatesNothing()
        Using server As New Server()
            ' Range(1, 71) makes a single header row, c1 to c71, which is one column over the
            ' limit of 70.
            Dim folder As String = CsvFolder("wide.csv", String.Join(",", Enumerable.Range(1, 71).Select(Function(i) "c" & i)))
            ' StartsWith is used because the message goes on past this sentence, and the file name
            ' is printed with "#" where the dot was.
            Assert.StartsWith("Your ""wide#csv"" contains more than 70 columns.", Run(folder & "wide.csv", "ada", "secret", "-n", "Wide"))
            Assert.Equal(0, server.Store().SelectNodes("/store/app").Count)
        End Using
    End Sub
End Class
