' Offers every SampleType value, with the first preselected, and on OK asks the sample provider to
' fill the given pack with the chosen sample. GetSample reports success by looking at the pack
' afterwards, not at anything the provider returns.
Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Services.Samples

Namespace Windows
    ''' <summary>
    ''' Lists the samples; the one chosen fills the pack.
    ''' </summary>
    Public Class SampleWindow
        Implements ISampleWindow

        Private ReadOnly _sampleProvider As ISampleProvider

        Public Sub New(sampleProvider As ISampleProvider)
            InitializeComponent()
            _sampleProvider = sampleProvider
            SampleList.ItemsSource = [Enum].GetValues(GetType(SampleType))
            SampleList.SelectedIndex = 0
        End Sub

        ''' <summary>
        ''' True when the chosen sample gave the pack entities.
        ''' </summary>
        Public Function GetSample(pack As FuseChartsPack) As Boolean Implements ISampleWindow.GetSample
            ' Cancel returns False without passing the pack to the provider.
            If ShowDialog() <> True Then Return False
            _sampleProvider.GetSample(pack, DirectCast(SampleList.SelectedItem, SampleType))
            Return pack.EntityList IsNot Nothing AndAlso pack.EntityList.Any()
        End Function

        Private Sub OkClick(sender As Object, e As RoutedEventArgs)
            ' OK does nothing without a selection.
            If SampleList.SelectedItem IsNot Nothing Then DialogResult = True
        End Sub
    End Class
End Namespace
