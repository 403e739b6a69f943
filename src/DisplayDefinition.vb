''' <summary>
''' Plain property holders with no logic that describe a display: general values, positioned devices
''' with property values, page connections, unit fields and alarm lists, each item carrying an
''' ExcelRow number.
''' </summary>
Public Class DisplayDeviceDefinition
    Public Property ExcelRow As Integer
    Public Property LinkedGem As String
    Public Property X As Long
    Public Property Y As Long
    ''' <summary>
    ''' Keys compare ordinally and case-sensitively, so names differing only in case stay separate
    ''' entries.
    ''' </summary>
    Public Property PropertyValues As New Dictionary(Of String, String)(StringComparer.Ordinal)
End Class

Public Class DisplayDefinition
    ''' <summary>
    ''' Keys here ignore case, so differently cased names share one entry.
    ''' </summary>
    Public Property GeneralInfo As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property Devices As New List(Of DisplayDeviceDefinition)
    Public Property PageConnections As New List(Of DisplayPageConnection)

    Public Property EmInfoGem As String
    Public Property EmNames As New List(Of String)

    Public Property UnitInfoGem As String
    Public Property UnitName As String
    Public Property UnitSupportModule As String

    Public Property AlarmLists As New List(Of DisplayAlarmList)
End Class

Public Class DisplayPageConnection
    Public Property ExcelRow As Integer
    Public Property Label As String
    Public Property OpenDisplay As String
    Public Property Shape As String
    Public Property Description As String
End Class

Public Class DisplayAlarmList
    Public Property ExcelRow As Integer
    Public Property NamesFor As String
    ''' <summary>
    ''' The list starts empty, never Nothing, so it can be appended to directly.
    ''' </summary>
    Public Property FilterNames As New List(Of String)
End Class
