' Builds a working pack with the original Id and copies of every draw-properties entry, fills the
' form from the original, and binds the grid to those copies so grid edits never touch the pack
' passed in. The other fields are read from the controls only after OK and written into the
' working pack, which then becomes Pack. The logo is tracked separately in _logo: ShowLogo sets it
' and the preview, whether it comes from the pack or from a chosen file.
Imports System.IO
Imports System.Windows.Media.Imaging
Imports FuseChartsEngine
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Models.Resources
Imports FuseChartsEngine.Models.Visualisation
Imports FuseChartsEngine.Services.Resources
Imports Microsoft.Win32

Namespace Windows
    ''' <summary>
    ''' Edits a copy of a resource pack: its name, brand colour and logo, line style and the shape
    ''' and colours (hex strings) of each entity type and of annotations.
    ''' </summary>
    Public Class ResourcePackEditor
        Implements IResourcePackEditor

        Private ReadOnly _resourcePackService As IResourcePackService
        Private _pack As ResourcePack
        ''' <summary>
        ''' The logo shown in the preview, which becomes BrandLogo on OK; choosing a new file
        ''' replaces it only in this field until then.
        ''' </summary>
        Private _logo As FileResource

        Public Sub New(resourcePackService As IResourcePackService, owner As Window)
            InitializeComponent()
            Me.Owner = owner
            _resourcePackService = resourcePackService
            ' Both drop-downs offer every value of their enum.
            LineTypeBox.ItemsSource = [Enum].GetValues(GetType(LineMode))
            ShapeColumn.ItemsSource = [Enum].GetValues(GetType(ShapeType))
        End Sub

        ''' <summary>
        ''' The edited pack after OK, Nothing after Cancel.
        ''' </summary>
        Public ReadOnly Property Pack As ResourcePack Implements IResourcePackEditor.Pack
            Get
                Return _pack
            End Get
        End Property

        Public Overloads Sub ShowDialog(resourcePack As ResourcePack) Implements IResourcePackEditor.ShowDialog
            ' Each ShapeDrawProperties is cloned by Copy, so the dictionary and its values are new
            ' while the keys are shared.
            Dim edited As New ResourcePack With {
                .Id = resourcePack.Id,
                .ShapeDrawProperties = resourcePack.ShapeDrawProperties.ToDictionary(Function(pair) pair.Key, Function(pair) Copy(pair.Value)),
                .AnnotationDrawProperties = Copy(resourcePack.AnnotationDrawProperties)}
            NameBox.Text = resourcePack.Name
            BrandColourBox.Text = resourcePack.BrandColour
            InvertChartsBox.IsChecked = resourcePack.InvertCharts
            LineTypeBox.SelectedItem = resourcePack.LineType
            ShowLogo(resourcePack.BrandLogo)
            ' Rows are keyed by display text: each entity type's name from EntityTypeConverter,
            ' then one extra row labelled Annotation; for example a pack with three entity types
            ' gives four rows. The values are the copies, so editing a row edits the working pack
            ' directly.
            StyleGrid.ItemsSource = edited.ShapeDrawProperties.
                Select(Function(pair) New KeyValuePair(Of String, ShapeDrawProperties)(EntityTypeConverter.ConvertToString(pair.Key), pair.Value)).
                Concat({New KeyValuePair(Of String, ShapeDrawProperties)("Annotation", edited.AnnotationDrawProperties)}).ToList()

            If MyBase.ShowDialog() <> True Then Return
            ' Commits any row still in edit mode so its last change reaches the copies.
            StyleGrid.CommitEdit(DataGridEditingUnit.Row, True)
            edited.Name = NameBox.Text
            edited.BrandColour = BrandColourBox.Text
            edited.BrandLogo = _logo
            ' IsChecked is nullable; comparing it to True turns an indeterminate box into False.
            edited.InvertCharts = InvertChartsBox.IsChecked = True
            edited.LineType = DirectCast(LineTypeBox.SelectedItem, LineMode)
            _pack = edited
        End Sub

        ''' <summary>
        ''' Copies the five shown properties one by one into a new object, so grid edits on the copy
        ''' leave the source unchanged.
        ''' </summary>
        Private Shared Function Copy(properties As ShapeDrawProperties) As ShapeDrawProperties
            Return New ShapeDrawProperties With {
                .EntityType = properties.EntityType, .ShapeType = properties.ShapeType,
                .FillColour = properties.FillColour, .BorderColour = properties.BorderColour, .TextColour = properties.TextColour}
        End Function

        Private Sub ShowLogo(logo As FileResource)
            _logo = logo
            ' No logo, or a logo without content, clears the preview; otherwise the image is
            ' loaded from the path the service gives for that resource.
            LogoPreview.Source = If(logo?.Content Is Nothing, Nothing, New BitmapImage(New Uri(_resourcePackService.GetTemporaryResourcePath(logo))))
        End Sub

        Private Sub ChooseLogoClick(sender As Object, e As RoutedEventArgs)
            Dim dialog As New OpenFileDialog With {.Filter = "Images (*.png;*.jpg;*.jpeg)|*.png;*.jpg;*.jpeg"}
            If dialog.ShowDialog(Me) <> True Then Return
            ' Each chosen file gets a new Id; the type is Png only for a .png extension in any
            ' letter case, and every other file the filter allows (.jpg, .jpeg) counts as Jpg. The
            ' whole file is read into Content now.
            ShowLogo(New FileResource With {
                .Id = Guid.NewGuid().ToString(),
                .Type = If(Path.GetExtension(dialog.FileName).ToLowerInvariant() = ".png", FileResource.FileType.Png, FileResource.FileType.Jpg),
                .Content = File.ReadAllBytes(dialog.FileName)})
        End Sub

        Private Sub OkClick(sender As Object, e As RoutedEventArgs)
            DialogResult = True
        End Sub
    End Class
End Namespace
