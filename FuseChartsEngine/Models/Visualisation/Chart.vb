Imports System.Runtime.Serialization
Imports System.Collections.ObjectModel

Namespace Models.Visualisation
    ''' <summary>
    ''' DataContractSerializer writes only the DataMember properties, so Pack and ShouldBeRebuilt
    ''' are not saved and come back as Nothing and False after a load.
    ''' </summary>
    <DataContract>
    Public Class Chart

        Public Property Pack As FuseChartsPack

        <DataMember>
        Public Property ChartNodes As ObservableCollection(Of ChartNode)
        <DataMember>
        Public Property ChartLines As ObservableCollection(Of ChartLine)
        <DataMember>
        Public Property ChartContainers As ObservableCollection(Of ChartContainer)

        <DataMember>
        Public Property ShowDetails As Boolean
        <DataMember>
        Public Property IsPortrait As Boolean
        <DataMember>
        Public Property IsLegendEnabled As Boolean
        <DataMember>
        Public Property IsCreatedTextEnabled As Boolean

        ''' <summary>
        ''' Runtime-only flag, with no DataMember attribute, so it never survives a save and load.
        ''' </summary>
        Public Property ShouldBeRebuilt As Boolean

    End Class
End Namespace
