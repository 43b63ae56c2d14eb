Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.Exceptions
Imports FuseChartsEngine.Services.Annotations
Imports FuseChartsEngine.Services.Config
Imports FuseChartsEngine.Services.DataSources
Imports FuseChartsEngine.Services.Entities
Imports FuseChartsEngine.Services.IO
Imports FuseChartsEngine.Services.Licensing
Imports FuseChartsEngine.Services.Logging
Imports FuseChartsEngine.Services.QuickStart
Imports FuseChartsEngine.Services.Resources
Imports FuseChartsEngine.Services.Runtime
Imports FuseChartsEngine.Services.Samples
Imports FuseChartsEngine.Services.Tutorial
Imports FuseChartsEngine.Services.UI
Imports FuseChartsEngine.Services.Visualisation
Imports System.IO
Imports System.Windows

Namespace Controllers
    ''' <summary>
    ''' Coordinates one open chart pack across the entity editor, the chart editor and the editor
    ''' window, and handles start-up, the quick-start menu, saving, loading and export. Every
    ''' pack-creating path first clears the current pack, builds and attaches its annotation list,
    ''' entities and chart, and raises PackLoaded. It then shows the entity editor. Most public
    ''' members catch their own exceptions and route them through HandleException, so callers
    ''' usually get no exception back.
    ''' </summary>
    Public Class FuseChartsController

        ''' <summary>
        ''' Occurs when a chart pack has been loaded
        ''' </summary>
        ''' <param name="pack"></param>
        Public Event PackLoaded(pack As FuseChartsPack)

        ''' <summary>
        ''' Occurs when a chart pack has been closed
        ''' </summary>
        ''' <param name="pack"></param>
        Public Event PackUnloaded(pack As FuseChartsPack)

        ''' <summary>
        ''' Occurs when an internal exception is thrown
        ''' </summary>
        ''' <param name="exception"></param>
        ''' <param name="logPath"></param>
        Public Event ExceptionThrown(exception As Exception, logPath As String)

        ''' <summary>
        ''' Occurs when the current chart and editor are about to be quit
        ''' </summary>
        Public Event Quitting()

        ''' <summary>
        ''' All collaborators are injected and never replaced. The Func fields are factories that
        ''' are called once for each use, so each dialog or window is created new every time it is
        ''' shown.
        ''' </summary>
        ReadOnly _productInfoProvider As IProductInfoProvider
        ReadOnly _userConfigService As IUserConfigService
        ReadOnly _editorDisplayer As IDisplayEditors
        ReadOnly _filesystemService As IFilesystemService
        ReadOnly _filesystemHelper As IFilesystemHelper
        ReadOnly _licenseManager As ILicenseManager
        ReadOnly _splashWindowFactory As Func(Of ISplashWindow)
        ReadOnly _quickStartWindowFactory As Func(Of IQuickStartWindow)
        ReadOnly _startupWizardFactory As Func(Of IStartupWizard)
        ReadOnly _entityService As IEntityService
        ReadOnly _annotationService As IAnnotationService
        ReadOnly _entityEditor As IEntityEditor
        ReadOnly _fileSaveDialog As ISaveDialog
        ReadOnly _fileLoadDialog As ILoadDialog
        ReadOnly _fileSaver As ISaveFuseChartsPacks
        ReadOnly _fileLoader As ILoadFuseChartsPacks
        ReadOnly _chartService As IChartService
        ReadOnly _chartEditor As IChartEditor
        ReadOnly _aboutWindowFactory As Func(Of IAboutWindow)
        ReadOnly _updater As IUpdater
        ReadOnly _resourcePackListService As IResourcePackListService
        ReadOnly _resourcePackListWindowFactory As Func(Of IResourcePackListEditor)
        ReadOnly _dataSourceManager As DataSourceManager
        ReadOnly _sampleWindowFactory As Func(Of ISampleWindow)
        ReadOnly _eulaTextWindowFactory As Func(Of ITextWindow)
        ReadOnly _tutorial As ITutorial
        ''' <summary>
        ''' The pack being edited, or Nothing while no pack is open. Every creation path resets it
        ''' to Nothing when building fails, so a half-built pack is not left current.
        ''' </summary>
        Dim _fuseChartsPack As FuseChartsPack
        ''' <summary>
        ''' Records which editors were last put on screen. EditEntityFromChart reads it to decide
        ''' whether the entity editor must be brought up next to the chart.
        ''' </summary>
        Dim _currentMode As CurrentMode

        ''' <summary>
        ''' Reads through the current pack, so it throws NullReferenceException while no pack is
        ''' open. Callers in this class read it inside Try blocks.
        ''' </summary>
        Public ReadOnly Property EntityList As Entities.EntityList
            Get
                Return _fuseChartsPack.EntityList
            End Get
        End Property

        Public ReadOnly Property AnnotationList As Annotations.AnnotationList
            Get
                Return _fuseChartsPack.AnnotationList
            End Get
        End Property

        ''' <summary>
        ''' Both means the entity editor and the chart editor are displayed together. Closed is set
        ''' whenever ClosePack succeeds, even if no pack was open.
        ''' </summary>
        Private Enum CurrentMode
            Closed
            Edit
            Chart
            Both
        End Enum

        ''' <summary>
        ''' Compared with the EulaVersion saved in the user config. Any user whose saved value is
        ''' lower is shown the agreement again, so raising this number makes every user accept once
        ''' more.
        ''' </summary>
        Const EULA_VERSION As Integer = 1I

        Public Sub New(userConfigService As IUserConfigService, productInfoProvider As IProductInfoProvider, editorDisplayer As IDisplayEditors, filesystemService As IFilesystemService, filesystemHelper As IFilesystemHelper, licenseManager As ILicenseManager, splashWindowFactory As Func(Of ISplashWindow), quickStartWindowFactory As Func(Of IQuickStartWindow), startupWizardFactory As Func(Of IStartupWizard), entityService As IEntityService, entityEditor As IEntityEditor, fileSaveDialog As ISaveDialog, fileLoadDialog As ILoadDialog, fileSaver As ISaveFuseChartsPacks, fileLoader As ILoadFuseChartsPacks, chartService As IChartService, chartEditor As IChartEditor, aboutWindowFactory As Func(Of IAboutWindow), updater As IUpdater, resourcePackListService As IResourcePackListService, resourcePackListWindowFactory As Func(Of IResourcePackListEditor), dataSourceManager As DataSourceManager, sampleWindowFactory As Func(Of ISampleWindow), eulaTextWindowFactory As Func(Of ITextWindow), tutorial As ITutorial, annotationService As IAnnotationService)
            Me._userConfigService = userConfigService
            Me._productInfoProvider = productInfoProvider
            Me._editorDisplayer = editorDisplayer
            Me._filesystemService = filesystemService
            Me._filesystemHelper = filesystemHelper
            Me._licenseManager = licenseManager
            Me._splashWindowFactory = splashWindowFactory
            Me._quickStartWindowFactory = quickStartWindowFactory
            Me._startupWizardFactory = startupWizardFactory
            Me._entityService = entityService
            Me._entityEditor = entityEditor
            Me._fileSaveDialog = fileSaveDialog
            Me._fileLoadDialog = fileLoadDialog
            Me._fileSaver = fileSaver
            Me._fileLoader = fileLoader
            Me._chartService = chartService
            Me._chartEditor = chartEditor
            Me._aboutWindowFactory = aboutWindowFactory
            Me._updater = updater
            Me._resourcePackListService = resourcePackListService
            Me._resourcePackListWindowFactory = resourcePackListWindowFactory
            Me._dataSourceManager = dataSourceManager
            Me._sampleWindowFactory = sampleWindowFactory
            Me._eulaTextWindowFactory = eulaTextWindowFactory
            Me._tutorial = tutorial
            Me._annotationService = annotationService
            ' The chart editor's edit requests are wired here once for the controller's lifetime.
            ' The handlers are never removed, so a click on a chart node always reaches the entity
            ' editor through this controller.
            AddHandler _chartEditor.EntityToBeEdited, AddressOf EditEntityFromChart
            AddHandler _chartEditor.AnnotationToBeEdited, AddressOf EditAnnotationFromChart
            AddHandler _chartEditor.RelationshipToBeEdited, AddressOf EditRelationshipFromChart
        End Sub

        ''' <summary>
        ''' Returns True only when an update was applied; in that case the rest of start-up is
        ''' skipped. Otherwise it runs initialisation, the licence check, the EULA and the
        ''' quick-start menu, and returns False.
        ''' </summary>
        Public Function LaunchFuseCharts(Optional parentExe As String = Nothing, Optional licenseKey As String = Nothing, Optional moveAndCreateShortcuts As Boolean = True) As Boolean
            Dim updated As Boolean = False
            Dim splashStart As DateTime = Date.Now
            Dim splash As ISplashWindow = _splashWindowFactory()
            splash.Show()

            Try
                ' The update check runs only when a parent executable path is supplied, because
                ' PerformUpdate needs that path.
                If parentExe IsNot Nothing Then
                    Dim updaterModel As UpdaterModel = _updater.CheckForUpdate()
                    If updaterModel?.IsNew AndAlso MessageBox.Show(String.Format("An update is available for {0} - would you like to apply it now?", _productInfoProvider.SimpleProductName), "Update available", MessageBoxButton.YesNo, MessageBoxImage.Asterisk) = MessageBoxResult.Yes Then
                        _updater.PerformUpdate(updaterModel, parentExe)
                        updated = True
                    End If
                End If
            Catch ex As Exception
                ' Failures are told apart by message text. A message that starts with the
                ' path-access wording gets advice about administrative rights, and any other
                ' failure shows its own message. In both cases start-up continues without the
                ' update.
                If ex.Message.StartsWith("Access to the path") Then
                    MessageBox.Show(String.Format("{0} could not update because administrative access is required. You may need to consult your IT provider to run {1} once with administrative privileges to update.", _productInfoProvider.SimpleProductName, _productInfoProvider.SimpleProductName))
                Else
                    MessageBox.Show(String.Format("{0} could not update: {1}", _productInfoProvider.SimpleProductName, ex.Message), "Error updating", MessageBoxButton.OK, MessageBoxImage.Asterisk)
                End If
            End Try

            If updated Then
                splash.Close()
                Return updated
            End If

            ' Initialisation order is filesystem, then licence manager, then user config. The
            ' licence check and the EULA below rely on these being ready.
            Try
                _filesystemService.Initialise()
                _licenseManager.Initialise()
                _userConfigService.Initialise()

                ' Keeps the splash on screen for at least two seconds, checked in 500 ms steps.
                ' For example, if initialisation ends 0.7 s after splashStart, the loop wakes at
                ' 1.2, 1.7 and 2.2 s, so the splash closes at about 2.2 s. The overshoot can be up
                ' to half a second.
                While Date.Now < splashStart.AddSeconds(2)
                    System.Threading.Thread.Sleep(500)
                End While

                splash.Close()

                ' A failed licence check goes to Quit. Quit finds no pack to close, so it raises
                ' Quitting at once.
                If _licenseManager.LicenseCheck(licenseKey) Then
                    If Not Eula() Then
                        Return False
                    End If
                    ' The editor window opens modally only if the quick-start menu did not end in
                    ' Quit.
                    If Quickstart(moveAndCreateShortcuts) Then
                        _editorDisplayer.ShowDialog()
                    End If
                Else
                    Quit()
                End If
            Catch ex As Exception
                ' The error is logged and reported through ExceptionThrown, then rethrown so the
                ' caller also sees a failed start-up. The splash is closed first, if still open.
                splash.Close()
                HandleException(ex)
                Throw
            End Try

            Return updated
        End Function

        ''' <summary>
        ''' The wizard is modal, and its chosen action is read only after it closes.
        ''' </summary>
        Public Function StartupWizard() As MenuAction
            Dim wizard As IStartupWizard = _startupWizardFactory()
            wizard.ShowDialog()
            Return wizard.SelectedAction
        End Function

        ''' <summary>
        ''' Returns False when the user declines the agreement, and also when any step fails. Both
        ''' cases stop start-up in LaunchFuseCharts. Only declining raises Quitting.
        ''' </summary>
        Public Function Eula() As Boolean
            Try
                Dim userConfig = _userConfigService.GetConfig()
                If userConfig.EulaVersion < EULA_VERSION Then
                    Dim window As ITextWindow = _eulaTextWindowFactory()
                    window.Show()
                    If Not window.GetWindowResult() Then
                        RaiseEvent Quitting()
                        Return False
                    End If
                    ' The config is read again before the accepted version is written. SaveConfig
                    ' then stores EULA_VERSION, so the window is not shown on later launches.
                    userConfig = _userConfigService.GetConfig
                    userConfig.EulaVersion = EULA_VERSION
                    _userConfigService.SaveConfig(userConfig)
                End If
            Catch ex As Exception
                HandleException(ex)
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Returns False only when the user picks Quit. If ClosePack is refused, no menu is shown
        ''' and True is returned. Pass tryClosePack False when the caller has already cleared the
        ''' pack itself.
        ''' </summary>
        Public Function Quickstart(moveAndCreateShortcuts As Boolean, Optional tryClosePack As Boolean = True) As Boolean
            If Not tryClosePack OrElse ClosePack() Then

                Dim suggestedQuickStartAction = MenuAction.NotChosen

                ' The startup wizard runs only when shortcuts are requested and the application is
                ' not yet at its desired path. Its choice becomes the action preselected in the
                ' quick-start menu.
                If moveAndCreateShortcuts And Not File.Exists(_filesystemService.DesiredAppPath) Then
                    suggestedQuickStartAction = StartupWizard()
                End If

                Dim quickStartWindow = _quickStartWindowFactory()
                quickStartWindow.SelectedAction = suggestedQuickStartAction
                quickStartWindow.ShowDialog()

                ' A menu closed with no choice matches no case, so nothing is created and True is
                ' returned.
                Select Case quickStartWindow.SelectedAction
                    Case MenuAction.NewFromTable
                        NewFromTable()
                    Case MenuAction.OpenFile
                        LoadFromFileDialog()
                    Case MenuAction.NewFromPms
                        NewFromPms()
                    Case MenuAction.Samples
                        NewFromSample()
                    Case MenuAction.Quit
                        Quit()
                        Return False
                    ' After the tutorial, the menu is shown again by recursion, and that call's
                    ' result is returned. This nested call always tries to close the pack first.
                    Case MenuAction.Tutorial
                        _tutorial.Run()
                        Return Quickstart(moveAndCreateShortcuts)
                End Select
            End If
            Return True
        End Function

        ''' <summary>
        ''' Closed the current pack
        ''' </summary>
        ''' <returns>True if closed, false otherwise</returns>
        Public Function ClosePack() As Boolean
            ' Decides whether the close goes ahead. Yes saves through SaveToFileDialog, and the
            ' close continues only if that save reports success. No discards the changes. Cancel,
            ' or closing the message box, aborts the close.
            Dim continueClosing As Boolean = True
            Try
                If _fuseChartsPack IsNot Nothing AndAlso _fileSaver.HasChanged(_fuseChartsPack) Then
                    Select Case MessageBox.Show(String.Format("The open {0} pack has unsaved changes - would you like to save them?", _productInfoProvider.SimpleProductName), "Unsaved changes", MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                        Case MessageBoxResult.Yes : continueClosing = SaveToFileDialog()
                        Case MessageBoxResult.No
                        Case Else : continueClosing = False
                    End Select
                End If
                ' The pack is cleared only once the user has agreed to lose or save its changes.
                If continueClosing AndAlso _fuseChartsPack IsNot Nothing Then
                    RaiseEvent PackUnloaded(_fuseChartsPack)
                    _fuseChartsPack = Nothing
                End If
                If continueClosing Then
                    _currentMode = CurrentMode.Closed
                End If
            Catch ex As Exception
                HandleException(ex)
                ' Any failure while prompting or saving counts as a refused close. Callers that
                ' need a closed pack then do nothing.
                Return False
            End Try
            Return continueClosing
        End Function

        ''' <summary>
        ''' Cleanly closes the current pack (if applicable) and quits the application
        ''' </summary>
        Private Sub Quit()
            ' If the user cancels at the unsaved-changes prompt, Quitting is not raised and the
            ' application keeps running.
            If ClosePack() Then
                RaiseEvent Quitting()
            End If
        End Sub

        ''' <summary>
        ''' Create a new pack and prompt to add entities from a table
        ''' </summary>
        Public Sub NewFromTable()
            Try
                ' ClosePack runs first, so unsaved work is offered for saving before being
                ' replaced.
                If ClosePack() Then
                    _fuseChartsPack = New FuseChartsPack With {.GroupName = "New Group"}
                    With _fuseChartsPack
                        ' Each list and the chart is built from the pack it is being attached to.
                        ' The chart is created last, after both lists are on the pack.
                        .AnnotationList = _annotationService.CreateNewAnnotationList(_fuseChartsPack)
                        .EntityList = _entityService.CreateNewEntityList(_fuseChartsPack)
                        .Chart = _chartService.CreateNewChart(_fuseChartsPack)
                    End With
                    RaiseEvent PackLoaded(_fuseChartsPack)
                    EditMode()
                End If
            Catch ex As Exception
                ' Drops a pack that may be partly built, so later calls see no open pack.
                _fuseChartsPack = Nothing
                HandleException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Fills a new pack with entities from the data source manager. There is no unsaved-changes
        ''' prompt here: the current pack is overwritten at once.
        ''' </summary>
        Private Sub NewFromPms()
            Try
                _fuseChartsPack = New FuseChartsPack With {.GroupName = "New Group"}
                _fuseChartsPack.AnnotationList = _annotationService.CreateNewAnnotationList(_fuseChartsPack)
                ' GetEntities returns False when no entities were obtained. In that case no chart
                ' is created.
                If _dataSourceManager.GetEntities(_fuseChartsPack) Then
                    _fuseChartsPack.Chart = _chartService.CreateNewChart(_fuseChartsPack)
                    RaiseEvent PackLoaded(_fuseChartsPack)
                    EditMode()
                Else
                    _fuseChartsPack = Nothing
                    'if we don't get any entities, back out and open the quickstart menu
                    Quickstart(False, False)
                End If
            Catch ex As Exception
                _fuseChartsPack = Nothing
                HandleException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The sample window fills the given pack. A False result leaves no pack open.
        ''' </summary>
        Private Sub NewFromSample()
            Try
                If ClosePack() Then
                    _fuseChartsPack = New FuseChartsPack With {.GroupName = "New Group"}
                    _fuseChartsPack.AnnotationList = _annotationService.CreateNewAnnotationList(_fuseChartsPack)
                    Dim sampleWindow = _sampleWindowFactory()
                    If sampleWindow.GetSample(_fuseChartsPack) Then
                        _fuseChartsPack.Chart = _chartService.CreateNewChart(_fuseChartsPack)
                        RaiseEvent PackLoaded(_fuseChartsPack)
                        EditMode()
                    Else
                        _fuseChartsPack = Nothing
                    End If
                End If
            Catch ex As Exception
                _fuseChartsPack = Nothing
                HandleException(ex)
            End Try
        End Sub

        Public Sub LoadFromFileDialog()
            Try
                If ClosePack() Then
                    ' A null or blank path means the dialog was cancelled. In that case nothing is
                    ' loaded and the previous pack, already closed, stays closed.
                    Dim loadPath As String = _fileLoadDialog.GetLoadPath(FileTypes.Pdf)
                    If Not String.IsNullOrWhiteSpace(loadPath) Then
                        _fuseChartsPack = _fileLoader.Load(loadPath)
                        ' Entities are normalised, then annotations, before PackLoaded is raised,
                        ' so listeners only ever get a normalised pack.
                        _entityService.NormalisePack(_fuseChartsPack)
                        _annotationService.NormalisePack(_fuseChartsPack)
                        RaiseEvent PackLoaded(_fuseChartsPack)
                        EditMode()
                    End If
                End If
            Catch ex As Exception
                _fuseChartsPack = Nothing
                HandleException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' If the pack already has a save location whose file still exists, and no prompt is
        ''' forced, the chart is refreshed and the pack is saved there. Otherwise both editors are
        ''' shown and, once they are, the PDF export is run, and its success is returned. When the
        ''' export fails or doesn't run, savePath is still Nothing, so the call falls through to
        ''' return False.
        ''' </summary>
        Public Function SaveToFileDialog(Optional forceLocationPrompt As Boolean = False) As Boolean
            Try
                Dim savePath As String = Nothing
                If Not forceLocationPrompt AndAlso Not String.IsNullOrWhiteSpace(_fuseChartsPack.SaveLocation) AndAlso File.Exists(_fuseChartsPack.SaveLocation) Then
                    savePath = _fuseChartsPack.SaveLocation
                Else
                    BothModes()
                    If _currentMode = CurrentMode.Both AndAlso ExportToPdf() Then
                        Return True
                    End If
                End If
                If Not String.IsNullOrWhiteSpace(savePath) Then
                    ' The chart editor updates the chart before the pack is written, so the saved
                    ' file includes its current state.
                    _chartEditor?.UpdateChart(True)
                    _fileSaver.Save(_fuseChartsPack, savePath, True)
                    Return True
                End If
            Catch ex As Exception
                HandleException(ex)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Entities are gathered into a temporary pack and then appended to the open pack. The
        ''' result of GetEntities is not checked; only whether the temporary list was created. With
        ''' no open pack the append throws, and the error is reported through HandleException.
        ''' </summary>
        Public Sub ImportEntities()
            'Call DataSourceManager to get collection of entities to add to the current FuseCharts workspace
            Try
                Dim temp As New FuseChartsPack
                _dataSourceManager.GetEntities(temp)
                If temp.EntityList IsNot Nothing Then
                    For Each e As Entities.Entity In temp.EntityList
                        _fuseChartsPack.EntityList.Add(e)
                    Next
                    ' Normalisation runs once, after all imported entities have been added.
                    _entityService.NormalisePack(_fuseChartsPack)
                End If
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Defaults to an individual. The service adds the new entity straight into the open pack's
        ''' list.
        ''' </summary>
        Public Sub AddEntity(Optional ByVal type As Entities.EntityType = Entities.EntityType.Individual)
            Try
                If EntityList IsNot Nothing Then
                    _entityService.AddEntity(type, EntityList)
                End If
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        Public Sub AddAnnotation(content As String)
            Try
                If AnnotationList IsNot Nothing Then
                    _annotationService.AddAnnotation(content, AnnotationList)
                End If
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        Public Sub EditMode()
            Try
                ' Needs an entity list. With no pack, or a pack without entities, nothing is shown
                ' and the mode is unchanged. The mode is recorded only after the display call
                ' succeeds.
                If _fuseChartsPack?.EntityList IsNot Nothing Then
                    _entityEditor.Edit(_fuseChartsPack)
                    _editorDisplayer.Display(_entityEditor)
                    _currentMode = CurrentMode.Edit
                End If
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        Public Sub ChartMode()
            Try
                ' A pack without a chart leaves the current display and mode as they were.
                If _fuseChartsPack?.Chart IsNot Nothing Then
                    _chartEditor.Edit(_fuseChartsPack.Chart)
                    _editorDisplayer.Display(_chartEditor)
                    _currentMode = CurrentMode.Chart
                End If
            Catch ex As FuseChartsUiException
                MessageBox.Show(ex.Message, ex.Caption, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                EditMode()
            Catch ex As Exception
                HandleException(ex)
                EditMode()
            End Try
        End Sub

        Public Sub BothModes()
            Try
                ' Both the entity list and the chart must exist; otherwise nothing is displayed.
                ' On failure this falls back to the entity editor alone, the same way ChartMode
                ' does.
                If _fuseChartsPack?.EntityList IsNot Nothing AndAlso _fuseChartsPack?.Chart IsNot Nothing Then
                    _entityEditor.Edit(_fuseChartsPack)
                    _chartEditor.Edit(_fuseChartsPack.Chart)
                    _editorDisplayer.Display(_entityEditor, _chartEditor)
                    _currentMode = CurrentMode.Both
                End If
            Catch ex As FuseChartsUiException
                MessageBox.Show(ex.Message, ex.Caption, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                EditMode()
            Catch ex As Exception
                HandleException(ex)
                EditMode()
            End Try
        End Sub

        ''' <summary>
        ''' Unlike its neighbours, this has no Try, so exceptions from the chart editor reach the
        ''' caller.
        ''' </summary>
        Public Sub DeleteNodesFromChart()
            _chartEditor.RequestDeleteSelectedNodes()
        End Sub


#Region "Notification Events"
        ''' <summary>
        ''' A request to edit an entity while only the chart is shown first switches to both
        ''' editors, so the entity editor becomes visible. In Edit or Both mode the display is left
        ''' unchanged.
        ''' </summary>
        Private Sub EditEntityFromChart(chart As Visualisation.Chart, entityid As String)
            Try
                If _currentMode = CurrentMode.Chart Then
                    BothModes()
                End If
                _entityEditor.EditEntity(entityid)
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Annotation and relationship requests go to the entity editor without changing the
        ''' display mode.
        ''' </summary>
        Private Sub EditAnnotationFromChart(chart As Visualisation.Chart, annotationId As String)
            Try
                _entityEditor.EditAnnotation(annotationId)
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        Private Sub EditRelationshipFromChart(chart As Visualisation.Chart, startID As String, endID As String)
            Try
                _entityEditor.EditRelationship(startID, endID)
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' Hands the open pack's chart to the chart editor, so an export only ever writes the open
        ''' pack. When the pack has nothing to chart, the user is told so and False is returned.
        ''' </summary>
        Private Function EditChartForExport() As Boolean
            Try
                _chartEditor.Edit(_fuseChartsPack.Chart)
                Return True
            Catch ex As FuseChartsUiException
                MessageBox.Show(ex.Message, ex.Caption, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns the chart editor's result, or False after reporting any exception.
        ''' SaveToFileDialog relies on this value.
        ''' </summary>
        Public Function ExportToPdf() As Boolean
            Try
                Return EditChartForExport() AndAlso _chartEditor.ExportToPdf()
            Catch ex As Exception
                HandleException(ex)
            End Try
            Return False
        End Function


        Public Sub ExportToImage()
            Try
                If EditChartForExport() Then _chartEditor.ExportToImage()
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        Public Sub About()
            Try
                Dim aboutWindow = _aboutWindowFactory()
                aboutWindow.ShowDialog()
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Any failure, including having no open pack, returns False and is neither logged nor
        ''' reported.
        ''' </summary>
        Public Function GetChartState(prop As Models.Visualisation.ChartStateProperty) As Boolean
            Try
                Return _chartService.GetChartState(_fuseChartsPack.Chart, prop)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The chart editor applies the state change, while the state is read back through the
        ''' chart service in GetChartState.
        ''' </summary>
        Public Sub SetChartState(prop As Models.Visualisation.ChartStateProperty, value As Boolean)
            Try
                _chartEditor.SetChartState(_fuseChartsPack.Chart, prop, value)
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        Public Sub ShowLicensing()
            Try
                _licenseManager.ShowLicense()
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        Public Sub ExportToClipboard()
            Try
                If EditChartForExport() Then _chartEditor.ExportToClipboard()
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        Public Sub ManageResourcePacks()
            Try
                ' The list is fetched fresh each time and handed to a new editor window.
                Dim resourcePackList As Models.Resources.ResourcesPackList = _resourcePackListService.GetResourcesPackList()
                Dim resourcePackEditor As IResourcePackListEditor = _resourcePackListWindowFactory()
                resourcePackEditor.EditList(resourcePackList)
                ' Redraws the chart with the default pack the list now names.
                _chartEditor.UpdateChart(False)
            Catch ex As Exception
                HandleException(ex)
            End Try

        End Sub

        Public Sub ResetZoom()
            Try
                _chartEditor.ResetZoom()
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Refreshes through the chart service using the whole pack, not just its chart.
        ''' </summary>
        Public Sub ForceChartRefresh()
            Try
                _chartService.ForceChartRefresh(_fuseChartsPack)
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        Public Sub ZoomOutChart()
            Try
                _chartEditor.ZoomOut()
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        Public Sub ZoomInChart()
            Try
                _chartEditor.ZoomIn()
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Logs first, then raises the event with the log path, so listeners can point the user to
        ''' the written entry.
        ''' </summary>
        Public Sub HandleException(ex As Exception)
            LoggingHelper.WriteExceptionToLog(ex)
            RaiseEvent ExceptionThrown(ex, LoggingHelper.LogPath())
        End Sub

    End Class

End Namespace
