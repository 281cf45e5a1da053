' Reads positional command-line arguments, checks the input file through DataObject, and gets an
' auth token, either from a login or straight from the caller. It then sets flags on a
' CreatorAction and prints the result of executeMethod. The shared Util instance creates and
' deletes tokens and logs errors. When a required argument is missing, a usage summary is printed
' and nothing is sent.
Imports System.IO
Imports Microsoft.Office.Interop.Excel

Module Module1
    Dim utility As New Util
    Sub Main()
        ' GetCommandLineArgs puts the executable path at index 0, so the user's first argument is
        ' at index 1. For example, "data.xlsx user pass -e app -a form" gives createNewApp -e,
        ' appLink app, formOperation -a and formLink form, and leaves positions 8 and 9 as empty
        ' strings.
        Dim cmdArr As String() = System.Environment.GetCommandLineArgs
        Dim filePath As String = argsCheck(cmdArr, 1)
        Dim loginUserName As String = argsCheck(cmdArr, 2)
        Dim password As String = argsCheck(cmdArr, 3)
        Dim createNewApp As String = argsCheck(cmdArr, 4)
        Dim appLink As String = argsCheck(cmdArr, 5)
        Dim formOperation As String = argsCheck(cmdArr, 6)
        Dim formLink As String = argsCheck(cmdArr, 7)
        Dim criteriaField As String = argsCheck(cmdArr, 8)
        Dim valueColumn As String = argsCheck(cmdArr, 9)

        ' A version flag is only recognised in the first position, and the other arguments are
        ' then ignored.
        If filePath = "-v" Or filePath = "-version" Then
            versionDisplay()
        Else
            Dim tokenSupplied As Boolean = False
            ' When the file, user name or password is empty, the usage lines are printed and no
            ' file is read.
            If filePath <> "" And loginUserName <> "" And password <> "" Then

                Dim reader As New DataObject(filePath)
                If reader.fileUploadError <> "" Then
                    Console.WriteLine(reader.fileUploadError)
                Else
                    Dim token As String = ""
                    ' With -authtoken as the user name, the third argument is used as the token
                    ' and no login request is made.
                    If loginUserName = "-authtoken" Then
                        tokenSupplied = True
                        token = password
                    Else
                        token = utility.generateAuthToken(loginUserName, password)
                    End If
                    If token <> "" Then
                        Dim createObj As New CreatorAction(reader, token)
                        ' Without one of these flags and an application name, no action runs, but
                        ' the token cleanup below still happens. The -e flag leaves createNewApp
                        ' and uploadRec at the action's own values.
                        If (createNewApp = "-n" Or createNewApp = "-e") And appLink <> "" Then
                            If createNewApp = "-n" Then
                                createObj.createNewApp = True
                                createObj.uploadRec = False
                            End If
                            createObj.appName = appLink

                            ' Without a valid operation flag and a form name, only the application
                            ' settings apply, so "-n appname" executes with createNewApp set.
                            If (formOperation = "-a" Or formOperation = "-u" Or formOperation = "-au" Or formOperation = "-n") And formLink <> "" Then

                                ' -n has no case of its own and falls into Case Else, so a new
                                ' form is paired with the add operation type.
                                Select Case formOperation
                                    Case "-u"
                                        createObj.operationType = "update"
                                    Case "-au"
                                        createObj.operationType = "addorupdate"
                                    Case Else
                                        createObj.operationType = "add"
                                End Select

                                ' The owner is only taken when -o is in the criteria position.
                                ' After -a without -o, the later positions are ignored.
                                If formOperation = "-a" And criteriaField = "-o" And valueColumn <> "" Then
                                    createObj.sharedBy = valueColumn
                                    createObj.isSharedUser = True
                                ElseIf formOperation = "-u" Or formOperation = "-au" Then
                                    createObj.criteriaField = criteriaField
                                    createObj.valueColumn = valueColumn
                                ElseIf formOperation = "-n" Then
                                    createObj.createNewFrm = True
                                    createObj.loginUserName = loginUserName
                                End If
                                createObj.formName = formLink
                            End If
                            Console.WriteLine(createObj.executeMethod())
                        End If
                        ' Only a token generated from this login is deleted, whether or not an
                        ' action ran. A token supplied by the caller stays valid.
                        If Not tokenSupplied Then
                            utility.deleteAuthtoken(token)
                        End If
                    Else
                        If tokenSupplied Then
                            Console.WriteLine("Please specify valid authToken")
                        Else
                            Console.WriteLine("Username or Password is incorrect")
                        End If
                    End If
                End If
            Else
                Console.WriteLine("Create New Application    - zohocreator.exe filepath username password -n appname")
                Console.WriteLine("Create New Form           - zohocreator.exe filepath username password -e applinkname -n formname")
                Console.WriteLine("Add Record                - zohocreator.exe filepath username password -e applinkname -a formlinkname")
                Console.WriteLine("Add Record (Shared Users) - zohocreator.exe filepath username password -e applinkname -a formlinkname -o ownername")
                Console.WriteLine("Update Record             - zohocreator.exe filepath username password -e applinkname -u formlinkname fieldlinkname filecolumnname")
                Console.WriteLine("Add Or Update             - zohocreator.exe filepath username password -e applinkname -au formlinkname fieldlinkname filecolumnname")
            End If
        End If
    End Sub

    Private Sub versionDisplay()
        Dim title As String
        ' When the assembly title is empty, the assembly name without its extension is shown.
        If My.Application.Info.Title <> "" Then
            title = My.Application.Info.Title
        Else
            title = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If
        Console.WriteLine(String.Format("About {0}", title))
        Console.WriteLine(My.Application.Info.ProductName)
        Console.WriteLine(String.Format("Version {0}", My.Application.Info.Version.ToString))
        Console.WriteLine(My.Application.Info.Copyright)
        Console.WriteLine(My.Application.Info.CompanyName)
    End Sub

    ''' <summary>
    ''' Returns an empty string for any position past the supplied arguments, so Main can test each
    ''' option with &lt;&gt; "" instead of checking the count.
    ''' </summary>
    Private Function argsCheck(ByVal args As String(), ByVal index As Integer)
        Dim arg As String = ""
        Try
            If args.Length > index Then
                arg = args(index)
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
            utility.writeToErrorLog(ex.Message, ex.ToString)
        End Try
        Return arg
    End Function

End Module
