Imports System.ComponentModel
Imports System.Windows

Namespace Models.Visualisation
    ''' <summary>
    ''' Holds a connector's stored state: begin and end ID strings with optional anchor numbers,
    ''' mode, type, label text, font and a list of points, where nullable fields leave Nothing for
    ''' values that were never stored.
    ''' </summary>
    Public Class ChartLine
        Implements INotifyPropertyChanged

        Public Property PersistedLineColor As String
        Public Property PersistedBeginID As String
        Public Property PersistedBeginAnchor As Integer?
        Public Property PersistedEndID As String
        Public Property PersistedEndAnchor As Integer?
        Public Property PersistedLineMode As LineMode?
        Public Property PersistedLineType As LineType?

        Public Property PersistedContent As String
        Public Property PersistedFontProperties As FontProperties
        ''' <summary>
        ''' Points are WPF Point structures, so a null list and an empty list are different states a
        ''' caller may need to tell apart.
        ''' </summary>
        Public Property PersistedPoints As List(Of Point)

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    End Class
End Namespace
