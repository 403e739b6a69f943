''' <summary>
''' Builds the files that the tests hand to the program: GEM Class ZIPs and definition workbooks.
''' </summary>
Friend Module Fixtures
    ''' <summary>
    ''' Each call gets its own GUID-named folder, so tests running in parallel never share or
    ''' overwrite files; the folder is created before the path is returned.
    ''' </summary>
    Friend Function TempPath(fileName As String) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "DVLiveDisplays.Tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, fileName)
    End Function

    ''' <summary>
    ''' Each entry is a pair of entry name and text content. The archive is disposed before the path
    ''' is returned so that the ZIP is complete on disk.
    ''' </summary>
    Friend Function WriteZip(ParamArray entries As String()()) As String
        Dim zipPath = TempPath("classes.zip")
        Using archive = ZipFile.Open(zipPath, ZipArchiveMode.Create)
            For Each entry In entries
                Using writer As New StreamWriter(archive.CreateEntry(entry(0)).Open())
                    writer.Write(entry(1))
                End Using
            Next
        End Using
        Return zipPath
    End Function

    ''' <summary>
    ''' Wraps raw property definition XML in the GemClass, ConfigurationPane and BasicConfiguration
    ''' property group nesting. The Path attribute is what the reader uses to derive the library
    ''' part of the linked name.
    ''' </summary>
    Friend Function GemClass(name As String, classPath As String, properties As String) As String
        Return $"<GemClass Name=""{name}"" Path=""{classPath}""><ConfigurationPane>" &
               $"<PropertyGroup Name=""BasicConfiguration""><Properties>{properties}</Properties>" &
               "</PropertyGroup></ConfigurationPane></GemClass>"
    End Function

    ''' <summary>
    ''' Produces a single "en" language value; the reader drops options that lack one.
    ''' </summary>
    Friend Function English(text As String) As String
        Return $"<LanguageValues><LanguageValue Name=""en""><Content>{text}</Content></LanguageValue></LanguageValues>"
    End Function

    Friend Function SelectionOption(id As String, label As String) As String
        ' The option ID goes in an attribute and its display name in an English OptionName.
        Return $"<OptionConfiguration OptionId=""{id}""><OptionName>{English(label)}</OptionName></OptionConfiguration>"
    End Function

    ''' <summary>
    ''' Lib1.Valve (Tag, Mode, Caption, Size) and Lib1.Pump (Tag, Running, Size), and a file that
    ''' is not a GEM Class file.
    ''' </summary>
    Friend Function SampleZip() As String
        ' The sample includes several cases the reader must filter: a second ControlTagName
        ' (AltTag), an unsupported Color property (Fill), a class stored as .xml, and a readme.txt
        ' that is neither imported nor warned about. "Graphics.Libraries.Lib1.Valves" with name
        ' "Valve" yields "Lib1.Valve".
        Return WriteZip(
            {"Valves/Valve.ahc", GemClass("Valve", "Graphics.Libraries.Lib1.Valves",
                "<ControlTagNameCustomPropertyDef Name=""Tag"" />" &
                "<ControlTagNameCustomPropertyDef Name=""AltTag"" />" &
                "<SelectionCustomPropertyDef Name=""Mode""><DefaultValue><Value>1</Value></DefaultValue>" &
                "<OptionConfigurations>" & SelectionOption("1", "Auto") & SelectionOption("2", "Manual") &
                "</OptionConfigurations></SelectionCustomPropertyDef>" &
                "<LocalizableStringCustomPropertyDef Name=""Caption""><DefaultValue><Value>" & English("Valve") &
                "</Value></DefaultValue></LocalizableStringCustomPropertyDef>" &
                "<ColorCustomPropertyDef Name=""Fill"" />" &
                "<IntegerCustomPropertyDef Name=""Size"" />")},
            {"Pumps/Pump.xml", GemClass("Pump", "Graphics.Libraries.Lib1.Pumps",
                "<ControlTagNameCustomPropertyDef Name=""Tag"" />" &
                "<BoolCustomPropertyDef Name=""Running""><DefaultValue><Value>False</Value></DefaultValue></BoolCustomPropertyDef>" &
                "<IntegerCustomPropertyDef Name=""Size"" />")},
            {"readme.txt", "not a GEM Class"})
    End Function

    ''' <summary>
    ''' The sample classes saved by the exporter, then filled in as a user would.
    ''' </summary>
    Friend Function FilledWorkbook() As String
        ' Starts from the exporter's output, so the workbook has the same sheets and columns a
        ' user would receive before typing in it.
        Dim workbookPath = TempPath("DisplayDefinition.xlsx")
        DisplayDefinitionExporter.Save(workbookPath, GemClassReader.ReadZip(SampleZip()).GemClasses)
        Using workbook As New XLWorkbook(workbookPath)
            Dim general = workbook.Worksheet("General Info")
            general.Cell("B1").Value = "Area1 Tanks"
            general.Cell("B3").Value = "Tanks"
            general.Cell("B5").Value = "inch"
            ' The lower-case "true", "left" and "area" entries check that the reader normalises
            ' case.
            general.Cell("B6").Value = "true"
            general.Cell("B7").Value = "AREA1"
            Dim devices = workbook.Worksheet("Device Information")
            devices.Cell("A2").Value = "Lib1.Valve"
            devices.Cell("B2").Value = "XV-101"
            ' The coordinates are entered in inches, matching the "inch" units in B5, and the
            ' reader scales them.
            devices.Cell("C2").Value = 1.5
            devices.Cell("D2").Value = 2
            ' The option's display name is entered here, as a user would pick it; the reader maps
            ' it to the option ID.
            devices.Cell("E2").Value = "Manual"
            devices.Cell("F2").Value = "Inlet"
            devices.Cell("G2").Value = 3
            ' The pump row leaves X, Y and every other property blank except Tag and Running.
            devices.Cell("A3").Value = "Lib1.Pump"
            devices.Cell("B3").Value = "P-101"
            devices.Cell("H3").Value = "True"
            Dim pages = workbook.Worksheet("Page Connections")
            pages.Cell("A2").Value = "Next"
            pages.Cell("B2").Value = "Area2"
            pages.Cell("C2").Value = "left"
            pages.Cell("D2").Value = "Go to Area2"
            Dim ems = workbook.Worksheet("EM Information")
            ems.Cell("A2").Value = "Lib1.EmInfo"
            ems.Cell("B2").Value = "EM1"
            ' EM2 has no GEM in column A, so it extends the EM list started on row 2.
            ems.Cell("B3").Value = "EM2"
            Dim unit = workbook.Worksheet("Unit Information")
            unit.Cell("A2").Value = "Lib1.UnitInfo"
            unit.Cell("B2").Value = "UNIT1"
            unit.Cell("C2").Value = "SUPPORT1"
            Dim alarms = workbook.Worksheet("Alarm Lists")
            alarms.Cell("A2").Value = "area"
            alarms.Cell("B2").Value = "AREA1"
            ' A3 stays empty, so AREA2 joins the Area list started on row 2.
            alarms.Cell("B3").Value = "AREA2"
            alarms.Cell("A4").Value = "UM/EM"
            alarms.Cell("B4").Value = "EM1"
            workbook.Save()
        End Using
        Return workbookPath
    End Function
End Module
