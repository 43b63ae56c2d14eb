Imports System.Runtime.Serialization
Imports System.ComponentModel

Namespace Models.Visualisation
    ''' <summary>
    ''' The KnownType attributes let DataContractSerializer read and write the two concrete
    ''' subclasses wherever a member is typed as this abstract base, such as Chart.ChartNodes.
    ''' </summary>
    <DataContract>
    <KnownType(GetType(ChartEntityNode))>
    <KnownType(GetType(ChartAnnotationNode))>
    Public MustInherit Class ChartNode
        Implements INotifyPropertyChanged

        <DataMember>
        Public Property ReferenceId As String 'EntityId

        <DataMember>
        Public Property DrawProperties As ShapeDrawProperties

        ''' <summary>
        ''' DataContractSerializer does not run field initializers, so a loaded node whose data
        ''' lacks this member gets False rather than True.
        ''' </summary>
        <DataMember>
        Public Property ShowOnMainChart As Boolean = True

        ''' <summary>
        ''' The position and size values are nullable, so Nothing marks a node whose geometry has
        ''' not been stored yet.
        ''' </summary>
        <DataMember>
        Public Property PersistedX As Double?   'Left
        <DataMember>
        Public Property PersistedY As Double?   'Top
        <DataMember>
        Public Property PersistedWidth As Double?
        <DataMember>
        Public Property PersistedHeight As Double?

        <DataMember>
        Public Property PersistedColor As String    'HexString
        <DataMember>
        Public Property PersistedBorder As String   'HexString
        <DataMember>
        Public Property PersistedFontProperties As FontProperties

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected so that subclasses can raise change notifications, because the event itself
        ''' can only be raised inside this class.
        ''' </summary>
        Protected Sub FirePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

End Namespace
