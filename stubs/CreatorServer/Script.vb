' Part of the stand-in for the Evdeza Creator service (see CreatorServer.vb): reads the application,
' form and report scripts that DataObject writes into the store's app element.
Imports System.Text.RegularExpressions

Module Script
    ''' <summary>
    ''' Adds the script's forms (with their fields: display name, type, unique, must have, lookup
    ''' "form.field") and reports to app, and sets app's name, link name and date format from an
    ''' application script. Answers the reason when the script cannot be added, else "".
    ''' </summary>
    Function Parse(ByVal text As String, ByVal app As XmlElement) As String
        Dim depth As Integer = 0, blockDepth As Integer = -1
        Dim block As XmlElement = Nothing, field As XmlElement = Nothing, inField As Boolean = False
        For Each raw As String In text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim line As String = Regex.Replace(raw.Trim(), "\s+", " ")
            Dim words As String() = line.Split(" "c)
            Dim key As String = If(line.Contains("="), line.Remove(line.IndexOf("=")).Trim().ToLower(), "")
            Dim value As String = If(line.Contains("="), line.Substring(line.IndexOf("=") + 1).Trim().Trim(""""c, "'"c), "")
            Dim application As Match = Regex.Match(line, "^application ""(.*)""$")
            If line = "{" Then
                depth += 1
            ElseIf line = "}" Then
                depth -= 1
                block = If(depth = blockDepth, Nothing, block)
            ElseIf line = "(" Or line = ")" Then
                inField = line = "("
                field = If(inField, field, Nothing)
            ElseIf application.Success Then
                app.SetAttribute("name", application.Groups(1).Value)
                app.SetAttribute("link", application.Groups(1).Value.Replace(" ", "_"))
            ElseIf key = "date format" Then
                app.SetAttribute("dateformat", value)
            ElseIf (words(0) = "form" Or words(0) = "List") And words.Length = 2 Then
                If Child(app, "*", "link", words(1)) IsNot Nothing Then
                    Return "A form or report named " & words(1) & " already exists."
                End If
                block = CType(app.AppendChild(app.OwnerDocument.CreateElement(If(words(0) = "form", "form", "report"))), XmlElement)
                block.SetAttribute("link", words(1))
                blockDepth = depth
            ElseIf block Is Nothing Then
            ElseIf line.StartsWith("show all rows from ") Then
                If Child(app, "form", "link", words(4)) Is Nothing Then
                    Return "There is no form named " & words(4) & "."
                End If
                block.SetAttribute("form", words(4))
            ElseIf key = "displayname" Or key = "type" Then
                Call If(field, block).SetAttribute(If(key = "type", "type", "name"), value)
            ElseIf key = "values" And field IsNot Nothing And Regex.IsMatch(value, "^\w+\.\w+$") Then
                field.SetAttribute("lookup", value)
            ElseIf key = "" And Not inField And block.Name = "form" Then
                field = CType(block.AppendChild(app.OwnerDocument.CreateElement("field")), XmlElement)
                field.SetAttribute("link", words.Last())
                field.SetAttribute("unique", words.Contains("unique").ToString().ToLower())
                field.SetAttribute("required", words.Contains("must").ToString().ToLower())
            End If
        Next
        Return If(app.HasAttribute("link"), "", "The script names no application.")
    End Function
End Module
