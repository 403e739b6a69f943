Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports System.Xml.Linq

''' <summary>
''' One choice of a selection property, taken from an OptionConfiguration element: the ID comes from
''' its OptionId attribute and the label from its English text.
''' </summary>
Public Class GemSelectionOption
    Public Property OptionId As String
    Public Property DisplayName As String
End Class

''' <summary>
''' PropertyType holds the element's local name, such as "BoolCustomPropertyDef". DefaultValue stays
''' Nothing when there is no DefaultValue/Value child. Options is filled only for
''' SelectionCustomPropertyDef.
''' </summary>
Public Class GemPropertyDefinition
    Public Property Name As String
    Public Property PropertyType As String
    Public Property DefaultValue As String
    Public Property Options As New List(Of GemSelectionOption)()
End Class

''' <summary>
''' LinkedGem combines the library and class names. For example, Path "Graphics.Libraries.Pumps.Sub"
''' with Name "Valve" gives "Pumps.Valve". Properties keep the order of their elements in the
''' document.
''' </summary>
Public Class GemClassDefinition
    Public Property LinkedGem As String
    Public Property SourceFile As String
    Public Property Properties As New List(Of GemPropertyDefinition)()
End Class

''' <summary>
''' Bad entries, classes, properties and options are reported here as text and skipped, so one
''' faulty file does not stop the rest of the import.
''' </summary>
Public Class GemClassImportResult
    Public Property GemClasses As New List(Of GemClassDefinition)()
    Public Property Warnings As New List(Of String)()
End Class

