' Copies the list's pack references into an observable collection bound to the list box and tracks
' the default pack by name in _defaultPack. The buttons change only those two in memory, except
' that New writes a new pack file and Edit saves the edited pack to its file straight away. On OK
' the collection and default are written back into the list object and saved through the list
' service. Each reference is a (name, file path) tuple: Item1 is the name and Item2 the path.
Imports System.Collections.ObjectModel
Imports FuseChartsEngine.Models.Resources
Imports FuseChartsEngine.Services.Resources
Imports FuseChartsEngine.Services.Runtime
Imports Microsoft.Win32

Namespace Windows
    ''' <summary>
    ''' Lists the user's resource packs (name and file): creates, adds, edits and removes them and
    ''' picks the default. OK saves the list; Cancel leaves it as it was.
    ''' </summary>
    Public Class ResourcePackListEditor
        Implements IResourcePackListEditor

        Private ReadOnly _resourcePackListService As IResourcePackListService
        Private ReadOnly _resourcePackService As IResourcePackService
        Private ReadOnly _resourcePackEditorFactory As Func(Of ResourcePackEditor)
        Private ReadOnly _productInfoProvider As IProductInfoProvider
        ''' <summary>
        ''' Tuples can't be changed, so renaming a pack means replacing its entry, as EditClick
        ''' does.
        ''' </summary>
        Private ReadOnly _packRefs As New ObservableCollection(Of Tuple(Of String, String))
        ''' <summary>
        ''' Nothing means the built-in pack; entries are matched to it by name, not by path.
        ''' </summary>
        Private _defaultPack As String

        Public Sub New(resourcePackListService As IResourcePackListService, resourcePackService As IResourcePackService, owner As Window, resourcePackEditorFactory As Func(Of ResourcePackEditor), productInfoProvider As IProductInfoProvider)
            InitializeComponent()
            Me.Owner = owner
            _resourcePackListService = resourcePackListService
            _resourcePackService = resourcePackService
            _resourcePackEditorFactory = resourcePackEditorFactory
            _productInfoProvider = productInfoProvider
            PackList.ItemsSource = _packRefs
        End Sub

        Public Sub EditList(list As ResourcesPackList) Implements IResourcePackListEditor.EditList
            ' A missing list is replaced by an empty one, so OK still has a list to save.
            If list Is Nothing Then list = New ResourcesPackList
            If list.PackRefs IsNot Nothing Then
                For Each packRef In list.PackRefs
                    _packRefs.Add(packRef)
                Next
            End If
            ShowDefault(list.DefaultPack)
            If ShowDialog() <> True Then Return

            ' Only reached on OK; the collection itself is assigned to the list.
            list.PackRefs = _packRefs
            list.DefaultPack = _defaultPack
            _resourcePackListService.SaveResourcesPackList(list)
        End Sub

        Private Sub ShowDefault(name As String)
            _defaultPack = name
            DefaultText.Text = $"Default: {If(name, "(built-in)")}"
        End Sub

        Private ReadOnly Property Filter As String
            Get
                ' For example, a product named Charts with extension fcp gives "Charts resource
                ' packs (*.fcp)|*.fcp": the text shown in the dialog, then the file pattern.
                Return $"{_productInfoProvider.SimpleProductName} resource packs (*.{_productInfoProvider.ProductResourceExtension})|*.{_productInfoProvider.ProductResourceExtension}"
            End Get
        End Property

        Private ReadOnly Property Selected As Tuple(Of String, String)
            Get
                ' With nothing selected, SelectedItem is Nothing and so is the result.
                Return DirectCast(PackList.SelectedItem, Tuple(Of String, String))
            End Get
        End Property

        Private Sub NewClick(sender As Object, e As RoutedEventArgs)
            Dim name = Microsoft.VisualBasic.Interaction.InputBox("Name of the new resource pack:", Title)
            ' A blank name, as well as cancelling the input box, stops here.
            If String.IsNullOrWhiteSpace(name) Then Return
            Dim dialog As New SaveFileDialog With {.Filter = Filter, .FileName = name, .DefaultExt = _productInfoProvider.ProductResourceExtension}
            If dialog.ShowDialog(Me) <> True Then Return
            ' The pack file is created before the entry is added, so a later Cancel keeps the file
            ' but not the entry.
            _resourcePackService.CreatePack(name, dialog.FileName)
            _packRefs.Add(Tuple.Create(name, dialog.FileName))
        End Sub

        Private Sub AddClick(sender As Object, e As RoutedEventArgs)
            Dim dialog As New OpenFileDialog With {.Filter = Filter}
            If dialog.ShowDialog(Me) <> True Then Return
            ' The name shown comes from the pack file itself, read through the service.
            _packRefs.Add(Tuple.Create(_resourcePackService.GetPack(dialog.FileName).Name, dialog.FileName))
        End Sub

        Private Sub EditClick(sender As Object, e As RoutedEventArgs)
            Dim packRef = Selected
            If packRef Is Nothing Then Return
            Dim editor = _resourcePackEditorFactory()
            ' The pack is reloaded from its file, so the editor always starts from what is saved.
            editor.ShowDialog(_resourcePackService.GetPack(packRef.Item2))
            If editor.Pack Is Nothing Then Return
            _resourcePackService.SavePack(editor.Pack, packRef.Item2)
            ' The entry is replaced at the same index because the tuple can't change; this also
            ' refreshes the list box.
            _packRefs(_packRefs.IndexOf(packRef)) = Tuple.Create(editor.Pack.Name, packRef.Item2)
            ' If the edited pack was the default, the default follows its new name.
            If _defaultPack = packRef.Item1 Then ShowDefault(editor.Pack.Name)
        End Sub

        Private Sub RemoveClick(sender As Object, e As RoutedEventArgs)
            Dim packRef = Selected
            If packRef Is Nothing Then Return
            _packRefs.Remove(packRef)
            ' Removing the default pack falls back to the built-in one.
            If _defaultPack = packRef.Item1 Then ShowDefault(Nothing)
        End Sub

        Private Sub SetDefaultClick(sender As Object, e As RoutedEventArgs)
            If Selected IsNot Nothing Then ShowDefault(Selected.Item1)
        End Sub

        Private Sub OkClick(sender As Object, e As RoutedEventArgs)
            DialogResult = True
        End Sub
    End Class
End Namespace
