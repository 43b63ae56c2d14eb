Namespace Models.Visualisation

''' <summary>
''' Each member names a Boolean chart flag, which IChartService.GetChartState and SetChartState read
''' and write by enum value.
''' </summary>
Public Enum ChartStateProperty
    ShowDetails
    IsPortrait
    IsPositionLocked
    IsLegendEnabled
    IsCreatedTextEnabled
End Enum

End Namespace
