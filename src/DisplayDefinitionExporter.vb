' Builds an Excel workbook from an embedded template. The workbook gets one column per custom
' property of the supplied GEM classes, and per-row validation that depends on which Linked GEM
' the user picks in column A. Save reads the class definitions once to decide the header columns.
' It then writes hidden helper columns to the right of the visible ones: the Linked GEM list,
' per-property presence flags, dropdown choice ranges, numeric type codes and a metadata table.
' The conditional formats and validation formulas look these up with INDEX/MATCH against column A,
' so the helper columns must be written before the formulas that name their letters.
Imports System.IO
Imports System.Reflection
Imports ClosedXML.Excel

Public NotInheritable Class DisplayDefinitionExporter
    Private Const DeviceInformationSheetName As String = "Device Information"
    ''' <summary>
    ''' Row 1 holds headers, so per-class and per-choice data starts on row 2; the validated input
    ''' area runs from this row to row 1001.
    ''' </summary>
    Private Const DataStartRow As Integer = 2

    ''' <summary>
    ''' Writes the workbook to filePath. An empty class list writes the untouched template. A
    ''' property name that is a Bool or Selection type in one class but another type in a different
    ''' class throws InvalidOperationException before the file is saved.
    ''' </summary>
    Public Shared Sub Save(filePath As String,
                           gemClasses As IEnumerable(Of GemClassDefinition))
        Dim assembly = GetType(DisplayDefinitionExporter).Assembly
        Dim resources = assembly.GetManifestResourceNames()
        ' The template is found by a case-insensitive exact name match; anything other than
        ' exactly one match stops the export before filePath is touched.
        Dim templateResources = resources.Where(Function(name) name.Equals(
            "DVLiveDisplays.DisplayDefinition.xlsx",
            StringComparison.OrdinalIgnoreCase)).ToList()
        If templateResources.Count <> 1 Then
            Throw New InvalidOperationException(
                "Expected one embedded resource DVLiveDisplays.DisplayDefinition.xlsx. " &
                "Check the template filename and Build Action.")
        End If

        Dim gemClassList = gemClasses.ToList()
        Using templateStream = assembly.GetManifestResourceStream(templateResources(0))
            If templateStream Is Nothing Then
                Throw New InvalidOperationException("Unable to read the embedded Excel template.")
            End If

            ' With no classes there is nothing to lay out, so the template bytes are copied
            ' verbatim; Return leaves both Using blocks, disposing the output and template
            ' streams.
            If gemClassList.Count = 0 Then
                Using output = New FileStream(filePath, FileMode.Create, FileAccess.Write)
                    templateStream.CopyTo(output)
                    Return
                End Using
            End If

            Using workbook = New XLWorkbook(templateStream)
                Dim sheet = workbook.Worksheet(DeviceInformationSheetName)
                Dim genericCustomPropertyNames As New List(Of String)()
                Dim controlledCustomPropertyNames As New List(Of String)()
                Dim genericNames As New HashSet(Of String)(StringComparer.Ordinal)
                Dim controlledNames As New HashSet(Of String)(StringComparer.Ordinal)

                ' Splits property names into two ordered, de-duplicated lists: ControlTagName
                ' properties and all others. The first-seen order across classes decides the
                ' column order.
                For Each gemClass In gemClassList
                    For Each propertyDefinition In gemClass.Properties
                        If propertyDefinition.PropertyType = "ControlTagNameCustomPropertyDef" Then
                            If genericNames.Add(propertyDefinition.Name) Then
                                genericCustomPropertyNames.Add(propertyDefinition.Name)
                            End If
                        ElseIf controlledNames.Add(propertyDefinition.Name) Then
                            controlledCustomPropertyNames.Add(propertyDefinition.Name)
                        End If
                    Next
                Next
                ' Only the first ControlTagName property takes over the template's column B
                ' header; if there is none, B1 keeps the template text and column B gets no
                ' validation.
                If genericCustomPropertyNames.Count > 0 Then
                    sheet.Cell(1, 2).Value = genericCustomPropertyNames(0)
                End If

                Dim headerColumns As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
                If genericCustomPropertyNames.Count > 0 Then
                    headerColumns.Add(genericCustomPropertyNames(0), 2)
                End If
                ' Column 5 is where added property columns begin, so columns 3 and 4 keep whatever
                ' the template has. For example, with generic names [G1] and others [C1, C2], G1
                ' maps to column 2, C1 to 5, C2 to 6, and nextCustomColumn ends at 7.
                Dim nextCustomColumn = 5
                For Each customPropertyName In genericCustomPropertyNames.Skip(1).Concat(controlledCustomPropertyNames)
                    ' A name that is a ControlTagName property in one class and another type in
                    ' another class appears in both lists; this keeps it to one column.
                    If headerColumns.ContainsKey(customPropertyName) Then Continue For

                    sheet.Cell(1, nextCustomColumn).Value = customPropertyName
                    sheet.Cell(1, nextCustomColumn).Style = sheet.Cell(1, 2).Style
                    sheet.Column(nextCustomColumn).Width = Math.Max(sheet.Column(2).Width, 18R)
                    headerColumns.Add(customPropertyName, nextCustomColumn)
                    nextCustomColumn += 1
                Next

                ' Helper columns start two past the last property column, leaving a gap. In the
                ' example above, the Linked GEM list goes in column 9 (I), rows 2 to 3 for two
                ' classes.
                Dim linkedGemChoiceColumn = nextCustomColumn + 2
                sheet.Cell(1, linkedGemChoiceColumn).Value = "Linked GEM choices"
                For index As Integer = 0 To gemClassList.Count - 1
                    sheet.Cell(DataStartRow + index, linkedGemChoiceColumn).Value =
                        gemClassList(index).LinkedGem
                Next

                Dim linkedGemChoiceRows = sheet.Range(DataStartRow, linkedGemChoiceColumn,
                                                      gemClassList.Count + 1,
                                                      linkedGemChoiceColumn)
                ' Column A rows 2 to 1001 may only hold a Linked GEM from the hidden list. Every
                ' lookup formula below matches $A2 against that same list, so a row's class is
                ' identified by its position in gemClassList.
                Dim linkedGemValidation = sheet.Range("A2:A1001").CreateDataValidation()
                linkedGemValidation.List(linkedGemChoiceRows)
                linkedGemValidation.IgnoreBlanks = True
                linkedGemValidation.InCellDropdown = True
                linkedGemValidation.ShowErrorMessage = True
                linkedGemValidation.ErrorStyle = XLErrorStyle.Stop
                linkedGemValidation.ErrorTitle = "Invalid Linked GEM"
                linkedGemValidation.ErrorMessage = "Select a GEM Class from the dropdown."
                sheet.Column(linkedGemChoiceColumn).Hide()

                ' One hidden flag column per property column follows the Linked GEM list: 1 if the
                ' class at that row defines the property, else 0. In the example, columns 10, 11
                ' and 12 hold the flags for G1, C1 and C2.
                Dim validationDataColumn = linkedGemChoiceColumn + 1
                Dim linkedGemRangeColumn = sheet.Column(linkedGemChoiceColumn).ColumnLetter()
                Dim linkedGemRange = "$" & linkedGemRangeColumn & "$2:$" & linkedGemRangeColumn &
                                     "$" & (gemClassList.Count + 1).ToString()
                For Each customPropertyColumn In headerColumns
                    sheet.Cell(1, validationDataColumn).Value = customPropertyColumn.Key

                    For rowIndex As Integer = 0 To gemClassList.Count - 1
                        Dim gemClass = gemClassList(rowIndex)
                        Dim propertyExists =
                            gemClass.Properties.Any(Function(p) String.Equals(
                                p.Name, customPropertyColumn.Key, StringComparison.Ordinal))
                        sheet.Cell(rowIndex + DataStartRow,
                                   validationDataColumn).Value = If(propertyExists, 1, 0)
                    Next

                    Dim flagRangeColumn = sheet.Column(validationDataColumn).ColumnLetter()
                    Dim flagRange = "$" & flagRangeColumn & "$2:$" & flagRangeColumn &
                                    "$" & (gemClassList.Count + 1).ToString()
                    ' The cell is greyed when the row's Linked GEM lacks the property. An empty or
                    ' unknown Linked GEM makes MATCH fail, IFERROR yields 0, and the cell is
                    ' greyed too. With duplicate Linked GEM names, MATCH uses the first one.
                    Dim conditionalFormat = "IFERROR(INDEX(" & flagRange & ",MATCH($A2," &
                                            linkedGemRange & ",0)),0)=0"
                    sheet.Range(DataStartRow, customPropertyColumn.Value, 1001,
                                customPropertyColumn.Value).AddConditionalFormat().WhenIsTrue(conditionalFormat) _
                        .Fill.SetBackgroundColor(XLColor.FromHtml("#D9D9D9"))
                    sheet.Column(validationDataColumn).Hide()
                    validationDataColumn += 1
                Next

                ' A column gets a single validation rule, either a dropdown or a numeric check.
                ' Mixing list types (Bool, Selection) with any other type for the same name is
                ' therefore rejected before any dropdown or numeric rule is added.
                For Each headerColumn In headerColumns
                    Dim matchingProperties = gemClassList.SelectMany(Function(gem) gem.Properties) _
                        .Where(Function(p) p.Name = headerColumn.Key)
                    Dim propertyTypes = matchingProperties.Select(Function(p) p.PropertyType) _
                        .Distinct(StringComparer.Ordinal).ToList()
                    Dim hasListType = propertyTypes.Any(Function(t) t = "BoolCustomPropertyDef" _
                                                           OrElse t = "SelectionCustomPropertyDef")
                    Dim hasNonListType = propertyTypes.Any(Function(t) t <> "BoolCustomPropertyDef" _
                                                           AndAlso t <> "SelectionCustomPropertyDef")
                    If hasListType AndAlso hasNonListType Then
                        Throw New InvalidOperationException(
                            "Property '" & headerColumn.Key & "' has incompatible types across " &
                            "GEM Classes: " & String.Join(", ", propertyTypes) & ". It cannot " &
                            "share one Excel validation rule.")
                    End If
                Next

                ' The first column after the flags is left empty and hidden. Its one-cell range,
                ' such as $M$2:$M$2 in the example, is the fallback list for rows whose class
                ' offers no choices, so the dropdown shows nothing to pick.
                Dim controlledDataColumn = validationDataColumn
                Dim selectionListData = sheet.Column(controlledDataColumn).ColumnLetter()
                Dim selectionListRange = "$" & selectionListData & "$2:$" & selectionListData & "$2"
                sheet.Column(controlledDataColumn).Hide()
                controlledDataColumn += 1

                ' Only property names that are Bool or Selection in at least one class get a
                ' dropdown.
                For Each headerColumn In headerColumns
                    If Not gemClassList.Any(Function(g) g.Properties.Any(
                        Function(p) p.Name = headerColumn.Key AndAlso
                                    (p.PropertyType = "BoolCustomPropertyDef" OrElse
                                     p.PropertyType = "SelectionCustomPropertyDef"))) Then Continue For

                    ' This hidden column holds, for each class row, a range address as text.
                    ' INDIRECT later turns that text into the list the dropdown shows for the
                    ' Linked GEM picked in column A.
                    Dim dropdownResultColumn = controlledDataColumn
                    sheet.Cell(1, dropdownResultColumn).Value = headerColumn.Key &
                        " dropdown range"
                    controlledDataColumn += 1

                    For rowIndex As Integer = 0 To gemClassList.Count - 1
                        Dim propertyDefinition = gemClassList(rowIndex).Properties _
                            .FirstOrDefault(Function(p) p.Name = headerColumn.Key)
                        ' Choices stay empty when the class lacks the property or has it under
                        ' another type. A Selection property with no options also leaves it empty;
                        ' all three cases fall back to the empty range. Selection labels are
                        ' de-duplicated by display name, keeping first-seen order.
                        Dim choices As New List(Of String)()
                        If propertyDefinition IsNot Nothing Then
                            Select Case propertyDefinition.PropertyType
                                Case "BoolCustomPropertyDef"
                                    choices.Add("True")
                                    choices.Add("False")
                                Case "SelectionCustomPropertyDef"
                                    choices.AddRange(propertyDefinition.Options _
                                        .Select(Function(o) o.DisplayName) _
                                        .Distinct(StringComparer.Ordinal))
                            End Select
                        End If

                        If choices.Count = 0 Then
                            sheet.Cell(rowIndex + DataStartRow,
                                       dropdownResultColumn).Value = selectionListRange
                        Else
                            ' Each class with choices gets its own hidden column, headed
                            ' LinkedGem.PropertyName, with the choices from row 2 down. Bool gives
                            ' True and False in rows 2 to 3, so the stored range is $X$2:$X$3 for
                            ' that column's letter X.
                            Dim choiceListColumn = controlledDataColumn
                            sheet.Cell(1, choiceListColumn).Value = gemClassList(rowIndex).LinkedGem &
                                "." & headerColumn.Key
                            For choiceIndex As Integer = 0 To choices.Count - 1
                                sheet.Cell(choiceIndex + DataStartRow,
                                           choiceListColumn).Value = choices(choiceIndex)
                            Next

                            Dim choiceListColumnLetter = sheet.Column(choiceListColumn).ColumnLetter()
                            sheet.Cell(rowIndex + DataStartRow, dropdownResultColumn).Value =
                                "$" & choiceListColumnLetter & "$2:$" & choiceListColumnLetter &
                                "$" & (choices.Count + 1).ToString()
                            sheet.Column(choiceListColumn).Hide()
                            controlledDataColumn += 1
                        End If
                    Next

                    Dim resultRangeColumn = sheet.Column(dropdownResultColumn).ColumnLetter()
                    Dim resultRange = "$" & resultRangeColumn & "$2:$" & resultRangeColumn &
                                      "$" & (gemClassList.Count + 1).ToString()
                    ' The formula looks up the range text for the row's Linked GEM, falls back to
                    ' the empty range on no match, and INDIRECT resolves it. $A2 is relative, so
                    ' each row of the range uses its own column A.
                    Dim listSource = "INDIRECT(IFERROR(INDEX(" & resultRange & ",MATCH($A2," &
                                     linkedGemRange & ",0)),""" & selectionListRange & """))"
                    Dim dropdownValidation =
                        sheet.Range(DataStartRow, headerColumn.Value, 1001,
                                    headerColumn.Value).CreateDataValidation()
                    dropdownValidation.List(listSource)
                    dropdownValidation.IgnoreBlanks = True
                    dropdownValidation.InCellDropdown = True
                    dropdownValidation.ShowErrorMessage = True
                    dropdownValidation.ErrorStyle = XLErrorStyle.Stop
                    dropdownValidation.ErrorTitle = "Invalid property value"
                    dropdownValidation.ErrorMessage =
                        "Select a value valid for the Linked GEM in this row."
                    sheet.Column(dropdownResultColumn).Hide()
                Next

                ' Only property names that are Integer or Double in at least one class get a
                ' numeric rule; the type check above keeps these columns from also having a
                ' dropdown.
                For Each headerColumn In headerColumns
                    If Not gemClassList.Any(Function(g) g.Properties.Any(
                        Function(p) p.Name = headerColumn.Key AndAlso
                                    (p.PropertyType = "IntegerCustomPropertyDef" OrElse
                                     p.PropertyType = "DoubleCustomPropertyDef"))) Then Continue For

                    Dim numericTypeColumn = controlledDataColumn
                    sheet.Cell(1, numericTypeColumn).Value = headerColumn.Key & " numeric type"

                    For rowIndex As Integer = 0 To gemClassList.Count - 1
                        Dim propertyDefinition = gemClassList(rowIndex).Properties _
                            .FirstOrDefault(Function(p) p.Name = headerColumn.Key)
                        ' The type code is 0 if the class lacks the property, 1 for Integer, 2 for
                        ' Double, and 3 for any other type. The formula reads 3 as accepting any
                        ' value.
                        Dim numericType = 0
                        If propertyDefinition IsNot Nothing Then
                            Select Case propertyDefinition.PropertyType
                                Case "IntegerCustomPropertyDef"
                                    numericType = 1
                                Case "DoubleCustomPropertyDef"
                                    numericType = 2
                                Case Else
                                    numericType = 3
                            End Select
                        End If
                        sheet.Cell(rowIndex + DataStartRow, numericTypeColumn).Value = numericType
                    Next

                    Dim numericRangeColumn = sheet.Column(numericTypeColumn).ColumnLetter()
                    Dim numericRange = "$" & numericRangeColumn & "$2:$" & numericRangeColumn &
                                       "$" & (gemClassList.Count + 1).ToString()
                    Dim numericTypeLookup = "IFERROR(INDEX(" & numericRange & ",MATCH($A2," &
                                            linkedGemRange & ",0)),0)"
                    ' The relative reference such as E2 is written for the top-left cell of the
                    ' range, so Excel shifts it row by row like $A2.
                    Dim valueCell = sheet.Column(headerColumn.Value).ColumnLetter() & "2"
                    ' A blank cell always passes. Code 1 needs a number equal to its INT, so 4
                    ' passes and 4.5 fails. Code 2 needs any number, code 3 accepts anything, and
                    ' code 0 fails. Any error inside makes the whole formula FALSE.
                    Dim numericFormula = "IFERROR(OR(" & valueCell & "="""",IF(" & numericTypeLookup &
                                         "=1,AND(ISNUMBER(" & valueCell & ")," & valueCell & "=INT(" &
                                         valueCell & ")),IF(" & numericTypeLookup & "=2,ISNUMBER(" &
                                         valueCell & ")," & numericTypeLookup & "=3))),FALSE)"
                    Dim numericValidation =
                        sheet.Range(DataStartRow, headerColumn.Value, 1001,
                                    headerColumn.Value).CreateDataValidation()
                    numericValidation.AllowedValues = XLAllowedValues.Custom
                    numericValidation.Value = numericFormula
                    numericValidation.IgnoreBlanks = True
                    numericValidation.ShowErrorMessage = True
                    numericValidation.ErrorStyle = XLErrorStyle.Stop
                    numericValidation.ErrorTitle = "Invalid property value"
                    numericValidation.ErrorMessage =
                        "Enter a whole number for an Integer property or a number for a Double property. " &
                        "Select a Linked GEM that defines this property."
                    sheet.Column(numericTypeColumn).Hide()
                    controlledDataColumn += 1
                Next

                ' The metadata table uses the next five columns after all helper columns. Row 1
                ' holds a marker, row 2 the headings, and from row 3 down each class writes one
                ' row with only its Linked GEM, then one row per property, then one row per option
                ' of that property.
                Dim metadataColumn = controlledDataColumn
                sheet.Cell(1, metadataColumn).Value = "DVLiveDisplays.Metadata.v1"
                sheet.Cell(2, metadataColumn).Value = "Linked GEM"
                sheet.Cell(2, metadataColumn + 1).Value = "Property Name"
                sheet.Cell(2, metadataColumn + 2).Value = "Property Type"
                sheet.Cell(2, metadataColumn + 3).Value = "OptionId"
                sheet.Cell(2, metadataColumn + 4).Value = "Option Label"
                Dim datasetRow = 3
                For Each gemClass In gemClassList
                    sheet.Cell(datasetRow, metadataColumn).Value = gemClass.LinkedGem
                    datasetRow += 1
                    For Each propertyDefinition In gemClass.Properties
                        sheet.Cell(datasetRow, metadataColumn).Value = gemClass.LinkedGem
                        sheet.Cell(datasetRow, metadataColumn + 1).Value = propertyDefinition.Name
                        sheet.Cell(datasetRow, metadataColumn + 2).Value = propertyDefinition.PropertyType
                        datasetRow += 1
                        For Each choice In propertyDefinition.Options
                            sheet.Cell(datasetRow, metadataColumn).Value = gemClass.LinkedGem
                            sheet.Cell(datasetRow, metadataColumn + 1).Value = propertyDefinition.Name
                            sheet.Cell(datasetRow, metadataColumn + 2).Value = propertyDefinition.PropertyType
                            sheet.Cell(datasetRow, metadataColumn + 3).Value = choice.OptionId
                            sheet.Cell(datasetRow, metadataColumn + 4).Value = choice.DisplayName
                            datasetRow += 1
                        Next
                    Next
                Next
                For column As Integer = metadataColumn To metadataColumn + 4
                    sheet.Column(column).Hide()
                Next

                ' Borders cover only column A through the last property column, rows 1 to 1001, so
                ' the hidden helper columns get no borders.
                Dim dataRange = sheet.Range(1, 1, 1001, nextCustomColumn - 1)
                dataRange.Style.Border.OutsideBorder = XLBorderStyleValues.Medium
                dataRange.Style.Border.InsideBorder = XLBorderStyleValues.Medium

                workbook.SaveAs(filePath)
            End Using
        End Using
    End Sub
End Class