Public NotInheritable Class GemClassReader
    ''' <summary>
    ''' These are compared ordinally against element local names. Any other element under Properties
    ''' is ignored without a warning.
    ''' </summary>
    Private Shared ReadOnly SupportedTypes As New HashSet(Of String)(StringComparer.Ordinal) From {
        "ControlTagNameCustomPropertyDef",
        "BoolCustomPropertyDef",
        "DoubleCustomPropertyDef",
        "IntegerCustomPropertyDef",
        "LocalizableStringCustomPropertyDef",
        "StringCustomPropertyDef",
        "SelectionCustomPropertyDef"
    }

    ''' <summary>
    ''' Each .ahc or .xml entry is parsed as its own document. Only XmlException is caught per
    ''' entry, so a missing or unreadable zip file still throws to the caller.
    ''' </summary>
    Public Shared Function ReadZip(filePath As String) As GemClassImportResult
        Dim result As New GemClassImportResult()
        Dim seenLinkedGems As New HashSet(Of String)(StringComparer.Ordinal)

        Using archive = ZipFile.OpenRead(filePath)
            For Each entry In archive.Entries
                ' An empty Name marks a folder entry. The extension check ignores case.
                If String.IsNullOrEmpty(entry.Name) OrElse (
                    Not entry.Name.EndsWith(".ahc", StringComparison.OrdinalIgnoreCase) AndAlso
                    Not entry.Name.EndsWith(".xml", StringComparison.OrdinalIgnoreCase)
                ) Then
                    Continue For
                End If

                Try
                    ' With DTDs prohibited and no resolver, a document that contains a DOCTYPE
                    ' raises XmlException. It is then reported as invalid XML instead of being
                    ' loaded.
                    Dim readerSettings As New XmlReaderSettings With {
                        .DtdProcessing = DtdProcessing.Prohibit,
                        .XmlResolver = Nothing
                    }
                    Dim document As XDocument
                    Using stream = entry.Open()
                        Using reader = XmlReader.Create(stream, readerSettings)
                            document = XDocument.Load(reader)
                        End Using
                    End Using

                    Dim gemClass = document.Root
                    ' A root other than GemClass is skipped without a warning, so unrelated XML
                    ' files in the archive are ignored quietly.
                    If gemClass Is Nothing OrElse gemClass.Name.LocalName <> "GemClass" Then Continue For

                    Dim className = CStr(gemClass.Attribute("Name"))
                    Dim classPath = CStr(gemClass.Attribute("Path"))
                    If String.IsNullOrWhiteSpace(className) OrElse
                       String.IsNullOrWhiteSpace(classPath) OrElse
                       Not classPath.StartsWith("Graphics.Libraries.", StringComparison.Ordinal) Then
                        result.Warnings.Add(entry.FullName & ": missing or invalid GEM Class Name/Path.")
                        Continue For
                    End If

                    ' The library is the first dotted segment after the prefix:
                    ' "Graphics.Libraries.Pumps.Sub" gives "Pumps". A Path of exactly
                    ' "Graphics.Libraries." gives an empty string, which falls into the warning
                    ' below.
                    Dim libraryName = classPath.Substring("Graphics.Libraries.".Length).Split("."c)(0)
                    If String.IsNullOrWhiteSpace(libraryName) Then
                        result.Warnings.Add(entry.FullName & ": library name is empty.")
                        Continue For
                    End If

                    Dim definition As New GemClassDefinition With {
                        .LinkedGem = libraryName & "." & className,
                        .SourceFile = entry.FullName
                    }

                    ' Duplicates are detected across the whole archive and are case-sensitive. The
                    ' first entry in archive order wins, and later ones produce warnings.
                    If Not seenLinkedGems.Add(definition.LinkedGem) Then
                        result.Warnings.Add(entry.FullName & ": duplicate GEM Class " &
                                            definition.LinkedGem & " was skipped.")
                        Continue For
                    End If

                    ' Only the first ControlTagNameCustomPropertyDef in a class is considered. The
                    ' flag is set before the name check, so if that first one is unnamed, later
                    ' tag properties are still skipped, with no warning of their own.
                    Dim foundTag = False
                    ' Property names must be unique within one class, compared case-sensitively.
                    Dim propertyNames As New HashSet(Of String)(StringComparer.Ordinal)
                    ' Properties are read only along GemClass > ConfigurationPane > PropertyGroup
                    ' named "BasicConfiguration" > Properties. Every step matches on local names,
                    ' so XML namespaces do not affect the lookup.
                    For Each configurationPane In gemClass.Elements().Where(
                        Function(element) element.Name.LocalName = "ConfigurationPane")
                        For Each basicConfiguration In configurationPane.Elements().Where(
                            Function(element) element.Name.LocalName = "PropertyGroup" AndAlso
                                               CStr(element.Attribute("Name")) = "BasicConfiguration")
                            For Each propertySection In basicConfiguration.Elements().Where(
                                Function(element) element.Name.LocalName = "Properties")
                                For Each [property] In propertySection.Elements()
                                    Dim propertyType = [property].Name.LocalName
                                    If Not SupportedTypes.Contains(propertyType) Then Continue For

                                    If propertyType = "ControlTagNameCustomPropertyDef" Then
                                        If foundTag Then Continue For
                                        foundTag = True
                                    End If

                                    Dim propertyName = CStr([property].Attribute("Name"))
                                    If String.IsNullOrWhiteSpace(propertyName) Then
                                        result.Warnings.Add(definition.LinkedGem & ": unnamed " & propertyType &
                                                            " was skipped.")
                                        Continue For
                                    End If
                                    If Not propertyNames.Add(propertyName) Then
                                        result.Warnings.Add(definition.LinkedGem & ": duplicate property " &
                                                            propertyName & " was skipped.")
                                        Continue For
                                    End If

                                    Dim importedProperty As New GemPropertyDefinition With {
                                        .Name = propertyName,
                                        .PropertyType = propertyType
                                    }

                                    Dim defaultValue = [property].Elements().FirstOrDefault(
                                        Function(element) element.Name.LocalName = "DefaultValue")
                                    If defaultValue IsNot Nothing Then
                                        Dim value = defaultValue.Elements().FirstOrDefault(
                                            Function(element) element.Name.LocalName = "Value")
                                        If value IsNot Nothing Then
                                            ' For localizable strings, the default is the English
                                            ' Content text, or Nothing if none exists. Other types
                                            ' take the full text of Value, including the text of
                                            ' its descendants.
                                            importedProperty.DefaultValue = If(propertyType = "LocalizableStringCustomPropertyDef",
                                                                               ReadEnglishText(value),
                                                                               value.Value)
                                        End If
                                    End If

                                    If propertyType = "SelectionCustomPropertyDef" Then
                                        Dim selectionOptions = [property].Elements().FirstOrDefault(
                                            Function(element) element.Name.LocalName = "OptionConfigurations")
                                        If selectionOptions IsNot Nothing Then
                                            For Each selectionOption In selectionOptions.Elements().Where(
                                                Function(element) element.Name.LocalName = "OptionConfiguration")
                                                Dim optionId = CStr(selectionOption.Attribute("OptionId"))
                                                Dim optionNameNode = selectionOption.Elements().FirstOrDefault(
                                                    Function(element) element.Name.LocalName = "OptionName")
                                                ' A missing OptionName and a missing English
                                                ' translation both give Nothing, so either case
                                                ' fails the check below.
                                                Dim optionName = If(optionNameNode Is Nothing, Nothing,
                                                                    ReadEnglishText(optionNameNode))

                                                ' An option with a blank ID or no English name is
                                                ' dropped with a warning. The property itself is
                                                ' still kept, even if it ends up with no options.
                                                If String.IsNullOrWhiteSpace(optionId) OrElse
                                                   String.IsNullOrWhiteSpace(optionName) Then
                                                    result.Warnings.Add(definition.LinkedGem & "." & propertyName &
                                                                        ": option missing an ID or English " &
                                                                        "name was skipped.")
                                                    Continue For
                                                End If

                                                importedProperty.Options.Add(New GemSelectionOption With {
                                                    .OptionId = optionId,
                                                    .DisplayName = optionName
                                                })
                                            Next
                                        End If
                                    End If

                                    definition.Properties.Add(importedProperty)
                                Next
                            Next
                        Next
                    Next

                    ' The class is added only after its properties are collected. Its LinkedGem
                    ' was already reserved above, so a later entry with the same name is still
                    ' treated as a duplicate.
                    result.GemClasses.Add(definition)
                Catch ex As XmlException
                    result.Warnings.Add(entry.FullName & ": invalid XML. " & ex.Message)
                End Try
            Next
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Searches all descendants, not just direct children, for the first LanguageValue whose Name
    ''' is exactly "en". It returns that element's first Content text, or Nothing when either
    ''' element is missing.
    ''' </summary>
    Private Shared Function ReadEnglishText(element As XElement) As String
        Dim languageValue = element.Descendants().FirstOrDefault(
            Function(node) node.Name.LocalName = "LanguageValue" AndAlso
                          CStr(node.Attribute("Name")) = "en")
        If languageValue Is Nothing Then Return Nothing

        Dim content = languageValue.Elements().FirstOrDefault(
            Function(node) node.Name.LocalName = "Content")
        Return If(content Is Nothing, Nothing, content.Value)
    End Function
End Class
