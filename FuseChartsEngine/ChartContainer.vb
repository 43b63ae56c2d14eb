''' <summary>
''' Wraps a chart entity node with an optional saved position and size. Nothing means no value has
''' been saved.
''' </summary>
Public Class ChartContainer
    Public Property PersistedX As Double?
    Public Property PersistedY As Double?
    Public Property PersistedHeight As Double?
    Public Property PersistedWidth As Double?
    Public Property Child As Models.Visualisation.ChartEntityNode
End Class
