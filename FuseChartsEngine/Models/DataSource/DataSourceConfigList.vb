Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization

Namespace Models.DataSource
    ''' <summary>
    ''' Configs is declared as the abstract base type, so these KnownType entries let the serialiser
    ''' accept the concrete subclasses in it.
    ''' </summary>
    <KnownType(GetType(CSVConfig))>
    <KnownType(GetType(ApsConfig))>
    Public Class DataSourceConfigList
        Public Configs As ObservableCollection(Of DataSourceConfig)

        Public Sub New()
            ' Configs is created here, so it is never Nothing right after construction. It is a
            ' public field, though, and can be replaced.
            Configs = New ObservableCollection(Of DataSourceConfig)
        End Sub
    End Class
End Namespace
