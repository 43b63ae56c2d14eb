Imports System.Collections.ObjectModel
Imports System.Linq.Expressions
Imports System.Runtime.Serialization
Imports System.Text

Namespace Models.Entities
    <DataContract>
    Public Class ControlProperty
        Inherits ExtraProperty

        <DataMember>
        Public Property Controls As ObservableCollection(Of Control)

        ''' <summary>
        ''' Both constructors start with an empty Controls collection, so Description and callers
        ''' can enumerate it without a null check.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Controls = New ObservableCollection(Of Control)
        End Sub

        Public Sub New(entity As Entity, propertyType As PropertyType)
            MyBase.New(entity, propertyType)
            Me.Controls = New ObservableCollection(Of Control)
        End Sub

        ''' <summary>
        ''' Appends each controlling entity's name followed by ", " and then removes the last two
        ''' characters; controls named A and B give "A, B, " and then "A, B".
        ''' </summary>
        Public Overrides ReadOnly Property Description As String
            Get
                Dim descriptionString As New StringBuilder
                For Each control In Me.Controls
                    ' A control with no ControllingEntity adds only ", ", which leaves an empty
                    ' name between the separators.
                    descriptionString.Append($"{control.ControllingEntity?.Name}, ")
                Next
                ' No controls leave the builder empty, so this check returns "" rather than
                ' calling Substring with a negative length.
                If descriptionString.Length >= 2 Then
                    Return descriptionString.ToString.Substring(0, descriptionString.Length - 2)
                Else
                    Return ""
                End If
            End Get
        End Property

        ''' <summary>
        ''' As an iterator, this reads Entity.EntityType again each time it is enumerated and not
        ''' when the property is fetched; a Trust yields Individual and TrusteeCompany, and any type
        ''' without a case yields nothing.
        ''' </summary>
        Public ReadOnly Iterator Property ValidControllerTypes As IEnumerable(Of EntityType)
            Get
                Select Case Me.Entity.EntityType
                    Case EntityType.Trust
                        Yield EntityType.Individual
                        Yield EntityType.TrusteeCompany
                    Case EntityType.TrusteeCompany
                        Yield EntityType.Individual
                    Case EntityType.Partnership
                        Yield EntityType.CorporateAgent
                    Case EntityType.Superfund
                        Yield EntityType.Individual
                        Yield EntityType.TrusteeCompany
                    Case EntityType.Company, EntityType.CorporateAgent
                        Yield EntityType.Individual
                End Select
            End Get
        End Property
    End Class
End Namespace
