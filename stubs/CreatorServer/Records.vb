' Part of the stand-in for the Evdeza Creator service (see CreatorServer.vb): checks a record's values
' against its form's fields and stores it as a record element, its values as attributes named by
' the fields' link names.
Module Records
    ''' <summary>
    ''' Adds a record ("add"), or ("addorupdate") updates the records whose field criteriaColumn equals
    ''' the record's value of field valueColumn, adding it when none does unless updateRecord is true.
    ''' Answers why the record was refused, or "".
    ''' </summary>
    Function Store(ByVal app As XmlElement, ByVal form As XmlElement, ByVal kind As String, ByVal values As Dictionary(Of String, String), ByVal p As Dictionary(Of String, String)) As String
        Dim targets As New List(Of XmlElement)
        If kind = "addorupdate" Then
            Dim wanted As String = If(values.ContainsKey(p("valueColumn")), values(p("valueColumn")), "")
            targets = form.SelectNodes("record").Cast(Of XmlElement).Where(Function(r) r.GetAttribute(p("criteriaColumn")) = wanted).ToList()
            If targets.Count = 0 AndAlso p.ContainsKey("updateRecord") AndAlso p("updateRecord") = "true" Then
                Return "No record has " & wanted & " in " & p("criteriaColumn") & "."
            End If
        End If
        If targets.Count = 0 Then
            targets.Add(app.OwnerDocument.CreateElement("record"))
        End If
        For Each record As XmlElement In targets
            Dim failure As String = Check(app, form, record, values)
            If failure <> "" Then
                Return failure
            End If
        Next
        For Each record As XmlElement In targets
            For Each field As XmlElement In form.SelectNodes("field")
                If values.ContainsKey(field.GetAttribute("link")) Then
                    record.SetAttribute(field.GetAttribute("link"), values(field.GetAttribute("link")))
                End If
            Next
            If record.ParentNode Is Nothing Then
                form.AppendChild(record)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' A number field takes whole numbers, a decimal or currency field numbers, a date field a date
    ''' in the application's date format, a checkbox true or false, a lookup a value that its parent
    ''' form holds, a unique field no value that another record holds, a must-have field a value.
    ''' </summary>
    Private Function Check(ByVal app As XmlElement, ByVal form As XmlElement, ByVal record As XmlElement, ByVal values As Dictionary(Of String, String)) As String
        Dim format As String = app.GetAttribute("dateformat")
        For Each field As XmlElement In form.SelectNodes("field")
            Dim link As String = field.GetAttribute("link")
            Dim name As String = field.GetAttribute("name")
            Dim value As String = If(values.ContainsKey(link), values(link), record.GetAttribute(link))
            Dim valid As Boolean = True
            Select Case field.GetAttribute("type")
                Case "number"
                    valid = Long.TryParse(value, 0L)
                Case "decimal", "USD", "Percentage"
                    valid = Decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, 0D)
                Case "date", "datetime"
                    valid = Date.TryParseExact(value, If(field.GetAttribute("type") = "date", format, format & " HH:mm:ss"), CultureInfo.InvariantCulture, DateTimeStyles.None, Nothing)
                Case "checkbox"
                    valid = Boolean.TryParse(value, False)
            End Select
            If value = "" Then
                If field.GetAttribute("required") = "true" Then
                    Return name & " is required."
                End If
            ElseIf Not valid Then
                Return "Invalid value " & value & " for " & name & "."
            ElseIf field.HasAttribute("lookup") AndAlso Not HasValue(Child(app, "form", "link", field.GetAttribute("lookup").Split("."c)(0)), field.GetAttribute("lookup").Split("."c)(1), value, Nothing) Then
                Return name & ": no " & field.GetAttribute("lookup") & " record holds " & value & "."
            ElseIf field.GetAttribute("unique") = "true" AndAlso HasValue(form, link, value, record) Then
                Return name & ": the value " & value & " already exists."
            End If
        Next
        Return ""
    End Function

    ''' <summary>Whether a record of form other than except holds value in field.</summary>
    Private Function HasValue(ByVal form As XmlElement, ByVal field As String, ByVal value As String, ByVal except As XmlElement) As Boolean
        Return form IsNot Nothing AndAlso form.SelectNodes("record").Cast(Of XmlElement).Any(Function(r) r IsNot except And r.GetAttribute(field) = value)
    End Function
End Module
