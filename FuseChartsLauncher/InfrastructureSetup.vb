' Builds the application's whole object graph by hand. Each service is created once and passed
' into the constructors of the services that depend on it, so the order of the Dim lines follows
' those dependencies: the file system service comes before the config service, and the entity
' service before the relationship and chart services. Windows and editors that may be opened many
' times are passed as lambdas, so a new instance is made on each call instead of at startup. The
' controller and the main window refer to each other, and the final Init call closes that loop.
Imports FuseChartsEngine
Imports FuseChartsEngine.Controllers
Imports FuseChartsEngine.Services.Annotations
Imports FuseChartsEngine.Services.Config
Imports FuseChartsEngine.Services.DataSources
Imports FuseChartsEngine.Services.Entities
Imports FuseChartsEngine.Services.Internet
Imports FuseChartsEngine.Services.IO
Imports FuseChartsEngine.Services.Licensing
Imports FuseChartsEngine.Services.QuickStart
Imports FuseChartsEngine.Services.Resources
Imports FuseChartsEngine.Services.Runtime
Imports FuseChartsEngine.Services.Samples
Imports FuseChartsEngine.Services.Tutorial
Imports FuseChartsEngine.Services.UI
Imports FuseChartsEngine.Services.Visualisation
Imports FuseChartsUI.Controls
Imports FuseChartsUI.Windows
Imports FuseChartsCryptolens
Imports FuseChartsCryptolens.Services

