' Hosts the program's menus and editors and forwards most menu commands to the controller. The
' controller is handed over by Init after construction, and every menu handler assumes Init has
' run. Init subscribes to the controller's pack and quit events to update the title, clear the
' editors and close the window. The controller places editors through the IDisplayEditors methods,
' which rebuild a grid of columns. Closing, whether from Quit or the window frame, first asks the
' controller to close the pack, and that request can be refused.
Imports System.ComponentModel
Imports FuseChartsEngine.Controllers
Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.Visualisation
Imports FuseChartsEngine.Services.Entities
Imports FuseChartsEngine.Services.Internet
Imports FuseChartsEngine.Services.Runtime
Imports FuseChartsEngine.Services.UI
Imports FuseChartsEngine.Services.Visualisation

Namespace Windows
    ''' <summary>
    ''' The program's window: menus that call the controller, and the entity editor, the chart
    ''' editor or both side by side. It owns the dialogs that take it.
    ''' </summary>
    Public Class FuseChartsMainWindow
        Implements IDisplayEditors

        Private ReadOnly _productInfoProvider As IProductInfoProvider
        Private ReadOnly _endpointResolver As IEndpointResolver
        ''' <summary>
        ''' A second endpoint resolver, used only for the support ticket window.
        ''' </summary>
        Private ReadOnly _melneniaEndpointResolver As IEndpointResolver
        Private ReadOnly _assemblyHelper As IAssemblyHelper
        Private _controller As FuseChartsController
        ''' <summary>
        ''' Set only by the controller's Quitting event, just before the window closes itself.
        ''' </summary>
        Private _quitting As Boolean

        Public Sub New(productInfoProvider As IProductInfoProvider, endpointResolver As IEndpointResolver, melneniaEndpointResolver As IEndpointResolver, assemblyHelper As IAssemblyHelper)
            InitializeComponent()
            _productInfoProvider = productInfoProvider
            _endpointResolver = endpointResolver
            _melneniaEndpointResolver = melneniaEndpointResolver
            _assemblyHelper = assemblyHelper
            Title = productInfoProvider.ProductName
        End Sub

        ''' <summary>
        ''' Hands the window its controller, which is built after it.
        ''' </summary>
        Public Sub Init(controller As FuseChartsController)
            _controller = controller
            ' The controller holds these lambdas for as long as it lives. Unloading a pack also
            ' empties the editor host, so no editor of the old pack stays on screen.
            AddHandler controller.PackLoaded, Sub(pack As FuseChartsPack) Title = $"{pack.GroupName} - {_productInfoProvider.ProductName}"
            AddHandler controller.PackUnloaded, Sub(pack As FuseChartsPack)
                                                    Title = _productInfoProvider.ProductName
                                                    EditorHost.Children.Clear()
                                                End Sub
            AddHandler controller.Quitting, Sub()
                                                ' The flag is set before Close so that ShowMain can
                                                ' tell the window was already closed if Quitting
                                                ' fires before the window is shown.
                                                _quitting = True
                                                Close()
                                            End Sub
        End Sub

#Region "IDisplayEditors"
        ''' <summary>
        ''' Quit chosen before the window was ever shown has already closed it, so it isn't shown.
        ''' </summary>
        Private Sub ShowMain() Implements IDisplayEditors.ShowDialog
            If Not _quitting Then ShowDialog()
        End Sub

        Public Sub Display(entityEditor As IEntityEditor) Implements IDisplayEditors.Display
            Host(entityEditor)
        End Sub

        Public Sub Display(chartEditor As IChartEditor) Implements IDisplayEditors.Display
            Host(chartEditor)
        End Sub

        Public Sub Display(entityEditor As IEntityEditor, chartEditor As IChartEditor) Implements IDisplayEditors.Display
            Host(entityEditor, chartEditor)
        End Sub

        ''' <summary>
        ''' The editors side by side, with a splitter between two.
        ''' </summary>
        Private Sub Host(ParamArray editors As Object())
            ' Columns are rebuilt from scratch each time, so a call with one editor drops any
            ' earlier splitter and second column.
            EditorHost.Children.Clear()
            EditorHost.ColumnDefinitions.Clear()
            ' Each editor must be a UIElement; Cast throws InvalidCastException for any other
            ' object.
            For Each editor In editors.Cast(Of UIElement)()
                ' From the second editor on, an Auto-width column holding a 5-wide splitter goes
                ' before it. With two editors, the entity editor sits in column 0, the splitter in
                ' column 1 and the chart editor in column 2. Only the editor columns take star
                ' width, so they share the remaining space.
                If EditorHost.Children.Count > 0 Then
                    EditorHost.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
                    Dim splitter As New GridSplitter With {.Width = 5, .HorizontalAlignment = HorizontalAlignment.Stretch}
                    Grid.SetColumn(splitter, EditorHost.ColumnDefinitions.Count - 1)
                    EditorHost.Children.Add(splitter)
                End If
                EditorHost.ColumnDefinitions.Add(New ColumnDefinition())
                Grid.SetColumn(editor, EditorHost.ColumnDefinitions.Count - 1)
                EditorHost.Children.Add(editor)
            Next
        End Sub
#End Region

        Private Sub WindowClosing(sender As Object, e As CancelEventArgs)
            ' Before Init there is no controller, and closing goes ahead. After Init, ClosePack
            ' returning False cancels the close, which also stops Quit from closing the window.
            If _controller IsNot Nothing AndAlso Not _controller.ClosePack() Then e.Cancel = True
        End Sub

        Private Sub NewFromTableClick(sender As Object, e As RoutedEventArgs)
            _controller.NewFromTable()
        End Sub

        Private Sub StartPageClick(sender As Object, e As RoutedEventArgs)
            _controller.Quickstart(False)
        End Sub

        Private Sub OpenClick(sender As Object, e As RoutedEventArgs)
            _controller.LoadFromFileDialog()
        End Sub

        Private Sub SaveClick(sender As Object, e As RoutedEventArgs)
            _controller.SaveToFileDialog(False)
        End Sub

        Private Sub SaveAsClick(sender As Object, e As RoutedEventArgs)
            _controller.SaveToFileDialog(True)
        End Sub

        Private Sub ImportEntitiesClick(sender As Object, e As RoutedEventArgs)
            _controller.ImportEntities()
        End Sub

        Private Sub ExportPdfClick(sender As Object, e As RoutedEventArgs)
            _controller.ExportToPdf()
        End Sub

        Private Sub ExportImageClick(sender As Object, e As RoutedEventArgs)
            _controller.ExportToImage()
        End Sub

        Private Sub ExportClipboardClick(sender As Object, e As RoutedEventArgs)
            _controller.ExportToClipboard()
        End Sub

        Private Sub QuitClick(sender As Object, e As RoutedEventArgs)
            ' Close goes through WindowClosing, so the pack is closed first and quitting can be
            ' refused there.
            Close()
        End Sub

        Private Sub AddEntityClick(sender As Object, e As RoutedEventArgs)
            _controller.AddEntity()
        End Sub

        Private Sub AddAnnotationClick(sender As Object, e As RoutedEventArgs)
            ' InputBox gives an empty string when cancelled, so a cancel adds nothing, just as
            ' blank text does.
            Dim content = Microsoft.VisualBasic.Interaction.InputBox("Text of the annotation:", "Add annotation")
            If Not String.IsNullOrWhiteSpace(content) Then _controller.AddAnnotation(content)
        End Sub

        Private Sub DeleteNodesClick(sender As Object, e As RoutedEventArgs)
            _controller.DeleteNodesFromChart()
        End Sub

        Private Sub EditModeClick(sender As Object, e As RoutedEventArgs)
            _controller.EditMode()
        End Sub

        Private Sub ChartModeClick(sender As Object, e As RoutedEventArgs)
            _controller.ChartMode()
        End Sub

        Private Sub BothModesClick(sender As Object, e As RoutedEventArgs)
            _controller.BothModes()
        End Sub

        Private Sub ZoomInClick(sender As Object, e As RoutedEventArgs)
            _controller.ZoomInChart()
        End Sub

        Private Sub ZoomOutClick(sender As Object, e As RoutedEventArgs)
            _controller.ZoomOutChart()
        End Sub

        Private Sub ResetZoomClick(sender As Object, e As RoutedEventArgs)
            _controller.ResetZoom()
        End Sub

        Private Sub RefreshChartClick(sender As Object, e As RoutedEventArgs)
            _controller.ForceChartRefresh()
        End Sub

        Private Sub ViewMenuOpened(sender As Object, e As RoutedEventArgs)
            ' The check marks are reread from the controller each time the View menu opens, so
            ' they show the controller's state at that moment rather than the last click.
            For Each item In {ShowDetailsItem, PortraitItem, LegendItem, CreatedTextItem}
                item.IsChecked = _controller.GetChartState(CType(item.Tag, ChartStateProperty))
            Next
        End Sub

        Private Sub ChartStateClick(sender As Object, e As RoutedEventArgs)
            Dim item = DirectCast(sender, MenuItem)
            ' The Tag names which chart state the item stands for, and the item's checked state at
            ' the click is passed as the new value.
            _controller.SetChartState(CType(item.Tag, ChartStateProperty), item.IsChecked)
        End Sub

        Private Sub ResourcePacksClick(sender As Object, e As RoutedEventArgs)
            _controller.ManageResourcePacks()
        End Sub

        Private Sub LicensingClick(sender As Object, e As RoutedEventArgs)
            _controller.ShowLicensing()
        End Sub

        Private Sub TutorialClick(sender As Object, e As RoutedEventArgs)
            Dim tutorial = _endpointResolver.ResolveHttpEndpointNoThrow("tutorial_video")
            ' A Nothing endpoint gets a message; otherwise the address is started as a process so
            ' the system opens it.
            If tutorial Is Nothing Then
                MessageBox.Show(Me, "The tutorial could not be found.", Title)
            Else
                Process.Start(tutorial.ToString())
            End If
        End Sub

        Private Sub SupportTicketClick(sender As Object, e As RoutedEventArgs)
            ' A fresh support ticket window is made for each click, owned by this window and shown
            ' modally; Call lets the method run on the New expression.
            Call New SupportTicketWindow(_melneniaEndpointResolver, _assemblyHelper) With {.Owner = Me}.ShowDialog()
        End Sub

        Private Sub AboutClick(sender As Object, e As RoutedEventArgs)
            _controller.About()
        End Sub
    End Class
End Namespace
