Imports FuseChartsEngine.Models

Namespace Services.IO

Public Interface ILoadFuseChartsPacks
    ''' <summary>
    ''' Counterpart to ISaveFuseChartsPacks.Save, rebuilding a FuseChartsPack from the file at path.
    ''' </summary>
    Function Load(path As String) As FuseChartsPack
End Interface
End Namespace
