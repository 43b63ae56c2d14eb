Imports Microsoft.Win32
Imports System.Windows
Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Services.Runtime

Namespace Services.IO
''' <summary>
''' Shows Windows Forms save and open dialogs filtered to the product's export types.
''' </summary>
Public Class FileDialog
    Implements ISaveDialog, ILoadDialog

    Private ReadOnly _productInfoProvider As IProductInfoProvider

    Public Sub New(productInfoProvider As IProductInfoProvider)
            _productInfoProvider = productInfoProvider
        End Sub

    Public Function GetSavePath(pack As FuseChartsPack, Optional fileTypes As FileTypes = FileTypes.Pdf) As String Implements ISaveDialog.GetSavePath

        ' Suggests the pack's group name with : ' . \ and / removed. For example, "Q1: Sales/UK"
        ' becomes "Q1 SalesUK".
        Dim dlg As Windows.Forms.SaveFileDialog = New Windows.Forms.SaveFileDialog With {
            .FileName = pack.GroupName.Replace(":", "").Replace("'", "").Replace(".", "").Replace("\", "").Replace("/", ""),
            .Filter = GetFilters(fileTypes),
            .DefaultExt = GetDefaultExt(fileTypes)
        }

        ' Returns an empty string when the user cancels.
        If dlg.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            Return ""
        End If

        Return dlg.FileName
    End Function

    Public Function GetLoadPath(Optional fileTypes As FileTypes = FileTypes.Pdf) As String Implements ILoadDialog.GetLoadPath

        Dim dlg As Windows.Forms.OpenFileDialog = New Windows.Forms.OpenFileDialog With {
            .Filter = GetFilters(fileTypes),
            .DefaultExt = GetDefaultExt(fileTypes)
        }

        ' A cancelled dialog leaves FileName empty, so callers receive "".
        dlg.ShowDialog()
        Return dlg.FileName
    End Function

    ''' <summary>
    ''' Joins the flagged patterns with semicolons and trims the trailing one. Pdf and Png together
    ''' give "Product file (*.pdf;*.png)|*.pdf;*.png", with the product's simple name in place of
    ''' Product. With neither flag, the pattern part is empty.
    ''' </summary>
    Private Function GetFilters(fileTypes As FileTypes) As String
        Dim retVal = ""

        If fileTypes.HasFlag(FileTypes.Pdf) Then
            retVal = $"{retVal}*.pdf;"
        End If
        If fileTypes.HasFlag(FileTypes.Png) Then
            retVal = $"{retVal}*.png;"
        End If

        If retVal.Length > 0 Then
            retVal = retVal.Substring(0, retVal.Length - 1)
        End If

        Return $"{_productInfoProvider.SimpleProductName} file ({retVal})|{retVal}"
    End Function

    ''' <summary>
    ''' Pdf wins when both flags are set. With neither flag, the product's own file extension is
    ''' used.
    ''' </summary>
    Private Function GetDefaultExt(fileTypes As FileTypes) As String
        If fileTypes.HasFlag(FileTypes.Pdf) Then
            Return "pdf"
        ElseIf fileTypes.HasFlag(FileTypes.Png) Then
            Return "png"
        End If

        Return $"{_productInfoProvider.ProductFileExtension}"

    End Function

End Class
End Namespace
