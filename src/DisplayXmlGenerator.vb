' Fills an embedded display template with the contents of a DisplayDefinition and writes it to
' disk as indented UTF-8 XML. Save loads the single matching template resource and sets the
' display's name, path, title, description and edit metadata. It then appends one generated
' element per device, page connection and alarm list, plus optional EmInfo and UnitInfo GEMs, all
' named from one shared counter. Last, it adds display variables with matching OnOpen script lines
' and reorders and cleans the tree before writing. The private helpers find or create child
' elements and build the repeated Value, LanguageValue and variable shapes.
Imports System.Globalization
Imports System.Text
Imports System.Xml

' Builds the final display file from DisplayDefinition without importer objects.
Public NotInheritable Class DisplayXmlGenerator
    ''' <summary>
    ''' Every device's LinkedGem must appear among gemClasses, and Display Name must be non-blank.
    ''' Every failure throws before the output file is opened at the end, so a failed call never
    ''' creates or overwrites filePath.
    ''' </summary>
    Public Shared Sub Save(filePath As String, definition As DisplayDefinition, gemClasses As IEnumerable(Of GemClassDefinition))
        Dim assembly = GetType(DisplayXmlGenerator).Assembly
        Dim resourceCandidates = assembly.GetManifestResourceNames().
            Where(Function(name) name.EndsWith(".EmptyDisplay.di.ahc", StringComparison.OrdinalIgnoreCase)).
            ToList()
        ' The suffix must match exactly one manifest resource. Zero or several matches throw, and
        ' the message lists every resource name to help find the right one.
        If resourceCandidates.Count <> 1 Then
            Throw New InvalidOperationException("Unable to identify the embedded EmptyDisplay.di.ahc template. Available resources:" & Environment.NewLine & String.Join(Environment.NewLine, assembly.GetManifestResourceNames()))
        End If

        Dim templateDocument As XDocument
        Using templateStream = assembly.GetManifestResourceStream(resourceCandidates(0))
            ' The reader rejects any DTD in the template and resolves no external resources.
            Dim readerSettings As New XmlReaderSettings() With {
                .DtdProcessing = DtdProcessing.Prohibit,
                .XmlResolver = Nothing
            }
            Using templateReader = XmlReader.Create(templateStream, readerSettings)
                templateDocument = XDocument.Load(templateReader)
            End Using
        End Using

        Dim display = templateDocument.Root
        ' Every later step edits this root in place, so the template's own children and attributes
        ' carry through unless they are overwritten.
        If display Is Nothing OrElse display.Name <> "Display" Then
            Throw New InvalidOperationException("The embedded template must have Display as its root element.")
        End If

        ' GeneralValue returns an empty string for a missing label, so an absent Display Name
        ' fails this check too.
        Dim displayName = GeneralValue(definition, "Display Name")
        If String.IsNullOrWhiteSpace(displayName) Then
            Throw New InvalidOperationException("Display Name is required.")
        End If

        display.SetAttributeValue("Name", displayName.Trim())

        Dim displayPath = GeneralValue(definition, "Path")
        If Not String.IsNullOrWhiteSpace(displayPath) Then
            display.SetAttributeValue("Path", displayPath.Trim())
        End If

        SetEnglishText(EnsureElement(display, "Title"), GeneralValue(definition, "Display Title"))
        SetEnglishText(EnsureElement(display, "Description"), GeneralValue(definition, "Display Description"))

        Dim metadata = EnsureElement(display, "Metadata")
        ' The editor name is fixed, and the time is the current UTC time in month/day/year,
        ' 24-hour, millisecond form with a literal zero-offset suffix.
        EnsureElement(metadata, "LastEditUser").Value = "BATCH-A"
        Dim lastEditTime = EnsureElement(metadata, "LastEditTime")
        lastEditTime.Value = DateTime.UtcNow.ToString("MM/dd/yyyy HH:mm:ss.fff", CultureInfo.InvariantCulture) & " UTC+00:00"

        Dim containedElements = EnsureElement(display, "ContainedElements")

        ' Preserve the template's heading descriptor and sync only the visible title.
        Dim titleLabel = containedElements.Elements("Text").FirstOrDefault(Function(e) CStr(e.Attribute("Name")) = "txtTitle")
        ' Only the first direct Text child named txtTitle is updated. If the template has none,
        ' the title shows only in the display's own Title element.
        If titleLabel IsNot Nothing Then
            SetEnglishText(EnsureElement(EnsureElement(titleLabel, "Label"), "Value"), GeneralValue(definition, "Display Title"))
        End If

        ' ToDictionary throws if two GEM classes share a LinkedGem, so each linked GEM must map to
        ' exactly one class.
        Dim gemClassByLinkedGem = gemClasses.ToDictionary(Function(g) g.LinkedGem, StringComparer.Ordinal)

        ' Keep generated GEM and DisplayLink names unique inside this display.
        Dim usedNames As New HashSet(Of String)(
            containedElements.Elements().Select(Function(e) CStr(e.Attribute("Name"))).
            Where(Function(n) n IsNot Nothing),
            StringComparer.Ordinal)
        ' One counter serves GEMs, links, EmInfo, UnitInfo and alarm lists, so numbers keep rising
        ' across kinds. For example, two devices take _001 and _002 and the first NavLink gets
        ' _003. The usedNames set is seeded with the template's existing names, so generated names
        ' skip any name already present.
        Dim nextNameNumber = 1

        ' Add one GEM per supported device using the class property defaults.
        For Each device In definition.Devices
            Dim gemClass As GemClassDefinition = Nothing
            If Not gemClassByLinkedGem.TryGetValue(device.LinkedGem, gemClass) Then
                Throw New InvalidOperationException("GEM Class '" & device.LinkedGem & "' is not loaded.")
            End If
            ' The base name is the text after the last dot. For example, Lib.Pumps.Valve gives
            ' Valve, and then Valve_001. With no dot, LastIndexOf returns -1, so the whole name is
            ' used.
            Dim baseName = device.LinkedGem.Substring(device.LinkedGem.LastIndexOf("."c) + 1)
            Dim gemName As String
            Do
                ' The "_000" format pads to three digits, so 7 gives _007 and 1234 gives _1234.
                ' HashSet.Add returns False for a taken name, which makes the loop try the next
                ' number.
                gemName = baseName & nextNameNumber.ToString("_000", CultureInfo.InvariantCulture)
                nextNameNumber += 1
            Loop While Not usedNames.Add(gemName)

            Dim gem As New XElement("Gem",
                New XAttribute("Name", gemName),
                New XAttribute("Definition", device.LinkedGem),
                ScalarElement("X", device.X.ToString(CultureInfo.InvariantCulture)),
                ScalarElement("Y", device.Y.ToString(CultureInfo.InvariantCulture)))

            Dim gemVariables As New XElement("Variables")
            For Each prop In gemClass.Properties
                Dim value As String = Nothing
                ' Only properties that have a non-empty value on the device become variables, so
                ' the others keep the GEM class's defaults. A Variables element is attached only
                ' when at least one variable was made.
                If device.PropertyValues.TryGetValue(prop.Name, value) AndAlso Not String.IsNullOrEmpty(value) Then
                    gemVariables.Add(CreateVariable(prop.Name, VariableType(prop.PropertyType), value))
                End If
            Next
            If gemVariables.HasElements Then gem.Add(gemVariables)
            containedElements.Add(gem)
        Next

        ' A Long keeps the coordinate products below in 64-bit arithmetic however many links there
        ' are.
        Dim navigationIndex As Long = 0
        For Each pageLink In definition.PageConnections
            Dim linkName As String
            Do
                linkName = "NavLink" & nextNameNumber.ToString("_000", CultureInfo.InvariantCulture)
                nextNameNumber += 1
            Loop While Not usedNames.Add(linkName)

            Dim displayLink As New XElement("DisplayLink", New XAttribute("Name", linkName))

            ' Optional fields stay out of the XML when the GUI selection is not configured.
            If Not String.IsNullOrEmpty(pageLink.Description) Then
                Dim navigationDescription As New XElement("Description", New XElement("Value"))
                SetEnglishText(navigationDescription.Element("Value"), pageLink.Description)
                displayLink.Add(navigationDescription)
            End If
            ' The Shape element is written only when the shape differs from Right.
            If pageLink.Shape <> "Right" Then
                displayLink.Add(ScalarElement("DisplayLinkShape", pageLink.Shape))
            End If

            ' Display link label is the visible button text.
            displayLink.Add(New XElement("DisplayName",
                New XElement("Value",
                    New XElement("DisplayName", New XElement("Name", pageLink.OpenDisplay)))))
            displayLink.Add(ScalarElement("HorizontalTextAlignment", "Center"))
            Dim navigationLabel As New XElement("Label", New XElement("Value"))
            SetEnglishText(navigationLabel.Element("Value"), pageLink.Label)
            displayLink.Add(navigationLabel)

            Dim navigationTitle As New XElement("Title", New XElement("Value"))
            SetEnglishText(navigationTitle.Element("Value"), pageLink.OpenDisplay)
            displayLink.Add(navigationTitle)

            ' Links step diagonally from a fixed origin. Index 0 sits at (2880000, 0), index 1 at
            ' (3060000, 180000) and index 2 at (3240000, 360000).
            Dim x = 2880000 + navigationIndex * 180000
            Dim y = navigationIndex * 180000
            displayLink.Add(ScalarElement("X", x.ToString(CultureInfo.InvariantCulture)))
            displayLink.Add(ScalarElement("Y", y.ToString(CultureInfo.InvariantCulture)))
            containedElements.Add(displayLink)
            navigationIndex += 1
        Next

        ' One EmInfo GEM holds every EM name. Its visibility animation reads the expression
        ' Lyt.EMInfo, with True as the fallback.
        If definition.EmNames.Count > 0 Then
            Dim emInfoName As String
            Do
                emInfoName = "EmInfo" & nextNameNumber.ToString("_000", CultureInfo.InvariantCulture)
                nextNameNumber += 1
            Loop While Not usedNames.Add(emInfoName)

            Dim emInfo As New XElement("Gem",
                New XAttribute("Name", emInfoName),
                New XAttribute("Definition", definition.EmInfoGem))
            emInfo.Add(New XElement("Visibility",
                New XElement("Animation",
                    New XElement("MethodUsageAnimation", New XAttribute("Definition", "Bool"),
                        New XElement("MethodUsage",
                            New XElement("Arguments",
                                New XElement("MethodArgument",
                                    New XAttribute("Name", "Value"),
                                    New XAttribute("SourceType", "SingleLineExpression"),
                                    New XElement("ExpressionValue", "Lyt.EMInfo")))),
                        New XElement("DefaultValue", "True")))))
            emInfo.Add(ScalarElement("X", "9500220"))
            emInfo.Add(ScalarElement("Y", "8114312"))
            Dim emVariables As New XElement("Variables")
            ' NumEMs is a Selection variable, so CreateVariable emits it as a
            ' SelectionCustomPropertyVariable. With three names it is "3", followed by Tag1, Tag2
            ' and Tag3 in list order.
            emVariables.Add(CreateVariable("NumEMs", "Selection", definition.EmNames.Count.ToString(CultureInfo.InvariantCulture)))
            For emIndex As Integer = 0 To definition.EmNames.Count - 1
                emVariables.Add(CreateVariable("Tag" & (emIndex + 1).ToString(CultureInfo.InvariantCulture), "ControlTagName", definition.EmNames(emIndex)))
            Next
            emInfo.Add(emVariables)
            containedElements.Add(emInfo)
        End If

        ' VB's string = treats Nothing as equal to "", so a null UnitName or UnitSupportModule
        ' counts as empty here and below.
        If Not definition.UnitName = "" OrElse Not definition.UnitSupportModule = "" Then
            Dim unitInfoName As String
            Do
                unitInfoName = "UnitInfo" & nextNameNumber.ToString("_000", CultureInfo.InvariantCulture)
                nextNameNumber += 1
            Loop While Not usedNames.Add(unitInfoName)

            Dim unitInfo As New XElement("Gem",
                New XAttribute("Name", unitInfoName),
                New XAttribute("Definition", definition.UnitInfoGem),
                ScalarElement("X", "24922"),
                ScalarElement("Y", "8404606"))
            Dim unitInfoVariables As New XElement("Variables")
            If Not definition.UnitName = "" Then
                unitInfoVariables.Add(CreateVariable("Tag", "ControlTagName", definition.UnitName))
            End If
            If Not definition.UnitSupportModule = "" Then
                unitInfoVariables.Add(CreateVariable("SupportTag", "ControlTagName", definition.UnitSupportModule))
            End If
            unitInfo.Add(unitInfoVariables)
            containedElements.Add(unitInfo)
        End If

        Dim alarmListIndex As Long = 0
        For Each alarmList In definition.AlarmLists
            Dim alarmListName As String
            Do
                alarmListName = "AlarmList" & nextNameNumber.ToString("_000", CultureInfo.InvariantCulture)
                nextNameNumber += 1
            Loop While Not usedNames.Add(alarmListName)

            Dim alarmElement As New XElement("AlarmList", New XAttribute("Name", alarmListName))
            alarmElement.Add(ScalarElement("FilterByPlantContext", "SpecificName"))
            alarmElement.Add(ScalarElement("FilterByPlantHierarchy", "True"))
            alarmElement.Add(ScalarElement("FunctionalClassification", "Not classified"))

            ' Only the two listed NamesFor values add a SpecificNameContext. Any other value
            ' leaves it out while keeping the fixed filter settings.
            Select Case alarmList.NamesFor
                Case "UM/EM"
                    alarmElement.Add(ScalarElement("SpecificNameContext", "UM_EM"))
                Case "Module/Device"
                    alarmElement.Add(ScalarElement("SpecificNameContext", "Module_Device"))
            End Select
            ' Filter elements are numbered from 1. For example, two names give SpecificNameFilter1
            ' and SpecificNameFilter2.
            For filterIndex As Integer = 0 To alarmList.FilterNames.Count - 1
                alarmElement.Add(ScalarElement("SpecificNameFilter" & (filterIndex + 1).ToString(CultureInfo.InvariantCulture), alarmList.FilterNames(filterIndex)))
            Next

            ' Alarm lists use the same 180000 diagonal step as links but start at X 5760000.
            Dim alarmX = 5760000 + alarmListIndex * 180000
            Dim alarmY = alarmListIndex * 180000
            alarmElement.Add(ScalarElement("X", alarmX.ToString(CultureInfo.InvariantCulture)))
            alarmElement.Add(ScalarElement("Y", alarmY.ToString(CultureInfo.InvariantCulture)))
            containedElements.Add(alarmElement)
            alarmListIndex += 1
        Next

        ' Add any display-level variables required by general info, then use the
        ' template's OnOpen handler.
        Dim variables As New List(Of XElement)
        Dim startupExpressions As New List(Of String)
        Dim alarmUnitFilter = GeneralValue(definition, "AlarmUnitFilter")
        ' AlarmUnitFilter must contain non-whitespace text. AreaSelection below only has to be
        ' non-empty, so a whitespace-only area name is still written.
        If Not String.IsNullOrWhiteSpace(alarmUnitFilter) Then
            variables.Add(CreateVariable("AlarmUnitFilter", "Boolean", alarmUnitFilter))
            startupExpressions.Add("Lyt.AlarmUnitFilter = Dsp.AlarmUnitFilter")
        End If

        Dim areaSelection = GeneralValue(definition, "AreaSelection")
        If Not String.IsNullOrEmpty(areaSelection) Then
            variables.Add(CreateVariable("AlarmUnitAreaName", "String", areaSelection))
            startupExpressions.Add("Lyt.AlarmUnitAreaName = Dsp.AlarmUnitAreaName")
        End If

        If variables.Count > 0 Then
            Dim displayVariables = EnsureElement(display, "Variables")
            For Each variable In variables
                Dim variableName = CStr(variable.Attribute("Name"))
                ' Any template variable with the same name is removed first, so the generated one
                ' replaces it and no duplicate is added.
                displayVariables.Elements().Where(Function(e) CStr(e.Attribute("Name")) = variableName).ToList().ForEach(Sub(e) e.Remove())
                displayVariables.Add(variable)
            Next

            Dim eventHandlers = EnsureElement(display, "EventHandlers")
            Dim onOpenHandler = eventHandlers.Elements("EventHandler").FirstOrDefault(Function(e) CStr(e.Attribute("Event")) = "OnOpen")
            If onOpenHandler Is Nothing Then
                onOpenHandler = New XElement("EventHandler", New XAttribute("Event", "OnOpen"))
                eventHandlers.Add(onOpenHandler)
            End If
            ' The new lines are appended after any script the template's OnOpen handler already
            ' has, so existing startup logic runs first.
            Dim expression = EnsureElement(EnsureElement(onOpenHandler, "Script"), "ExpressionString")
            Dim newExpressions = String.Join(Environment.NewLine, startupExpressions)
            expression.Value = If(String.IsNullOrEmpty(expression.Value), newExpressions, expression.Value & Environment.NewLine & newExpressions)
        End If

        ' Every generated element is already built, but a template without BackgroundColor still
        ' throws here, before anything is written.
        Dim backgroundColor = display.Element("BackgroundColor")
        If backgroundColor Is Nothing Then
            Throw New InvalidOperationException("The Display template is missing BackgroundColor.")
        End If

        Dim templateVariables = display.Element("Variables")
        Dim templateEventHandlers = display.Element("EventHandlers")
        ' EnsureElement may have appended Variables or EventHandlers at the end of Display. Moving
        ' both directly before BackgroundColor puts them there in Variables-then-EventHandlers
        ' order, wherever they began.
        If templateVariables IsNot Nothing Then
            templateVariables.Remove()
            backgroundColor.AddBeforeSelf(templateVariables)
        End If
        If templateEventHandlers IsNot Nothing Then
            templateEventHandlers.Remove()
            backgroundColor.AddBeforeSelf(templateEventHandlers)
        End If

        ' The template has a baseline indentation; newly added child lines need
        ' empty lines removed when Save writes the indented XML.
        For Each element In display.DescendantsAndSelf().Where(Function(e) e.HasElements)
            ' Whitespace-only text from the template would sit next to newly added elements
            ' without line breaks. Removing it lets the writer's own indentation lay out every
            ' element-only node evenly.
            For Each whitespace In element.Nodes().OfType(Of XText)().Where(Function(t) String.IsNullOrWhiteSpace(t.Value)).ToList()
                whitespace.Remove()
            Next
        Next

        ' The writer emits no byte-order mark. Entitize writes carriage returns in text, such as
        ' the joined OnOpen script, as character references, so they survive reparsing.
        templateDocument.Declaration = New XDeclaration("1.0", "utf-8", Nothing)
        Dim settings As New XmlWriterSettings() With {
            .Encoding = New UTF8Encoding(False),
            .Indent = True,
            .IndentChars = "  ",
            .NewLineChars = Environment.NewLine,
            .NewLineHandling = NewLineHandling.Entitize
        }
        Using writer = XmlWriter.Create(filePath, settings)
            templateDocument.Save(writer)
        End Using
    End Sub

    ''' <summary>
    ''' Both a missing label and a stored Nothing come back as an empty string, so callers only have
    ''' to test for empty or whitespace.
    ''' </summary>
    Private Shared Function GeneralValue(definition As DisplayDefinition, label As String) As String
        Dim value As String = Nothing
        If Not definition.GeneralInfo.TryGetValue(label, value) Then Return ""
        Return If(value, "")
    End Function

    ''' <summary>
    ''' Returns the first direct child with this name. If there is none, it appends a new empty
    ''' child at the end of the parent, which is why Save later repositions some of these elements.
    ''' </summary>
    Private Shared Function EnsureElement(parent As XElement, name As String) As XElement
        Dim element = parent.Element(name)
        If element Is Nothing Then
            element = New XElement(name)
            parent.Add(element)
        End If
        Return element
    End Function

    ''' <summary>
    ''' Writes text into LanguageValues/LanguageValue[Name="en"]/Content, reusing any existing
    ''' nodes, so entries for other languages stay as they are.
    ''' </summary>
    Private Shared Sub SetEnglishText(parent As XElement, text As String)
        Dim languageValues = EnsureElement(parent, "LanguageValues")
        Dim item = languageValues.Elements("LanguageValue").FirstOrDefault(Function(e) CStr(e.Attribute("Name")) = "en")
        If item Is Nothing Then
            item = New XElement("LanguageValue", New XAttribute("Name", "en"))
            languageValues.Add(item)
        End If
        EnsureElement(item, "Content").Value = text
    End Sub

    ''' <summary>
    ''' Produces the repeated shape of an element holding a single Value child with the given text.
    ''' </summary>
    Private Shared Function ScalarElement(name As String, value As String) As XElement
        Return New XElement(name, New XElement("Value", value))
    End Function

    Private Shared Function CreateVariable(name As String, type As String, value As String) As XElement
        Dim initialValue As New XElement("Value")
        ' LocalizableString values are stored as a nested English GsLocalizedString rather than
        ' plain text.
        If type = "LocalizableString" Then
            Dim localizedString As New XElement("GsLocalizedString")
            SetEnglishText(localizedString, value)
            initialValue.Add(localizedString)
        Else
            initialValue.Value = value
        End If
        ' Only Selection variables use a different element name. Every other type becomes a
        ' GraphicVariable.
        Dim elementName = If(type = "Selection", "SelectionCustomPropertyVariable", "GraphicVariable")
        Return New XElement(elementName, New XAttribute("Name", name), New XAttribute("VariableType", type),
            New XElement("InitialValue", initialValue))
    End Function

    ''' <summary>
    ''' Maps a GEM class property definition type to a display variable type. Any unlisted type
    ''' throws, which aborts Save before the output file is opened.
    ''' </summary>
    Private Shared Function VariableType(propertyType As String) As String
        Select Case propertyType
            Case "BoolCustomPropertyDef"
                Return "Boolean"
            Case "ControlTagNameCustomPropertyDef"
                Return "ControlTagName"
            Case "DoubleCustomPropertyDef"
                Return "Double"
            Case "IntegerCustomPropertyDef"
                Return "Integer"
            Case "LocalizableStringCustomPropertyDef"
                Return "LocalizableString"
            Case "StringCustomPropertyDef"
                Return "String"
            Case "SelectionCustomPropertyDef"
                Return "Selection"
            Case Else
                Throw New InvalidOperationException("Unsupported property type '" & propertyType & "'.")
        End Select
    End Function
End Class