Public Class InfrastructureSetup

    ''' <summary>
    ''' Each call builds a new, separate set of services and a new main window, then returns the
    ''' controller wired to them.
    ''' </summary>
    Public Shared Function GetFuseChartsController() As FuseChartsController
        'Do it this way so we can mock out any components
        Dim productInfoProvider As New ProductInfoProvider
        Dim filesystemService As New FilesystemService(productInfoProvider)
        Dim filesystemHelper As New FilesystemHelper
        Dim configService As New UserConfigService(filesystemService)
        Dim restClientFactory As New RestClientFactory
        ' Both resolvers share one REST client factory and differ only in the key string. The
        ' first is also given to the about window, the updater and the tutorial, while both are
        ' given to the main window.
        Dim endpointResolver As EndpointResolver = New EndpointResolver("fusecharts", restClientFactory)
        Dim melneniaEndpointResolver As EndpointResolver = New EndpointResolver("melnenia", restClientFactory)
        Dim zipperService As New ZipperService
        Dim assemblyHelper As New AssemblyHelper
        ' Several editors below need the main window, so it is created here, ahead of the
        ' controller it is later bound to.
        Dim fuseChartsMainWindow As New FuseChartsMainWindow(productInfoProvider, endpointResolver, melneniaEndpointResolver, assemblyHelper)
        Dim propertyService As New PropertyService
        Dim entityService As New EntityService(propertyService)
        Dim annotationService As New AnnotationService
        Dim relationshipService As New RelationshipService(entityService)
        Dim resourcePackListService As New ResourcePackListService(configService)
        Dim resourcePackService As New ResourcePackService(filesystemService, resourcePackListService)
        ' The chart service and the chart editor share this one formatting provider instance,
        ' which reads from the resource pack service.
        Dim formattingOptionsProvider As New FormattingOptionsProvider(resourcePackService)
        Dim chartService As New ChartService(entityService, annotationService, relationshipService, formattingOptionsProvider)
        Dim fileDialog As New FileDialog(productInfoProvider)
        Dim serialiser As New FuseChartsSerializer(zipperService, productInfoProvider, assemblyHelper, annotationService)
        Dim licenseService As New CryptolensLicenseService(New CryptolensSerializer, filesystemService, productInfoProvider)
        ' The license window is built only when the manager calls this factory, and it shares the
        ' same license service instance.
        Dim licenseManager As New LicenseManager(licenseService, Function() New LicenseWindow(assemblyHelper, licenseService, productInfoProvider))
        Dim odbcConnectionProvider As New OdbcConnectionProvider
        Dim dataSourceFactory As New DataSourceFactory(odbcConnectionProvider, entityService)
        ' The manager gets factories, not windows. The select-window factory itself takes a
        ' factory that maps a DataSourceType to its editor, and each editor gets
        ' dataSourceFactory.GetDataSource so it can build the source it configures.
        Dim dataSourceManager As New DataSourceManager(
            Function()
                Return New DataSourceSelectWindow(configService,
                    Function(configType As DataSourceType) As IDataSourceConfigEditorWindow
                        Dim editorWindow As IDataSourceConfigEditorWindow
                        ' Only Aps, GreatSoft and CSV have editors. Any other type throws
                        ' InvalidOperationException at the moment the select window asks for an
                        ' editor, not at startup.
                        Select Case configType
                            Case DataSourceType.Aps
                                editorWindow = New ApsConfigEditorWindow(AddressOf dataSourceFactory.GetDataSource)
                            Case DataSourceType.GreatSoft
                                editorWindow = New GreatSoftConfigEditorWindow(AddressOf dataSourceFactory.GetDataSource)
                            Case DataSourceType.CSV
                                editorWindow = New CSVConfigEditorWindow(AddressOf dataSourceFactory.GetDataSource)
                            Case Else
                                Throw New InvalidOperationException("Invalid datasource configuration type")
                        End Select
                        Return editorWindow
                    End Function)
            End Function,
            AddressOf dataSourceFactory.GetDataSource,
            Function() New GroupSelectorWindow(),
            Function() New EntityMultiSelectorWindow(),
            entityService)
        Dim sampleProvider As New SampleProvider(entityService, relationshipService)

        ' The arguments are positional, so their order must match the controller's constructor.
        ' The fileDialog and the serialiser each fill two parameters with one instance, and the
        ' serialiser also goes to the printer. The entity editor and the resource pack list editor
        ' get nested factories, so their sub-windows are made on demand. The EULA window loads its
        ' document from a pack URI inside the UI assembly.
        Dim controller As New FuseChartsController(configService, productInfoProvider, fuseChartsMainWindow, filesystemService, filesystemHelper, licenseManager, Function() New SplashWindow(assemblyHelper, productInfoProvider), Function() New QuickStartWindow(assemblyHelper, productInfoProvider, MenuAction.NotChosen), Function() New StartupWizard(assemblyHelper, productInfoProvider, filesystemService, filesystemHelper, New ShortcutHelper(filesystemService, filesystemHelper)), entityService, New EntityEditor(entityService, annotationService, Function() New DetailsEditor(fuseChartsMainWindow, entityService), Function() New OwnershipEditor(relationshipService, fuseChartsMainWindow), Function() New ControlEditor(relationshipService, fuseChartsMainWindow)), fileDialog, fileDialog, serialiser, serialiser, chartService, New FuseChartsUI.Controls.DevExpressChartEditor(chartService, New WpfPrinter(serialiser, fileDialog, zipperService), resourcePackService, productInfoProvider, formattingOptionsProvider, annotationService, entityService), Function() New AboutWindow(assemblyHelper, productInfoProvider, endpointResolver), New Updater(assemblyHelper, productInfoProvider, endpointResolver, restClientFactory), resourcePackListService, Function() New ResourcePackListEditor(resourcePackListService, resourcePackService, fuseChartsMainWindow, Function() New ResourcePackEditor(resourcePackService, fuseChartsMainWindow), productInfoProvider), dataSourceManager, Function() New SampleWindow(sampleProvider), Function() New TextWindow("EULA Agreement", "", New Uri("pack://application:,,,/FuseChartsUI;component/Resources/Documents/EULA.rtf", UriKind.Absolute), TextWindow.ButtonAction.None), New Tutorial(endpointResolver), annotationService)
        ' The window was constructed without the controller, so callers only receive the
        ' controller after it has been handed to the window here.
        fuseChartsMainWindow.Init(controller) 'hack but we have a circular dependency between these two objects...
        Return controller
    End Function

End Class
