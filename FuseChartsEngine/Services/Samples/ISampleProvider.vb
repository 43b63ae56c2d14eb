Imports FuseChartsEngine.Models

Namespace Services.Samples

Public Interface ISampleProvider

    ''' <summary>
    ''' Returns nothing, so the sample reaches the caller only through the pack passed in;
    ''' SampleType picks one of four sizes.
    ''' </summary>
    Sub GetSample(pack As FuseChartsPack, type As SampleType)

End Interface

Public Interface ISampleWindow
    ''' <summary>
    ''' Unlike ISampleProvider, this takes no SampleType and returns a Boolean.
    ''' </summary>
    Function GetSample(pack As FuseChartsPack) As Boolean
End Interface

Public Enum SampleType
    Simple
    Medium
    Complex
    VeryComplex
End Enum

End Namespace
