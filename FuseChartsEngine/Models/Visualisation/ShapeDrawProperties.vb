Imports System.Windows.Media
Imports FuseChartsEngine.Models.Entities

Namespace Models.Visualisation
    ''' <summary>
    ''' Holds one shape style as hex colour strings, with read-only Media colour views that the
    ''' shared factory methods fill in with defaults for annotations or for each entity type.
    ''' </summary>
    Public Class ShapeDrawProperties
        Public Property EntityType As EntityType
        Public Property ShapeType As ShapeType
        Public Property BorderColour As String
        ''' <summary>
        ''' Each read parses BorderColour again through the WPF ColorConverter, so a string that is
        ''' not a valid colour makes this getter throw instead of failing when the string is set.
        ''' </summary>
        Public ReadOnly Property BorderMediaColour As Color
            Get
                Return CType(ColorConverter.ConvertFromString(Me.BorderColour), Color)
            End Get
        End Property
        Public Property FillColour As String
        Public ReadOnly Property FillMediaColour As Color
            Get
                Return CType(ColorConverter.ConvertFromString(Me.FillColour), Color)
            End Get
        End Property
        Public Property TextColour As String
        Public ReadOnly Property TextMediaColour As Color
            Get
                Return CType(ColorConverter.ConvertFromString(Me.TextColour), Color)
            End Get
        End Property

        ''' <summary>
        ''' Annotations reuse the Individual entity type only as a tag, and their black border and
        ''' text sit on a fill of "#00FFFFFF", an ARGB value whose zero alpha makes the fill fully
        ''' transparent.
        ''' </summary>
        Public Shared Function GetAnnotationDefaults() As ShapeDrawProperties
            Dim shapeProperties As New ShapeDrawProperties
            shapeProperties.EntityType = EntityType.Individual
            shapeProperties.BorderColour = "#000000"
            shapeProperties.TextColour = "#000000"
            shapeProperties.ShapeType = ShapeType.Rectangle
            shapeProperties.FillColour = "#00FFFFFF"

            Return shapeProperties
        End Function

        ''' <summary>
        ''' Every type first gets a dark grey border and black text, and each case then sets the
        ''' shape and fill and may replace the text colour; Company, for example, ends as a
        ''' Rectangle filled "#4363D8" with white text.
        ''' </summary>
        Public Shared Function GetDefaults(entityType As EntityType) As ShapeDrawProperties
            Dim shapeProperties As New ShapeDrawProperties
            With shapeProperties

                .EntityType = entityType
                .BorderColour = "#353535"
                .TextColour = "#000000"
                ' A type with no case here keeps ShapeType's default value and leaves FillColour
                ' unset.
                Select Case entityType
                    Case EntityType.Company
                        .ShapeType = ShapeType.Rectangle
                        .FillColour = "#4363D8"
                        .TextColour = "#FFFFFF"
                    Case EntityType.TrusteeCompany
                        .ShapeType = ShapeType.RoundedRectangle
                        .FillColour = "#F58231"
                    Case EntityType.Trust
                        .ShapeType = ShapeType.Ellipse
                        .FillColour = "#3CB44B"
                        .TextColour = "#FFFFFF"
                    Case EntityType.Superfund
                        .ShapeType = ShapeType.Rectangle
                        .FillColour = "#911EB4"
                        .TextColour = "#FFFFFF"
                    Case EntityType.Partnership
                        .ShapeType = ShapeType.Rectangle
                        .FillColour = "#42D4F4"
                    Case EntityType.Individual
                        .ShapeType = ShapeType.Ellipse
                        .FillColour = "#FFFFFF"
                    Case EntityType.CorporateAgent
                        .ShapeType = ShapeType.RoundedRectangle
                        .FillColour = "#FFFC33"
                        .TextColour = "#000000"
                End Select
            End With

            Return shapeProperties
        End Function
    End Class
End Namespace
