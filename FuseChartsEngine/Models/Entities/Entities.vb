Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Data

Namespace Models.Entities

    ''' <summary>
    ''' Represents a basic entity.
    ''' </summary>
    ''' <remarks>
    ''' This should become obsolete in the future, but is currently used in <see cref="Ownership"/>.
    ''' </remarks>
    <KnownType(GetType(TextProperty))>
    <KnownType(GetType(DateProperty))>
    <KnownType(GetType(ControlProperty))>
    <KnownType(GetType(OwnershipProperty))>
    <DataContract()>
    Public Class Entity
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' The name of this entity.
        ''' </summary>
        ''' <returns></returns>
        <DataMember()>
        Public Property Name As String
        ''' <summary>
        ''' An id for this entity. Must be unique across all entities in the project.
        ''' </summary>
        ''' <returns></returns>
        <DataMember()>
        Public Property Id As String
        ''' <summary>
        ''' Whether or not to represent this entity in a chart.
        ''' </summary>
        ''' <returns></returns>
        <DataMember()>
        Public Property ShowOnChart As Boolean

        ''' <summary>
        ''' A new entity starts with an empty ExtraProperties collection, so GetProperty and
        ''' DetailsLines can enumerate it straight away. DataContract deserialization does not run
        ''' this constructor, so after loading the collection is whatever the serialized data held.
        ''' </summary>
        Public Sub New()
            ExtraProperties = New ObservableCollection(Of ExtraProperty)()
        End Sub
        ''' <summary>
        ''' Gets or sets any extra properties of this entity.
        ''' </summary>
        <DataMember>
        Public Property ExtraProperties As ObservableCollection(Of ExtraProperty)

        ''' <summary>
        ''' Gets the first property of that type, or Nothing if there is no property of such a type.
        ''' </summary>
        ''' <param name="propertyType"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' Ideally, there should only be at most 1 property of each type.
        ''' </remarks>
        Public Function GetProperty(propertyType As ExtraProperty.PropertyType) As ExtraProperty
            ' Properties are searched in collection order and only the first match counts, so any
            ' later property of the same type is ignored here. Returns Nothing when the collection
            ' has no property of that type.
            Return ExtraProperties.FirstOrDefault(Function(prop) prop.Type = propertyType)
        End Function
        ''' <summary>
        ''' Gets the first property of that type (and of the given generic type), or Nothing if there is no property of such a type.
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="propertyType"></param>
        ''' <returns></returns>
        Public Function GetProperty(Of T As ExtraProperty)(propertyType As ExtraProperty.PropertyType) As T
            ' DirectCast passes Nothing through, so a missing property gives Nothing. A property
            ' of the requested type that is not a T throws InvalidCastException.
            Return DirectCast(GetProperty(propertyType), T)
        End Function

        Public Function GetOwnershipProperty() As OwnershipProperty
            ' Only the first Ownership-typed property is examined. TryCast gives Nothing both when
            ' there is none and when that first one is not an OwnershipProperty, so callers must
            ' handle Nothing.
            Return TryCast(GetProperty(ExtraProperty.PropertyType.Ownership), OwnershipProperty)
        End Function

        Public Function GetControlProperty() As ControlProperty
            ' Same lookup as GetOwnershipProperty, but for the Control type and ControlProperty.
            Return TryCast(GetProperty(ExtraProperty.PropertyType.Control), ControlProperty)
        End Function

        ''' <summary>
        ''' Raised only through FirePropertyChanged. Setting Name, Id or other auto-properties does
        ''' not raise it.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Returns the details of this entity (as shown in the chart) as IEnumerable of strings.
        ''' Each line represents an extra property.
        ''' </summary>
        ''' <param name="propertyFilter">If supplied, only include properties for when this function returns true</param>
        ''' <returns></returns>
        Public Function DetailsLines(Optional propertyFilter As Func(Of ExtraProperty, Boolean) = Nothing) As IEnumerable(Of String)
            ' Lines are added in the order of ExtraProperties, so the chart text follows that
            ' order.
            Dim lines As New LinkedList(Of String)()
            For Each prop In ExtraProperties

                ' A Nothing filter keeps every property. Details passes a filter that drops
                ' ownership and control lines.
                If (propertyFilter Is Nothing OrElse propertyFilter(prop)) Then
                    ' Properties with an empty or Nothing Description produce no line at all. For
                    ' example, an OwnershipProperty with no owners adds nothing.
                    If (Not String.IsNullOrEmpty(prop.Description)) Then
                        ' Notes appear as their bare text, while every other property is prefixed
                        ' with its label. For example, an ABN property whose text is 12 gives
                        ' "ABN: 12".
                        If (prop.PropertyName = "Notes") Then
                            lines.AddLast(prop.Description)
                        Else
                            lines.AddLast(String.Format("{0}: {1}", prop.PropertyName, prop.Description))
                        End If
                    End If
                End If
            Next
            ' The LinkedList is returned as-is, so callers receive a finished list rather than a
            ' lazily filtered sequence.
            Return lines
        End Function

        ''' <summary>
        ''' Returns the details of this entity (as shown in the chart) as a string.
        ''' </summary>
        Public ReadOnly Property Details As String
            Get
                Dim detailsBuilder As New StringBuilder()
                ' Ownership and control lines are left out here because OwnedByDescription and
                ' ControlledByDescription expose them separately. TextProperty.Text raises
                ' "Details" so bindings re-read this value.
                For Each line In DetailsLines(Function(prop) prop.Type <> ExtraProperty.PropertyType.Ownership AndAlso Not prop.Type = ExtraProperty.PropertyType.Control)
                    detailsBuilder.Append(line)
                    detailsBuilder.Append(", ")
                Next
                ' Every line is followed by ", ", so the last two characters are cut off. For
                ' example, the lines "ABN: 12" and "hi" give "ABN: 12, hi". With no lines the
                ' builder is empty and "" is returned.
                If (detailsBuilder.Length >= 2) Then
                    Return detailsBuilder.ToString().Substring(0, detailsBuilder.Length - 2)
                End If
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' The type of entity (eg: Company, Trust, etc.).
        ''' </summary>
        ''' <returns></returns>
        <DataMember>
        Public Property EntityType As EntityType

        ''' <summary>
        ''' Return the list of entities containing this entity.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>
        ''' This is used for serialisation.
        ''' </remarks>
        Public Property EntityList As EntityList

        Public ReadOnly Property ControlledByDescription As String
            Get
                ' The null-conditional call yields Nothing when the entity has no ControlProperty.
                ' Otherwise it yields that property's Description.
                Return GetControlProperty()?.Description
            End Get
        End Property

        Public ReadOnly Property ControlTypeDescription As String
            Get
                ' Gives the entity-type-dependent label from PropertyName, for example
                ' "Director(s)" for a company, or Nothing when there is no control property.
                Return GetControlProperty()?.PropertyName
            End Get
        End Property

        Public ReadOnly Property OwnedByDescription As String
            Get
                ' Gives the comma-joined owner names from OwnershipProperty.Description, or
                ' Nothing when the entity has no ownership property.
                Return GetOwnershipProperty()?.Description
            End Get
        End Property

        Public ReadOnly Property OwnershipTypeDescription As String
            Get
                Return GetOwnershipProperty()?.PropertyName
            End Get
        End Property

        ''' <summary>
        ''' Trustee companies get a collapsed checkbox, and every other type gets a visible one.
        ''' </summary>
        Public ReadOnly Property ShowVisibilityCheckBox As Visibility
            Get
                Return If(EntityType = EntityType.TrusteeCompany, Visibility.Collapsed, Visibility.Visible)
            End Get
        End Property

        ''' <summary>
        ''' Providing a way to fire <see cref="PropertyChanged"/> event.
        ''' Ideally this would not be necessary, but I don't know any other way.
        ''' </summary>
        ''' <param name="propertyName"></param>
        Public Sub FirePropertyChanged(propertyName As String)
            ' TextProperty.Text calls this with "Details" so that the derived Details text is
            ' re-read by bindings.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' A list of entities.
    ''' </summary>
    <KnownType(GetType(Entity))>
    Public Class EntityList
        Inherits ObservableCollection(Of Entity)

        ''' <summary>
        ''' Return the entity matching the given id.
        ''' </summary>
        ''' <param name="id"></param>
        ''' <returns></returns>
        Public Function GetEntityById(id As String) As Entity
            ' Returns the first entity with an equal Id, or Nothing if none matches. Ids are
            ' expected to be unique, so with duplicates only the earliest in the list is found.
            Return Me.FirstOrDefault(Function(entity) entity.Id = id)
        End Function

        ''' <summary>
        ''' Returns an IEnumerable containing all entities with ids found in <paramref name="ids"/>.
        ''' </summary>
        ''' <param name="ids"></param>
        ''' <returns></returns>
        Public Function GetEntitiesByIds(ids As IEnumerable(Of String)) As IEnumerable(Of Entity)
            ' The result is lazy. It is evaluated on each enumeration against the list and ids as
            ' they are at that time, and ids is searched once for each entity.
            Return Me.Where(Function(entity) ids.Contains(entity.Id))
        End Function

        ''' <summary>
        ''' Reference to the pack this list belongs to.
        ''' </summary>
        Public Pack As FuseChartsPack
    End Class

    ''' <summary>
    ''' Converts an entity type to its string representation (eg: CorporateAgent -> "Corporate Agent").
    ''' </summary>
    Public Class EntityTypeConverter
        Implements IValueConverter

        ''' <summary>
        ''' Only the two-word types get spaced display text. Every other value falls back to its
        ''' enum name.
        ''' </summary>
        Public Shared Function ConvertToString(value As EntityType) As String
            Select Case value
                Case EntityType.TrusteeCompany
                    Return "Trustee Company"
                Case EntityType.CorporateAgent
                    Return "Corporate Agent"

                Case Else
                    Return value.ToString()
            End Select
        End Function
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' The incoming value must be a boxed EntityType, otherwise CType throws.
            Return ConvertToString(CType(value, EntityType))
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Dim strVal = CStr(value)
            Select Case strVal
                Case "Trustee Company"
                    Return EntityType.TrusteeCompany
                ' The "Add Entity" text maps to Individual, so choosing that item yields an
                ' Individual entity.
                Case "Add Entity"
                    Return EntityType.Individual
                Case "Corporate Agent"
                    Return EntityType.CorporateAgent

                Case Else
                    ' Any other text must exactly match an enum name. Unmatched text makes
                    ' Enum.Parse throw ArgumentException.
                    Return CType([Enum].Parse(targetType, strVal), EntityType)
            End Select
        End Function
    End Class

End Namespace
