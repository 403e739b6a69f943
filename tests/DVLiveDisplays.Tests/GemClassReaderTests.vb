''' <summary>
''' Tests the GEM Class ZIP reader. One test reads the sample archive and checks linked names, the
''' source entry, property filtering, defaults and options. The other feeds a set of bad entries and
''' checks which classes and properties survive, plus the wording and order of the warnings.
''' </summary>
Public Class GemClassReaderTests
    <Fact>
    Public Sub ReadZip_ReadsClassesPropertiesDefaultsAndOptions()
        Dim result = GemClassReader.ReadZip(SampleZip())

        Assert.Empty(result.Warnings)
        Assert.Equal({"Lib1.Valve", "Lib1.Pump"}, result.GemClasses.Select(Function(g) g.LinkedGem))
        Dim valve = result.GemClasses(0)
        Assert.Equal("Valves/Valve.ahc", valve.SourceFile)
        ' Only the first ControlTagName counts, and unsupported types are left out.
        Assert.Equal({"Tag", "Mode", "Caption", "Size"}, valve.Properties.Select(Function(p) p.Name))
        Assert.Equal("SelectionCustomPropertyDef", valve.Properties(1).PropertyType)
        ' The default is read from DefaultValue/Value; for the localizable Caption it is the
        ' English content, "Valve".
        Assert.Equal("1", valve.Properties(1).DefaultValue)
        Assert.Equal({"1:Auto", "2:Manual"}, valve.Properties(1).Options.Select(Function(o) o.OptionId & ":" & o.DisplayName))
        Assert.Equal("Valve", valve.Properties(2).DefaultValue)
        Assert.Equal("False", result.GemClasses(1).Properties(1).DefaultValue)
    End Sub

    <Fact>
    Public Sub ReadZip_WarnsAndSkipsWhatItCannotImport()
        ' Entries in order: malformed XML; a path outside Graphics.Libraries; two Tank classes
        ' that both resolve to Lib1.Tank; and a Mixer with a duplicate Note and an option that has
        ' only a German name.
        Dim result = GemClassReader.ReadZip(WriteZip(
            {"bad.xml", "<GemClass Name=""Bad"""},
            {"outside.ahc", GemClass("Outside", "Graphics.Other.Lib1", "")},
            {"a/Tank.ahc", GemClass("Tank", "Graphics.Libraries.Lib1", "")},
            {"b/Tank.ahc", GemClass("Tank", "Graphics.Libraries.Lib1.Copy", "")},
            {"Mixer.ahc", GemClass("Mixer", "Graphics.Libraries.Lib1",
                "<StringCustomPropertyDef Name=""Note"" /><IntegerCustomPropertyDef Name=""Note"" />" &
                "<SelectionCustomPropertyDef Name=""Speed""><OptionConfigurations>" &
                "<OptionConfiguration OptionId=""1""><OptionName><LanguageValues><LanguageValue Name=""de"">" &
                "<Content>Schnell</Content></LanguageValue></LanguageValues></OptionName></OptionConfiguration>" &
                SelectionOption("2", "Slow") & "</OptionConfigurations></SelectionCustomPropertyDef>")}))

        ' The first Tank wins; the Lib1.Copy path still yields Lib1.Tank, since only the segment
        ' after Libraries plus the class name makes up the linked name.
        Assert.Equal({"Lib1.Tank", "Lib1.Mixer"}, result.GemClasses.Select(Function(g) g.LinkedGem))
        Assert.Equal({"Note:StringCustomPropertyDef", "Speed:SelectionCustomPropertyDef"},
                     result.GemClasses(1).Properties.Select(Function(p) p.Name & ":" & p.PropertyType))
        ' Option 1 is dropped because its only name is German, not English.
        Assert.Equal({"2"}, result.GemClasses(1).Properties(1).Options.Select(Function(o) o.OptionId))
        ' Warnings follow the order of the entries and their contents, one for each skipped item.
        Assert.Equal(5, result.Warnings.Count)
        Assert.StartsWith("bad.xml: invalid XML.", result.Warnings(0))
        Assert.Equal("outside.ahc: missing or invalid GEM Class Name/Path.", result.Warnings(1))
        Assert.Equal("b/Tank.ahc: duplicate GEM Class Lib1.Tank was skipped.", result.Warnings(2))
        Assert.Equal("Lib1.Mixer: duplicate property Note was skipped.", result.Warnings(3))
        Assert.Equal("Lib1.Mixer.Speed: option missing an ID or English name was skipped.", result.Warnings(4))
    End Sub
End Class
