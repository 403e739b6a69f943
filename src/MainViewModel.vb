Imports System.ComponentModel
Public Class MainViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises one PropertyChanged per name given. Status and AppVersion are auto-properties that do
    ''' not notify, so callers must call Notify after changing them.
    ''' </summary>
    Public Sub Notify(ParamArray props As String())
        For Each prop In props
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
        Next
    End Sub

    Public Property Status As String
    Public Property AppVersion As String
End Class
