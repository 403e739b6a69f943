''' <summary>
''' Tests the workbook exporter. The first test saves the sample GEM classes, then checks the sheet
''' order, the visible property header row, the hidden choice columns from K onwards, and that the
''' reader recovers the same class metadata. The second test checks two things: an empty class list
''' produces a byte-for-byte copy of the embedded template, and a property name declared with two
''' incompatible types makes Save throw without leaving a file behind.
''' </summary>
Public Class DisplayDefinitionExporterTests
    <Fact>
    Public Sub Save_WritesPropertyColumnsAndMetadataThatReadsBack()
        Dim classes = GemClassReader.ReadZip(SampleZip()).GemClasses
        Dim workbookPath = TempPath("DisplayDefinition.xlsx")

        DisplayDefinitionExporter.Save(workbookPath, classes)

        Using workbook As New XLWorkbook(workbookPath)
            Assert.Equal({"General Info", "Device Information", "Page Connections", "EM Information", "Unit Information", "Alarm Lists"},
                         workbook.Worksheets.Select(Function(w) w.Name))
            Dim sheet = workbook.Worksheet("Device Information")
            ' After Linked GEM, the property names follow in first-seen order across Valve then
            ' Pump, with X and Y placed after Tag. Names shared by both classes (Tag, Size) take
            ' one column each, so Running from Pump comes last.
            Assert.Equal({"Linked GEM", "Tag", "X", "Y", "Mode", "Caption", "Size", "Running"},
                         Enumerable.Range(1, 8).Select(Function(c) sheet.Cell(1, c).GetString()))
            Assert.True(Enumerable.Range(1, 10).All(Function(c) Not sheet.Column(c).IsHidden))
            Assert.Equal("Linked GEM choices", sheet.Cell("K1").GetString())
            Dim lastColumn = sheet.LastColumnUsed().ColumnNumber()
            ' Range(11, lastColumn - 10) spans column K through the last used column; if
            ' lastColumn were 14, this would check columns 11 to 14.
            Assert.True(Enumerable.Range(11, lastColumn - 10).All(Function(c) sheet.Column(c).IsHidden))
        End Using
        Dim readBack = DisplayDefinitionReader.ReadGemMetadata(workbookPath)
        ' A round trip: the metadata read back from the saved workbook must match the input class
        ' for class, property for property and option for option, in the same order.
        Assert.Equal(Describe(classes), Describe(readBack))
    End Sub

    <Fact>
    Public Sub Save_CopiesTheTemplateWithoutClassesAndRefusesIncompatibleTypes()
        Dim emptyPath = TempPath("Empty.xlsx")
        DisplayDefinitionExporter.Save(emptyPath, New List(Of GemClassDefinition)())
        Using template = GetType(DisplayDefinitionExporter).Assembly.GetManifestResourceStream("DVLiveDisplays.DisplayDefinition.xlsx"),
              copy As New MemoryStream()
            template.CopyTo(copy)
            Assert.Equal(copy.ToArray(), File.ReadAllBytes(emptyPath))
        End Using

        ' The index from Select names the classes Lib1.Gem0 and Lib1.Gem1; both declare Enabled,
        ' one as Bool and one as Integer.
        Dim conflicting = {"BoolCustomPropertyDef", "IntegerCustomPropertyDef"}.Select(
            Function(t, i) New GemClassDefinition With {
                .LinkedGem = "Lib1.Gem" & i,
                .Properties = New List(Of GemPropertyDefinition) From {New GemPropertyDefinition With {.Name = "Enabled", .PropertyType = t}}
            }).ToList()
        Dim conflictPath = TempPath("Conflict.xlsx")
        Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() DisplayDefinitionExporter.Save(conflictPath, conflicting))
        Assert.Contains("'Enabled' has incompatible types", ex.Message)
        ' A refused save must not leave a partial workbook at the target path.
        Assert.False(File.Exists(conflictPath))
    End Sub

    ''' <summary>
    ''' Flattens classes to one string per property, such as
    ''' "Lib1.Valve.Mode:SelectionCustomPropertyDef[1=Auto,2=Manual]", so that two sets can be
    ''' compared by content.
    ''' </summary>
    Private Shared Function Describe(classes As IEnumerable(Of GemClassDefinition)) As IEnumerable(Of String)
        Return classes.SelectMany(Function(g) g.Properties.Select(
            Function(p) g.LinkedGem & "." & p.Name & ":" & p.PropertyType & "[" &
                        String.Join(",", p.Options.Select(Function(o) o.OptionId & "=" & o.DisplayName)) & "]")).ToList()
    End Function
End Class
