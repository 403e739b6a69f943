''' <summary>
''' Tests the workbook reader against the fixture workbook. One test checks how the filled cells
''' become a display definition: coordinates are scaled, case is normalised, and option names turn
''' into IDs. A theory breaks one cell or range per case and checks that Read throws with a message
''' naming the sheet and the row or cell.
''' </summary>
Public Class DisplayDefinitionReaderTests
    <Fact>
    Public Sub Read_ReadsAFilledWorkbook()
        Dim workbookPath = FilledWorkbook()

        Dim classes = DisplayDefinitionReader.ReadGemMetadata(workbookPath)
        Dim definition = DisplayDefinitionReader.Read(workbookPath, classes)

        Assert.Equal("Area1 Tanks", definition.GeneralInfo("Display Name"))
        Assert.Equal("inch", definition.GeneralInfo("units"))
        ' The fixture entered lower-case "true" and "inch"; the boolean comes back as "True".
        Assert.Equal("True", definition.GeneralInfo("AlarmUnitFilter"))
        Assert.Equal(2, definition.Devices.Count)
        Dim valve = definition.Devices(0)
        ' X and Y were entered as 1.5 and 2 inches; at 914400 per inch they become 1371600 and
        ' 1828800.
        Assert.Equal((2, "Lib1.Valve", 1371600L, 1828800L), (valve.ExcelRow, valve.LinkedGem, valve.X, valve.Y))
        ' Only filled cells appear, in column order. The selection name "Manual" is stored as its
        ' option ID "2", and Running is left out because the valve row leaves it blank.
        Assert.Equal({"Tag=XV-101", "Mode=2", "Caption=Inlet", "Size=3"}, valve.PropertyValues.Select(Function(p) p.Key & "=" & p.Value))
        Dim pump = definition.Devices(1)
        ' The pump row has no X or Y, so both default to zero instead of raising the "supply both"
        ' error that a single missing coordinate triggers.
        Assert.Equal((0L, 0L), (pump.X, pump.Y))
        Assert.Equal({"Tag=P-101", "Running=True"}, pump.PropertyValues.Select(Function(p) p.Key & "=" & p.Value))
        Dim page = Assert.Single(definition.PageConnections)
        ' The shape was entered as "left" and is normalised to "Left".
        Assert.Equal(("Next", "Area2", "Left", "Go to Area2"), (page.Label, page.OpenDisplay, page.Shape, page.Description))
        Assert.Equal("Lib1.EmInfo", definition.EmInfoGem)
        Assert.Equal({"EM1", "EM2"}, definition.EmNames)
        Assert.Equal(("Lib1.UnitInfo", "UNIT1", "SUPPORT1"), (definition.UnitInfoGem, definition.UnitName, definition.UnitSupportModule))
        ' Rows without a Names For value continue the list above them, so B3 joins Area; "area" is
        ' normalised to "Area".
        Assert.Equal({"Area:AREA1,AREA2", "UM/EM:EM1"},
                     definition.AlarmLists.Select(Function(a) a.NamesFor & ":" & String.Join(",", a.FilterNames)))
    End Sub

    <Theory>
    <InlineData("General Info", "B1", "", "General Info: Display Name is required.")>
    <InlineData("General Info", "B5", "Furlong", "General Info: unknown Units 'Furlong'.")>
    <InlineData("Device Information", "D2", "", "Device Information row 2: supply both X and Y")>
    <InlineData("Device Information", "A3", "Lib1.Gate", "Device Information row 3: GEM Class 'Lib1.Gate' is not loaded.")>
    <InlineData("Device Information", "E2", "Open", "Device Information!E2: selection 'Open' is invalid")>
    <InlineData("Alarm Lists", "B5:B9", "EM9", "Alarm Lists row 9: a maximum of five names")>
    <InlineData("Alarm Lists", "A2", "", "Alarm Lists row 2: enter Names For before adding filter names.")>
    Public Sub Read_RefusesWhatTheWorkbookGetsWrong(sheetName As String, range As String, value As String, message As String)
        Dim workbookPath = FilledWorkbook()
        Using workbook As New XLWorkbook(workbookPath)
            ' Range.Value writes every cell in the range. "B5:B9" adds five names under the UM/EM
            ' row, giving six in total with B4, so the error falls on row 9.
            workbook.Worksheet(sheetName).Range(range).Value = value
            workbook.Save()
        End Using

        Dim ex = Assert.Throws(Of InvalidOperationException)(
            Function() DisplayDefinitionReader.Read(workbookPath, DisplayDefinitionReader.ReadGemMetadata(workbookPath)))
        Assert.StartsWith(message, ex.Message)
    End Sub
End Class
