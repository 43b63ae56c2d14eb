' Builds a two-column form at run time, with one row for each text or date property of an entity:
' labels on the left, editors on the right. Each editor is kept in a dictionary keyed by its
' property. After OK the values are copied back from the editors and the entity service is told of
' the change; Cancel copies nothing.
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Services.Entities

Namespace Windows
    ''' <summary>
    ''' Edits an entity's text and date properties under their names; OK writes them back.
    ''' </summary>
    Public Class DetailsEditor
        Private ReadOnly _entityService As IEntityService
        Private ReadOnly _editors As New Dictionary(Of ExtraProperty, FrameworkElement)

        Public Sub New(owner As Window, entityService As IEntityService)
            InitializeComponent()
            Me.Owner = owner
            _entityService = entityService
        End Sub

        Public Overloads Sub ShowDialog(entity As Entity)
            Title = $"Details of {entity.Name}"
            For Each prop In entity.ExtraProperties
                Dim editor As FrameworkElement
                ' Notes become multi-line boxes that accept Enter and are at least 60 high; other
                ' text stays single-line with no minimum height.
                If TypeOf prop Is TextProperty Then
                    Dim isNotes = prop.Type = ExtraProperty.PropertyType.Notes
                    editor = New TextBox With {.Text = DirectCast(prop, TextProperty).Text, .AcceptsReturn = isNotes, .MinHeight = If(isNotes, 60, 0), .TextWrapping = TextWrapping.Wrap}
                ElseIf TypeOf prop Is DateProperty Then
                    editor = New DatePicker With {.SelectedDate = DirectCast(prop, DateProperty).DateTime}
                Else
                    ' Other property types get no row. Because they never enter _editors, the
                    ' write-back below only meets the two handled kinds.
                    Continue For
                End If
                editor.Margin = New Thickness(0, 2, 0, 2)
                Fields.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
                Dim label As New Label With {.Content = prop.PropertyName}
                ' _editors.Count is the number of rows made so far, so it is the index of the row
                ' just added; for example, the third shown property goes in row 2.
                Grid.SetRow(label, _editors.Count)
                Grid.SetRow(editor, _editors.Count)
                Grid.SetColumn(editor, 1)
                Fields.Children.Add(label)
                Fields.Children.Add(editor)
                _editors.Add(prop, editor)
            Next

            If MyBase.ShowDialog() <> True Then Return
            For Each pair In _editors
                If TypeOf pair.Key Is TextProperty Then
                    DirectCast(pair.Key, TextProperty).Text = DirectCast(pair.Value, TextBox).Text
                Else
                    DirectCast(pair.Key, DateProperty).DateTime = DirectCast(pair.Value, DatePicker).SelectedDate
                End If
            Next
            _entityService.UpdateEntity(entity)
        End Sub

        Private Sub OkClick(sender As Object, e As RoutedEventArgs)
            DialogResult = True
        End Sub
    End Class
End Namespace
