Imports Microsoft.VisualBasic.FileIO
Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Models.Visualisation
Imports FuseChartsEngine.Services.DataSources
Imports FuseChartsEngine.Services.Entities
Imports WelsaNor
Imports FuseChartsEngine.Services.UI

#Region "Interfaces"

''' <summary>
''' Returns a RestSharp client bound to the given base URL, so callers get a configured client
''' from the factory instead of building one themselves.
''' </summary>
Public Interface IRestClientFactory
    Function GetRestClient(baseUrl As String) As RestSharp.IRestClient
End Interface
Public Enum ShapeType
    Rectangle
    RoundedRectangle
    Ellipse
End Enum

''' <summary>
''' These numbers differ from the flags enum of the same name in FuseChartsEngine.Models, where
''' Pdf is 2 and Png is 4, so converting one to the other by number picks a different member.
''' </summary>
Public Enum FileTypes
    Pdf = 1
    Png = 2
End Enum

''' <summary>
''' CSV and GreatSoft match the CSVDataSource and GreatSoftDataSource classes, which both
''' implement IDataSource.
''' </summary>
Public Enum DataSourceType
    Aps
    GreatSoft
    CSV
End Enum
#End Region
