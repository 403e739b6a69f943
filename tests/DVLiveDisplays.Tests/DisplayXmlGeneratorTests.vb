''' <summary>
''' Tests generating the display XML. One test reads the fixture workbook, saves the display, and
''' checks root attributes, contained GEM, link and alarm list elements, typed variables, and the
''' OnOpen script. The other test withholds a class that a device uses, and checks that Save throws
''' and leaves no file.
''' </summary>
Public Class DisplayXmlGeneratorTests
    <Fact>
    Public Sub Save_GeneratesTheDisplayFromAFilledWorkbook()
        Dim workbookPath = FilledWorkbook()
        Dim classes = DisplayDefinitionReader.ReadGemMetadata(workbookPath)
        Dim displayPath = TempPath("Area1 Tanks.di.ahc")

        DisplayXmlGenerator.Save(displayPath, DisplayDefinitionReader.Read(workbookPath, classes), classes)

        Dim display = XDocument.Load(displayPath).Root
        Assert.Equal("Area1 Tanks", display.@Name)
        Assert.Equal("Tanks", display.<Title>.<LanguageValues>.<LanguageValue>.<Content>.Value)
        Dim contained = display.<ContainedElements>.Single()
        Assert.Equal("Tanks", contained.<Text>.<Label>.<Value>.<LanguageValues>.<LanguageValue>.<Content>.Value)
        ' A single numeric suffix counter runs across all contained elements: Valve 001, Pump 002,
        ' NavLink 003, EmInfo 004, UnitInfo 005, then alarm lists 006 and 007.
        Assert.Equal({"Valve_001:Lib1.Valve", "Pump_002:Lib1.Pump", "EmInfo_004:Lib1.EmInfo", "UnitInfo_005:Lib1.UnitInfo"},
                     contained.<Gem>.Select(Function(g) g.@Name & ":" & g.@Definition))
        Dim valve = contained.<Gem>.First()
        Assert.Equal({"1371600", "1828800"}, {valve.<X>.<Value>.Value, valve.<Y>.<Value>.Value})
        ' Each variable's element name and VariableType follow the property type. The selection
        ' carries option ID 2 rather than the name "Manual".
        Assert.Equal({"GraphicVariable:Tag:ControlTagName:XV-101", "SelectionCustomPropertyVariable:Mode:Selection:2",
                      "GraphicVariable:Caption:LocalizableString:Inlet", "GraphicVariable:Size:Integer:3"},
                     valve.<Variables>.Elements().Select(Function(v) v.Name.LocalName & ":" & v.@Name & ":" & v.@VariableType & ":" & v.<InitialValue>.Value))
        ' The caption also appears as an English localized string inside the valve element.
        Assert.Equal("Inlet", valve...<GsLocalizedString>.<LanguageValues>.<LanguageValue>.<Content>.Value)
        Dim link = contained.<DisplayLink>.Single()
        Assert.Equal({"NavLink_003", "Left", "Area2", "Next"},
                     {link.@Name, link.<DisplayLinkShape>.<Value>.Value, link...<Name>.Value, link.<Label>...<Content>.Value})
        ' NumEMs counts the EM names read from the EM Information sheet, followed by one TagN per
        ' name.
        Assert.Equal({"NumEMs=2", "Tag1=EM1", "Tag2=EM2"}, contained.<Gem>(2).<Variables>.Elements().Select(Function(v) v.@Name & "=" & v.Value))
        Assert.Equal({"Tag=UNIT1", "SupportTag=SUPPORT1"}, contained.<Gem>(3).<Variables>.Elements().Select(Function(v) v.@Name & "=" & v.Value))
        ' The Area list gets an empty name context, and "UM/EM" becomes "UM_EM". Each filter name
        ' becomes its own SpecificNameFilter element.
        Assert.Equal({"AlarmList_006::AREA1,AREA2", "AlarmList_007:UM_EM:EM1"},
                     contained.<AlarmList>.Select(Function(a) a.@Name & ":" & a.<SpecificNameContext>.Value & ":" &
                        String.Join(",", a.Elements().Where(Function(e) e.Name.LocalName.StartsWith("SpecificNameFilter")).Select(Function(e) e.Value))))
        ' The values come from General Info B6 and B7; the OnOpen script copies them to the layout
        ' variables of the same names.
        Assert.Equal({"AlarmUnitFilter=True", "AlarmUnitAreaName=AREA1"}, display.<Variables>.Elements().Select(Function(v) v.@Name & "=" & v.Value))
        Assert.Equal("Lyt.AlarmUnitFilter = Dsp.AlarmUnitFilter" & Environment.NewLine & "Lyt.AlarmUnitAreaName = Dsp.AlarmUnitAreaName",
                     display.<EventHandlers>.<EventHandler>.Single(Function(h) h.@Event = "OnOpen").<Script>.<ExpressionString>.Value)
        ' Checks element order: after the first four children come Variables, EventHandlers, then
        ' BackgroundColor.
        Assert.Equal({"Variables", "EventHandlers", "BackgroundColor"}, display.Elements().Skip(4).Select(Function(e) e.Name.LocalName))
    End Sub

    <Fact>
    Public Sub Save_RefusesADeviceWhoseClassIsNotLoaded()
        Dim workbookPath = FilledWorkbook()
        Dim classes = DisplayDefinitionReader.ReadGemMetadata(workbookPath)
        Dim definition = DisplayDefinitionReader.Read(workbookPath, classes)
        Dim displayPath = TempPath("Area1 Tanks.di.ahc")

        Dim ex = Assert.Throws(Of InvalidOperationException)(
            Sub() DisplayXmlGenerator.Save(displayPath, definition, classes.Where(Function(g) g.LinkedGem <> "Lib1.Pump")))
        Assert.Equal("GEM Class 'Lib1.Pump' is not loaded.", ex.Message)
        Assert.False(File.Exists(displayPath))
    End Sub
End Class
