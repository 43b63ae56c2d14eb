Imports System.Runtime.Serialization
Imports System.Collections.ObjectModel

Namespace Models.Entities

    ''' <summary>
    ''' Represents a generic property associated with an <see cref="Entity"/>.
    ''' </summary>
    <DataContract()>
    Public MustInherit Class ExtraProperty
        ''' <summary>
        ''' Returns the description of such a property.
        ''' </summary>
        ''' <returns></returns>
        Public MustOverride ReadOnly Property Description As String

        ''' <summary>
        ''' Enum describing the possible extra properties.
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum PropertyType
            ''' <summary>
            ''' PropertyName maps each value to a display label. The labels for Control and
            ''' Ownership also depend on the owning entity's type.
            ''' </summary>
            Acn
            Abn
            Birthday
            TrustStart
            Control
            Ownership
            Notes
        End Enum

        ''' <summary>
        ''' Used by serialization and by subclasses. It leaves Entity as Nothing and Type as Acn,
        ''' the enum's zero value.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(entity As Entity, propertyType As PropertyType)
            ' The entity back-reference must be set for PropertyName to label Control or Ownership
            ' properties, and for TextProperty to raise change notifications.
            Me.Entity = entity
            Me.Type = propertyType
        End Sub

        ''' <summary>
        ''' Not a DataMember, so after deserialization this is Nothing until it is assigned again.
        ''' </summary>
        Public Property Entity As Entity
        ''' <summary>
        ''' Returns the type of this extra property.
        ''' </summary>
        ''' <returns></returns>
        <DataMember>
        Public Property Type As PropertyType

        ''' <summary>
        ''' The labels feed DetailsLines and the ...TypeDescription properties of Entity. For
        ''' example, a Control property on a Trust reads "Trustee(s)", and an Ownership property on
        ''' a TrusteeCompany falls to "Owners".
        ''' </summary>
        Public ReadOnly Property PropertyName As String
            Get
                Select Case Type
                    Case PropertyType.Notes
                        Return "Notes"
                    Case PropertyType.Abn
                        Return "ABN"
                    Case PropertyType.Acn
                        Return "ACN"
                    Case PropertyType.Birthday
                        Return "DOB"
                    Case PropertyType.TrustStart
                        Return "Trust Start Date"
                    Case PropertyType.Control
                        ' Reading Entity.EntityType here requires Entity to be non-Nothing.
                        ' Otherwise the Control and Ownership cases throw NullReferenceException.
                        Select Case Entity.EntityType
                            Case EntityType.Company, EntityType.TrusteeCompany, EntityType.CorporateAgent
                                Return "Director(s)"
                            Case EntityType.Trust, EntityType.Superfund
                                Return "Trustee(s)"
                            Case Else
                                Return "Controller(s)"
                        End Select
                    Case PropertyType.Ownership
                        Select Case Entity.EntityType
                            Case EntityType.Company, EntityType.CorporateAgent
                                Return "Shareholders"
                            Case EntityType.Trust
                                Return "Beneficiaries"
                            Case EntityType.Partnership
                                Return "Partners"
                            Case EntityType.Superfund
                                Return "Members"
                            Case Else
                                Return "Owners"
                        End Select
                    Case Else
                        ' Reached only by a numeric value outside the declared enum members.
                        Return "Unknown property"
                End Select
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Represents ownership information in a company.
    ''' </summary>
    <DataContract()>
    Public Class Ownership

        ''' <summary>
        ''' Returns or sets the id of the owner entity.
        ''' </summary>
        ''' <returns></returns>
        <DataMember>
        Public Property OwnerEntityId As String
        ''' <summary>
        ''' Returns or sets the id of the entity owned by the owner.
        ''' </summary>
        ''' <returns></returns>
        <DataMember>
        Public Property OwnedEntityId As String

        ''' <summary>
        ''' Returns or sets a string displaying this ownership's information.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>
        ''' This replaces <see cref="OwnershipQuantity"/> and <see cref="OwnershipType"/>.
        ''' </remarks>
        <DataMember()>
        Public Property OwnershipInfo As String

        ''' <summary>
        ''' Some string containing extra information about the owner: (Director, Shareholder, etc.)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Use OwnershipInfo instead.</remarks>
        <Obsolete("Use OwnershipInfo instead")>
        <DataMember>
        Public Property OwnershipType As String

        ''' <summary>
        ''' some string containing quantity information about the owner: (10%, etc.)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Use OwnershipInfo instead.</remarks>
        <Obsolete("Use OwnershipInfo instead")>
        <DataMember>
        Public Property OwnershipQuantity As String

        ''' <summary>
        ''' Returns or sets the <see cref="Entity"/> corresponding to the owner id.
        ''' </summary>
        ''' <returns></returns>
        Public Property OwnerEntity As Entity
        ''' <summary>
        ''' Returns or sets the <see cref="Entity"/> corresponding to the owned id.
        ''' </summary>
        ''' <returns></returns>
        Public Property OwnedEntity As Entity

    End Class
    ''' <summary>
    ''' An <see cref="ExtraProperty"/> describing ownership information.
    ''' </summary>
    ''' <remarks>
    ''' This is akin to ownership of entity, in the sense that this property applies only to the entity it belongs to, and
    ''' specifies information about other entities that own a part of this one.
    ''' </remarks>
    <DataContract()>
    Public Class OwnershipProperty
        Inherits ExtraProperty

        Public Sub New()
            MyBase.New()
            ' Both constructors create an empty Ownerships collection so that Description can
            ' enumerate it at once. Deserialization fills it from the data instead.
            Me.Ownerships = New ObservableCollection(Of Ownership)()
        End Sub
        Public Sub New(entity As Entity, propertyType As PropertyType)
            MyBase.New(entity, propertyType)
            Me.Ownerships = New ObservableCollection(Of Ownership)()
        End Sub

        ''' <summary>
        ''' Returns or sets the list of ownerships.
        ''' </summary>
        ''' <returns></returns>
        <DataMember>
        Public Property Ownerships As ObservableCollection(Of Ownership)

        ''' <summary>
        ''' Returns the description of this property.
        ''' </summary>
        ''' <returns></returns>
        Public Overrides ReadOnly Property Description As String
            Get
                ' Build a list of all owners
                Dim ownersBuilder = New Text.StringBuilder()
                For Each ownership In Ownerships
                    ' OwnerEntity is not serialized. An ownership whose owner has not been
                    ' resolved contributes an empty name, for example owners Alpha, unresolved and
                    ' Beta give "Alpha, , Beta".
                    ownersBuilder.Append($"{ownership.OwnerEntity?.Name}, ")
                Next
                ' This removes the trailing ", " left by the loop. With no ownerships the result
                ' is "", which makes DetailsLines skip this property.
                If (ownersBuilder.Length >= 2) Then
                    Return ownersBuilder.ToString().Substring(0, ownersBuilder.Length - 2)
                End If
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Returns list of valid owner types for this ownership property.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Iterator Property ValidOwnerTypes As IEnumerable(Of EntityType)
            Get
                ' Get proper Ownership type from Entity
                Select Case Entity.EntityType
                    ' The sequence is produced lazily from the entity's type at enumeration time.
                    ' Entity must be set, and types with no matching case, such as Individual and
                    ' TrusteeCompany, yield an empty sequence.
                    Case EntityType.Trust
                        Yield EntityType.Company
                        Yield EntityType.Partnership
                        Yield EntityType.Superfund
                        Yield EntityType.Individual
                        Yield EntityType.Trust
                    Case EntityType.Partnership
                        Yield EntityType.Company
                        Yield EntityType.Trust
                        Yield EntityType.Superfund
                        Yield EntityType.Individual
                    Case EntityType.Superfund
                        ' A super fund can only have individuals as owners.
                        Yield EntityType.Individual
                    ' Companies and corporate agents are the only owned types that accept a
                    ' TrusteeCompany owner.
                    Case EntityType.Company, EntityType.CorporateAgent
                        Yield EntityType.Trust
                        Yield EntityType.Partnership
                        Yield EntityType.Superfund
                        Yield EntityType.Individual
                        Yield EntityType.Company
                        Yield EntityType.TrusteeCompany
                End Select
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An <see cref="ExtraProperty"/> represnting just text.
    ''' </summary>
    <DataContract()>
    Public Class TextProperty
        Inherits ExtraProperty

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(entity As Entity, propertyType As PropertyType, text As String)
            ' The base constructor runs first, so Entity is already set when the Text setter
            ' raises the Details notification.
            MyBase.New(entity, propertyType)
            Me.Text = text
        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                ' The raw text is the description, so an empty Text makes DetailsLines skip this
                ' property.
                Return Me.Text
            End Get
        End Property

        Private _text As String
        ''' <summary>
        ''' Gets or sets the content of this property.
        ''' </summary>
        ''' <returns></returns>
        <DataMember>
        Public Property Text As String
            Set(ByVal value As String)
                _text = value
                ' Every assignment notifies the owning entity that its Details text changed, even
                ' when the value is the same. With no Entity, nothing is raised.
                Me.Entity?.FirePropertyChanged("Details")
            End Set
            Get
                Return _text
            End Get
        End Property

    End Class
End Namespace
