' Builds a DisplayDefinition from a ClosedXML workbook and rejects bad input by throwing
' InvalidOperationException, whose message names the sheet and the row or cell address.
' ReadGemMetadata parses a marker-anchored block on the Device Information sheet into
' GemClassDefinition objects, which is the kind of list Read takes. Read uses that list to resolve
' each device's Linked GEM and to convert its property cells. Read validates the General Info,
' Device Information, Page Connections, EM Information, Unit Information and Alarm Lists sheets in
' that fixed order and stops at the first error. The private helpers turn cells into text,
' numbers, scaled coordinates and typed property strings.
Imports ClosedXML.Excel

Public NotInheritable Class DisplayDefinitionReader

    Public Shared Function Read(filePath As String, gemClasses As IEnumerable(Of GemClassDefinition)) As DisplayDefinition

        Dim definition As New DisplayDefinition()
        ' The ordinal comparer makes Linked GEM matching case-sensitive. Two classes with the same
        ' LinkedGem make ToDictionary throw before the workbook is opened.
        Dim gemClassesByLinkedGem = gemClasses.ToDictionary(Function(g) g.LinkedGem, StringComparer.Ordinal)

        ' The Using block disposes the workbook on every exit, including each validation exception
        ' thrown inside it.
        Using sourceWorkbook As New XLWorkbook(filePath)

            ' --- General Info ---
            Dim generalInfoSheet = sourceWorkbook.Worksheet("General Info")

            ' Column A holds a label and column B its value. Rows with a blank label are skipped.
            ' Labels are trimmed, but values are stored exactly as ReadCellText returns them.
            For Each sourceRow In generalInfoSheet.RowsUsed()
                Dim label = sourceRow.Cell(1).GetString().Trim()
                If label <> "" Then
                    If definition.GeneralInfo.ContainsKey(label) Then
                        Throw New InvalidOperationException($"General Info row {sourceRow.RowNumber()}: duplicate label '{label}'.")
                    End If
                    definition.GeneralInfo.Add(label, ReadCellText(sourceRow.Cell(2)))
                End If
            Next

            ' A Display Name that is only whitespace is treated the same as a missing one.
            If Not definition.GeneralInfo.ContainsKey("Display Name") OrElse
                String.IsNullOrWhiteSpace(definition.GeneralInfo("Display Name")) Then
                Throw New InvalidOperationException("General Info: Display Name is required.")
            End If

            ' A blank coordinate unit defaults to Centimeter.
            Dim units = If(definition.GeneralInfo.ContainsKey("Units"), definition.GeneralInfo("Units").Trim(), "")
            If units = "" Then units = "Centimeter"
            Dim unitsFactor As Decimal
            Select Case units.ToUpperInvariant()
                Case "CENTIMETER" : unitsFactor = 360000D 'EMUs
                Case "INCH" : unitsFactor = 914400D 'EMUs
                Case "POINT" : unitsFactor = 12700D 'EMUs
                Case Else
                    Throw New InvalidOperationException($"General Info: unknown Units '{units}'.")
            End Select
            definition.GeneralInfo("Units") = units

            ' AlarmUnitFilter is optional, and a blank value is left untouched. Boolean.TryParse
            ' accepts any letter case, and the value is then rewritten as the canonical "True" or
            ' "False".
            If definition.GeneralInfo.ContainsKey("AlarmUnitFilter") AndAlso
               Not String.IsNullOrWhiteSpace(definition.GeneralInfo("AlarmUnitFilter")) Then
                Dim alarmUnitFilter As Boolean
                If Not Boolean.TryParse(definition.GeneralInfo("AlarmUnitFilter").Trim(), alarmUnitFilter) Then
                    Throw New InvalidOperationException("General Info: AlarmUnitFilter must be True or False.")
                End If
                definition.GeneralInfo("AlarmUnitFilter") = If(alarmUnitFilter, "True", "False")
            End If

            ' --- Device Information ---

            Dim deviceInformationSheet = sourceWorkbook.Worksheet("Device Information")

            ' Header names here are case-sensitive, unlike Page Connections and Alarm Lists. A
            ' column that is hidden contributes no header, so its cells are neither checked for
            ' blankness nor read as properties, and a repeated name in a hidden column is not an
            ' error.
            Dim deviceInfoHeader As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            For Each cell In deviceInformationSheet.Row(1).CellsUsed()
                If Not deviceInformationSheet.Column(cell.Address.ColumnNumber).IsHidden Then
                    Dim header = cell.GetString().Trim()
                    If header <> "" Then
                        If deviceInfoHeader.ContainsKey(header) Then
                            Throw New InvalidOperationException($"Device Information: duplicate header '{header}'.")
                        End If
                        deviceInfoHeader.Add(header, cell.Address.ColumnNumber)
                    End If
                End If
            Next

            For Each required In {"Linked GEM", "X", "Y"}
                If Not deviceInfoHeader.ContainsKey(required) Then
                    Throw New InvalidOperationException($"Device Information: missing header '{required}'.")
                End If
            Next

            ' Counts only the devices that are placed automatically, so it increases once per
            ' blank/blank row.
            Dim nextAutoOffset As Long = 0
            For Each deviceRow In deviceInformationSheet.RowsUsed()

                ' Row 1 is the header row, so it is skipped explicitly because RowsUsed includes
                ' it.
                If deviceRow.RowNumber() = 1 Then Continue For

                ' A row is ignored when every visible header column reads as an empty string. A
                ' cell holding only a space therefore counts as content. Because ReadCellText runs
                ' on each header column, an Excel error in any of them still fails the row.
                If Not deviceInfoHeader.Values.Any(Function(column) ReadCellText(deviceRow.Cell(column)) <> "") Then
                    Continue For

                End If

                ' The GEM name is trimmed before the case-sensitive lookup in
                ' gemClassesByLinkedGem.
                Dim linkedGem = deviceRow.Cell(deviceInfoHeader("Linked GEM")).GetString().Trim()
                Dim gemClass As GemClassDefinition = Nothing
                If linkedGem = "" Then
                    Throw New InvalidOperationException($"Device Information row {deviceRow.RowNumber()}: Linked GEM is required.")
                End If
                If Not gemClassesByLinkedGem.TryGetValue(linkedGem, gemClass) Then
                    Throw New InvalidOperationException($"Device Information row {deviceRow.RowNumber()}: GEM Class '{linkedGem}' is not loaded.")
                End If

                Dim xCell = deviceRow.Cell(deviceInfoHeader("X"))
                Dim yCell = deviceRow.Cell(deviceInfoHeader("Y"))
                ' A cell that is only whitespace counts as blank for the X/Y rule.
                Dim xBlank = String.IsNullOrWhiteSpace(ReadCellText(xCell))
                Dim yBlank = String.IsNullOrWhiteSpace(ReadCellText(yCell))

                Dim device As New DisplayDeviceDefinition() With {
                    .ExcelRow = deviceRow.RowNumber(),
                    .LinkedGem = linkedGem
                }

                ' X & Y are authoritative: blank/blank -> auto-position; both given -> scale.
                If xBlank AndAlso yBlank Then
                    ' The step is a fixed 180000 EMUs whatever the Units setting, which is half a
                    ' centimetre. The third auto-positioned device (counter 2) therefore gets X =
                    ' Y = 360000.
                    Dim offset = nextAutoOffset * 180000
                    device.X = offset
                    device.Y = offset
                    nextAutoOffset += 1
                ElseIf Not xBlank AndAlso Not yBlank Then
                    device.X = ReadCoordinate(xCell, unitsFactor)
                    device.Y = ReadCoordinate(yCell, unitsFactor)
                Else
                    ' Exactly one of X and Y is blank, which is neither an explicit position nor a
                    ' request for automatic placement.
                    Throw New InvalidOperationException($"Device Information row {deviceRow.RowNumber()}: supply both X and Y, or leave both blank for automatic positioning.")
                End If

                ' A property is read only when a visible header matches its Name exactly. An empty
                ' cell leaves the property out of PropertyValues entirely rather than storing an
                ' empty string.
                For Each definitionProperty In gemClass.Properties
                    Dim column As Integer
                    If deviceInfoHeader.TryGetValue(definitionProperty.Name, column) Then
                        Dim cell = deviceRow.Cell(column)
                        If ReadCellText(cell) <> "" Then
                            device.PropertyValues.Add(definitionProperty.Name, ReadPropertyValue(cell, definitionProperty))
                        End If
                    End If
                Next

                definition.Devices.Add(device)
            Next

            ' --- Page Connections ---

            Dim pageConnectionSheet = sourceWorkbook.Worksheet("Page Connections")

            ' These headers are case-insensitive, so "label" satisfies the required "Label"
            ' lookup. Hidden columns are not excluded here.
            Dim pageConnectionHeader As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For Each cell In pageConnectionSheet.Row(1).CellsUsed()
                Dim header = cell.GetString().Trim()
                If header <> "" Then
                    If pageConnectionHeader.ContainsKey(header) Then
                        Throw New InvalidOperationException($"Page Connections: duplicate header '{header}'.")
                    End If
                    pageConnectionHeader.Add(header, cell.Address.ColumnNumber)
                End If
            Next

            For Each required In {"Label", "Open Display", "Shape", "Description"}
                If Not pageConnectionHeader.ContainsKey(required) Then
                    Throw New InvalidOperationException($"Page Connections: missing header '{required}'.")
                End If
            Next

            For Each connectionRow In pageConnectionSheet.RowsUsed()
                If connectionRow.RowNumber() = 1 Then Continue For
                ' As on Device Information, a row whose header columns are all empty is skipped.
                ' This check covers every header in row 1, not just the four required ones.
                If Not pageConnectionHeader.Values.Any(Function(column) ReadCellText(connectionRow.Cell(column)) <> "") Then
                    Continue For
                End If
                ' Label and Description keep their surrounding whitespace. Label fails only if it
                ' is entirely whitespace, while Open Display and Shape are trimmed.
                Dim pcLabel = ReadCellText(connectionRow.Cell(pageConnectionHeader("Label")))
                Dim openDisplay = ReadCellText(connectionRow.Cell(pageConnectionHeader("Open Display"))).Trim()
                Dim shape = ReadCellText(connectionRow.Cell(pageConnectionHeader("Shape"))).Trim()
                Dim pcDescription = ReadCellText(connectionRow.Cell(pageConnectionHeader("Description")))
                Dim context = $"Page Connections row {connectionRow.RowNumber()}"

                If String.IsNullOrWhiteSpace(pcLabel) Then
                    Throw New InvalidOperationException($"{context}: Label is required.")
                End If
                If openDisplay = "" Then
                    Throw New InvalidOperationException($"{context}: Open Display is required.")
                End If

                ' Shape matching is case-insensitive and is normalised to one spelling, so "left"
                ' becomes "Left". A blank Shape defaults to "Right".
                Select Case shape.ToUpperInvariant()
                    Case "" : shape = "Right"
                    Case "RIGHT" : shape = "Right"
                    Case "LEFT" : shape = "Left"
                    Case "RECTANGLE" : shape = "Rectangle"
                    Case Else
                        Throw New InvalidOperationException($"{context}: Shape must be Left, Right or Rectangle.")
                End Select

                definition.PageConnections.Add(New DisplayPageConnection() With {
                    .ExcelRow = connectionRow.RowNumber(),
                    .Label = pcLabel,
                    .OpenDisplay = openDisplay,
                    .Shape = shape,
                    .Description = pcDescription
                })
            Next

            ' --- EM Information ---

            Dim emInformation = sourceWorkbook.Worksheet("EM Information")
            ' A2 holds the GEM instance name. Column B from row 2 down lists the EM names, so B2
            ' is the first name.
            definition.EmInfoGem = ReadCellText(emInformation.Cell("A2")).Trim()

            For Each EMNameRow In emInformation.RowsUsed()
                If EMNameRow.RowNumber < 2 Then Continue For
                Dim EMName = ReadCellText(EMNameRow.Cell(2)).Trim
                If EMName <> "" Then
                    definition.EmNames.Add(EMName)
                End If
            Next EMNameRow
            ' The limit is checked only after every row has been collected, so this error names no
            ' row.
            If definition.EmNames.Count > 16 Then
                Throw New InvalidOperationException($"EM Information: a maximum of 16 EM names is supported.")
            End If
            'If a GEM has EM Names in use, the instance name must be set up
            If definition.EmNames.Count > 0 Then
                ' A '<' in A2 is taken to mean the template placeholder is still there. A2 is
                ' required only when at least one EM name exists.
                If definition.EmInfoGem = "" OrElse definition.EmInfoGem.Contains("<") Then
                    Throw New InvalidOperationException($"EM Information!A2: enter the actual GEM Name.")
                End If
            End If

            ' --- Unit Information ---

            Dim unitInformation = sourceWorkbook.Worksheet("Unit Information")
            ' Unit Information is a single data row: A2 is the GEM, B2 the unit name and C2 the
            ' support module.
            definition.UnitInfoGem = ReadCellText(unitInformation.Cell("A2")).Trim()
            definition.UnitName = ReadCellText(unitInformation.Cell("B2")).Trim()
            definition.UnitSupportModule = ReadCellText(unitInformation.Cell("C2")).Trim()
            ' The placeholder check on B2 and C2 always runs. A2 is checked only when B2 or C2 is
            ' filled, so a placeholder left in A2 beside blank B2 and C2 is accepted.
            If definition.UnitName.Contains("<") OrElse definition.UnitSupportModule.Contains("<") Then
                Throw New InvalidOperationException("Unit Information: replace or clear the template placeholders.")
            End If
            If definition.UnitName <> "" OrElse definition.UnitSupportModule <> "" Then
                If definition.UnitInfoGem = "" OrElse definition.UnitInfoGem.Contains("<") Then
                    Throw New InvalidOperationException("Unit Information!A2: enter the actual GEM Name.")
                End If
            End If

            ' --- Alarm Lists ---

            Dim alarmLists = sourceWorkbook.Worksheet("Alarm Lists")
            Dim alarmListsHeader As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For Each cell In alarmLists.Row(1).CellsUsed()
                Dim header = cell.GetString().Trim()
                If header <> "" Then
                    If alarmListsHeader.ContainsKey(header) Then
                        Throw New InvalidOperationException($"Alarm Lists: duplicate header '{header}'.")
                    End If
                    alarmListsHeader.Add(header, cell.Address.ColumnNumber)
                End If
            Next

            For Each required In {"Names For", "Filtered For"}
                If Not alarmListsHeader.ContainsKey(required) Then
                    Throw New InvalidOperationException($"Alarm Lists: missing header '{required}'.")
                End If
            Next

            ' A row with Names For starts a new list, and later rows with only Filtered For append
            ' to the most recent list. For example, rows (Area, X), (blank, Y), (UM/EM, Z) give an
            ' Area list with X and Y and a UM/EM list with Z.
            Dim currentAlarmList As DisplayAlarmList = Nothing
            For Each alarmRow In alarmLists.RowsUsed()
                If alarmRow.RowNumber() = 1 Then Continue For

                Dim namesFor = ReadCellText(alarmRow.Cell(alarmListsHeader("Names For"))).Trim()
                Dim filteredFor = ReadCellText(alarmRow.Cell(alarmListsHeader("Filtered For"))).Trim()

                ' Fully blank rows do not close the current list, so filter-only rows after a gap
                ' still join it.
                If namesFor = "" AndAlso filteredFor = "" Then
                    Continue For
                End If

                ' Names For is handled before Filtered For, so a row that has both starts a new
                ' list and puts its own filter into that new list.
                If namesFor <> "" Then
                    Select Case namesFor.ToUpperInvariant()
                        Case "AREA"
                            namesFor = "Area"
                        Case "UM/EM"
                            namesFor = "UM/EM"
                        Case "MODULE/DEVICE"
                            namesFor = "Module/Device"
                        Case Else
                            Throw New InvalidOperationException($"Alarm Lists row {alarmRow.RowNumber()}: Names For must be Area, UM/EM or Module/Device.")
                    End Select

                    currentAlarmList = New DisplayAlarmList() With {
                        .ExcelRow = alarmRow.RowNumber(),
                        .NamesFor = namesFor
                    }
                    definition.AlarmLists.Add(currentAlarmList)
                End If

                If filteredFor <> "" Then
                    If currentAlarmList Is Nothing Then
                        Throw New InvalidOperationException($"Alarm Lists row {alarmRow.RowNumber()}: enter Names For before adding filter names.")
                    End If
                    currentAlarmList.FilterNames.Add(filteredFor)
                    ' The count is checked after the add, so the sixth name throws and reports the
                    ' row where it appears.
                    If currentAlarmList.FilterNames.Count > 5 Then
                        Throw New InvalidOperationException($"Alarm Lists row {alarmRow.RowNumber()}: a maximum of five names is supported per AlarmList.")
                    End If
                End If
            Next

            ' This final pass enforces at least one filter per list. The error reports the row
            ' where the list started, which may differ from the rows holding its filters.
            For Each alarmList In definition.AlarmLists
                If alarmList.FilterNames.Count = 0 Then
                    Throw New InvalidOperationException(
                        $"Alarm Lists row {alarmList.ExcelRow}: at least one Filtered For name is required.")
                End If
            Next

        End Using

        Return definition

    End Function

    ''' <summary>
    ''' An Excel error cell throws with a Sheet!A1-style address. Any other value becomes text in
    ''' the invariant culture, so 2.5 reads as "2.5" whatever the machine locale. The result is not
    ''' trimmed, and callers treat "" as a blank cell.
    ''' </summary>
    Private Shared Function ReadCellText(cell As IXLCell) As String

        If cell.DataType = XLDataType.Error Then
            Throw New InvalidOperationException($"{cell.Worksheet.Name}!{cell.Address.ToStringRelative()}: Excel error.")
        End If
        Return cell.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)

    End Function

    ''' <summary>
    ''' Numeric cells are used as they are. Text cells are parsed in the invariant culture with
    ''' NumberStyles.Float, which allows surrounding whitespace, a sign, a decimal point and an
    ''' exponent but not thousands separators, so "1.5e2" gives 150. Every other cell type,
    ''' including blank, is rejected.
    ''' </summary>
    Private Shared Function ReadNumber(cell As IXLCell) As Double

        Dim value As Double
        If cell.DataType = XLDataType.Number Then
            value = cell.GetDouble()
        ElseIf cell.DataType = XLDataType.Text AndAlso Double.TryParse(
            cell.GetText(), System.Globalization.NumberStyles.Float,
            System.Globalization.CultureInfo.InvariantCulture, value) Then
            'OK, converted to number
        Else
            Throw New InvalidOperationException($"{cell.Worksheet.Name}!{cell.Address.ToStringRelative()}: enter a number.")
        End If
        ' Text such as "NaN" or "Infinity" parses successfully in the invariant culture, so
        ' non-finite values have to be rejected after parsing.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New InvalidOperationException($"{cell.Worksheet.Name}!{cell.Address.ToStringRelative()}: number must be finite.")
        End If

        Return value

    End Function

    Private Shared Function ReadCoordinate(cell As IXLCell, factor As Decimal) As Long
        Try
            ' CDec, the Decimal multiplication and ToInt64 can each raise OverflowException, and
            ' all three are reported as a coordinate that is too large. Rounding goes away from
            ' zero, so a result of 2.5 EMUs becomes 3 and -2.5 becomes -3.
            Return Decimal.ToInt64(Decimal.Round(CDec(ReadNumber(cell)) * factor, 0, MidpointRounding.AwayFromZero))
        Catch ex As OverflowException
            Throw New InvalidOperationException($"{cell.Worksheet.Name}!{cell.Address.ToStringRelative()}: coordinate is too large.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Converts one cell into the canonical string for its property type. The seven types handled
    ''' here are exactly the set ReadGemMetadata accepts, so the Case Else branch is reached only
    ''' for definitions built elsewhere.
    ''' </summary>
    Private Shared Function ReadPropertyValue(cell As IXLCell, definition As GemPropertyDefinition) As String

        Dim text = ReadCellText(cell)
        Dim context = $"{cell.Worksheet.Name}!{cell.Address.ToStringRelative()}"
        Dim converted As String

        Select Case definition.PropertyType
            Case "ControlTagNameCustomPropertyDef", "LocalizableStringCustomPropertyDef", "StringCustomPropertyDef"
                ' String-type values are passed through untrimmed.
                converted = text
            Case "BoolCustomPropertyDef"
                Dim value As Boolean
                If Not Boolean.TryParse(text.Trim(), value) Then
                    Throw New InvalidOperationException($"{context}: enter True or False.")
                End If
                converted = If(value, "True", "False")
            Case "DoubleCustomPropertyDef"
                ' The "R" format gives a round-trippable invariant string, so 0.1 is written as
                ' "0.1" rather than with a locale separator.
                converted = ReadNumber(cell).ToString("R", System.Globalization.CultureInfo.InvariantCulture)
            Case "IntegerCustomPropertyDef"
                Dim value = ReadNumber(cell)
                ' A value such as 3.0 passes and is written as "3", while 3.5 is rejected.
                If value <> Math.Truncate(value) Then
                    Throw New InvalidOperationException($"{context}: enter a whole number.")
                End If
                converted = value.ToString("0", System.Globalization.CultureInfo.InvariantCulture)
            Case "SelectionCustomPropertyDef"
                ' The untrimmed cell text is matched ordinally against the option labels.
                ' ReadGemMetadata rejects duplicate OptionIds but not duplicate labels, so two
                ' options with the same label make the selection ambiguous. The stored value is
                ' the OptionId, not the label.
                Dim matchingOptions = definition.Options.Where(Function(o) String.Equals(o.DisplayName, text, StringComparison.Ordinal)).ToList()
                If matchingOptions.Count <> 1 Then
                    Throw New InvalidOperationException($"{context}: selection '{text}' is invalid or ambiguous for this GEM.")
                End If
                converted = matchingOptions(0).OptionId
            Case Else
                Throw New InvalidOperationException($"{context}: unsupported property type '{definition.PropertyType}'.")
        End Select

        Return converted

    End Function

    ''' <summary>
    ''' The metadata block sits under one marker cell in row 1 of Device Information. Five exact
    ''' headers sit in row 2, starting at the marker's column, and data runs from row 3 to the
    ''' marker column's last used cell. Classes are returned in the order their names first appear.
    ''' A property can span several rows, one per Selection option.
    ''' </summary>
    Public Shared Function ReadGemMetadata(filePath As String) As List(Of GemClassDefinition)

        Using workbook As New XLWorkbook(filePath)
            Dim ws = workbook.Worksheet("Device Information")

            Dim markerCells = ws.Row(1) _
                .CellsUsed() _
                .Where(Function(c) c.GetString() = "DVLiveDisplays.Metadata.v1") _
                .ToList()
            ' The marker is compared exactly with no trimming, and zero copies or more than one
            ' copy are both rejected.
            If markerCells.Count <> 1 Then
                Throw New InvalidOperationException(
                    "The workbook does not contain supported GEM metadata. " &
                    "Export a new definition workbook using the updated tool.")
            End If
            Dim metadataStartColumn = markerCells(0).Address.ColumnNumber

            Dim requiredHeaders() As String = _
                {"Linked GEM", "Property Name", "Property Type", "OptionId", "Option Label"}
            For index = 0 To requiredHeaders.Length - 1
                ' Each header must match exactly and case-sensitively, in this order, in the
                ' columns immediately to the right of the marker.
                If ws.Cell(2, metadataStartColumn + index).GetString() <>
               requiredHeaders(index) Then
                    Throw New InvalidOperationException(
                        "The GEM metadata headers are invalid.")
                End If
            Next

            Dim supportedPropertyTypes As New HashSet(Of String)(StringComparer.Ordinal) From {
                "ControlTagNameCustomPropertyDef",
                "BoolCustomPropertyDef",
                "DoubleCustomPropertyDef",
                "IntegerCustomPropertyDef",
                "LocalizableStringCustomPropertyDef",
                "StringCustomPropertyDef",
                "SelectionCustomPropertyDef"
            }

            Dim gemClassesByLinkedGem As New Dictionary(Of String, GemClassDefinition)(StringComparer.Ordinal)
            Dim gemClasses As New List(Of GemClassDefinition)()

            ' When the marker column has no cells used below row 2, the loop does not run and an
            ' empty list is returned.
            For rowNumber = 3 To ws.Column(metadataStartColumn).LastCellUsed().Address.RowNumber
                Dim linkedGem = ReadCellText(ws.Cell(rowNumber, metadataStartColumn))
                If linkedGem <> "" Then
                    Dim gemClass As GemClassDefinition = Nothing
                    If Not gemClassesByLinkedGem.TryGetValue(linkedGem, gemClass) Then
                        gemClass = New GemClassDefinition() With {
                          .LinkedGem = linkedGem
                      }
                        gemClassesByLinkedGem.Add(linkedGem, gemClass)
                        gemClasses.Add(gemClass)
                    End If
                    Dim propertyName = ReadCellText(ws.Cell(rowNumber, metadataStartColumn + 1))
                    Dim propertyType = ReadCellText(ws.Cell(rowNumber, metadataStartColumn + 2))
                    Dim optionId = ReadCellText(ws.Cell(rowNumber, metadataStartColumn + 3))
                    Dim optionLabel = ReadCellText(ws.Cell(rowNumber, metadataStartColumn + 4))
                    ' A row with a GEM name but no property name is valid only if its other three
                    ' cells are also empty. It still registers the class, which then has no
                    ' properties.
                    If propertyName = "" Then
                        If propertyType <> "" OrElse optionId <> "" OrElse optionLabel <> "" Then
                            Throw New InvalidOperationException(
                              $"GEM metadata row {rowNumber}: missing property name.")
                        End If
                        Continue For
                    End If
                    If Not supportedPropertyTypes.Contains(propertyType) Then
                        Throw New InvalidOperationException(
                          $"GEM metadata row {rowNumber}: unsupported property type '{propertyType}'.")
                    End If
                    ' Repeated rows for the same property reuse one definition. Read depends on
                    ' this, because it adds each Name to PropertyValues at most once per device.
                    Dim propertyDefinition = _
                        gemClass.Properties.FirstOrDefault(Function(p) p.Name = propertyName)
                    If propertyDefinition Is Nothing Then
                        propertyDefinition = New GemPropertyDefinition() With {
                          .Name = propertyName,
                          .PropertyType = propertyType
                        }
                        gemClass.Properties.Add(propertyDefinition)
                    ElseIf propertyDefinition.PropertyType <> propertyType Then
                        Throw New InvalidOperationException(
                            $"GEM metadata: conflicting types for {linkedGem}.{propertyName}.")
                    End If
                    ' Option columns are valid only on Selection properties, and an OptionId and a
                    ' label must be given together.
                    If optionId <> "" OrElse optionLabel <> "" Then
                        If propertyType <> _
                           "SelectionCustomPropertyDef" OrElse
                       optionId = "" OrElse optionLabel = "" Then
                            Throw New InvalidOperationException(
                              $"GEM metadata row {rowNumber}: invalid Selection option.")
                        End If
                        ' OptionIds must be unique within one property, but the same OptionId may
                        ' appear under different properties.
                        If propertyDefinition.Options.Any(
                             Function(o) o.OptionId = optionId) Then
                            Throw New InvalidOperationException(
                              $"GEM metadata: duplicate OptionId for {linkedGem}.{propertyName}.")
                        End If
                        propertyDefinition.Options.Add(
                            New GemSelectionOption() With {
                              .OptionId = optionId,
                              .DisplayName = optionLabel
                          })
                    End If
                End If
            Next

            ' Returning inside the Using block still disposes the workbook after the list has been
            ' built.
            Return gemClasses
        End Using

    End Function

End Class
