Imports FuseChartsEngine.Models
Imports System.IO

Namespace Services.IO

Public Interface ISaveFuseChartsPacks
    ''' <summary>
    ''' The path and Stream overloads share the optional updateHash, which is False unless passed;
    ''' HasChanged is the matching query on a pack.
    ''' </summary>
    Sub Save(ByVal pack As FuseChartsPack, path As String, Optional updateHash As Boolean = False)
    Sub Save(ByVal pack As FuseChartsPack, stream As Stream, Optional updateHash As Boolean = False)
    Function HasChanged(pack As FuseChartsPack) As Boolean
End Interface

End Namespace
