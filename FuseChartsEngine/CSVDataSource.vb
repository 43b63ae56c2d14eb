Imports System.Data
Imports FuseChartsEngine.Services.Entities
Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.DataSource
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Models.Visualisation
Imports FuseChartsEngine.Services.DataSources
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Reads a comma-delimited file at the configured path. The first row maps column headings to
''' entity fields, and every later row becomes a draft entity whose values are copied into an
''' entity that the entity service creates.
''' </summary>
Public Class CSVDataSource
    Implements IDataSource

#Region "Properties"
    ''' <summary>
    ''' Creates the entity list for a pack and the entities inside it, including each entity's
    ''' set of extra properties.
    ''' </summary>
    Private ReadOnly _entityService As IEntityService
    Private _config As CSVConfig
    ''' <summary>
    ''' Slot i holds the field name for column i, or Nothing when that heading matches no
    ''' configured heading. It is kept between calls, so later reads skip their heading row
    ''' without parsing it, and changes to the config headings are not picked up.
    ''' </summary>
    Private _mappedHeadings As String()

    ''' <summary>
    ''' Type text is lowercased and stripped to letters before it is compared, so entries must
    ''' be lowercase letters only; for example "Bare Trust" becomes "baretrust" and matches
    ''' TRUST_STRINGS.
    ''' </summary>
    Public ReadOnly INDIVIDUAL_STRINGS As String() = {"individual", "contact"}
    Public ReadOnly COMPANY_STRINGS As String() = {"company"}
    Public ReadOnly TRUST_STRINGS As String() = {"trust", "baretrust", "discretionarytrust", "fixedtrust", "unittrust"}
    Public ReadOnly TRUSTEE_COMPANY_STRINGS As String() = {"trusteecompany", "companytrustee"}
    Public ReadOnly PARTNERSHIP_STRINGS As String() = {"partnership"}
    Public ReadOnly SUPERFUND_STRINGS As String() = {"superfund", "superannuation", "superannuationfund"}
    Public ReadOnly CORPORATE_AGENT_STRINGS As String() = {"corporateagent"}

    ''' <summary>
    ''' Only these ASCII letters survive stripping; digits, spaces, punctuation and accented
    ''' letters are removed.
    ''' </summary>
    Private Const ALLOWEDCHARS As String = "abcdefghijklmnopqrstuvwxyz"
#End Region

#Region "Constructor"

    Public Sub New(config As CSVConfig, entityService As IEntityService)
        _config = config
        _entityService = entityService
    End Sub

#End Region


#Region "Public Methods"

    ''' <summary>
    ''' The group argument is not used, so every group gets every row. Each call reopens and
    ''' rereads the whole file.
    ''' </summary>
    Public Function GetEntities(group As Group, pack As FuseChartsPack) As EntityList Implements IDataSource.GetEntities
        Dim entityList = _entityService.CreateNewEntityList(pack)

        Using parser As TextFieldParser = New TextFieldParser(_config.Pathname)
            parser.TextFieldType = FieldType.Delimited
            parser.SetDelimiters(",")
            Dim isHeading As Boolean = True
            While Not parser.EndOfData
                Dim currentRow As String()

                ' A MalformedLineException from ReadFields, or one raised by ParseRow for a
                ' rejected row, is swallowed here, so that line is skipped and reading
                ' continues. If the first line fails, isHeading stays True and the next line
                ' is taken as the heading.
                Try
                    currentRow = parser.ReadFields()
                    If (isHeading) Then

                        ' We only parse the heading once - it must be first.
                        If (_mappedHeadings Is Nothing) Then
                            ParseFirstRow(currentRow)
                        End If
                        ' Every row after the first is data, even when the heading was parsed
                        ' on an earlier call.
                        isHeading = False
                    Else
                        Dim entity = ParseRow(currentRow)
                        ' Only rows that ParseRow accepted reach this point, so each one has a
                        ' non-blank name when the file has a name column.
                        CleanAndAddEntity(entity, entityList)
                    End If

                Catch ex As MalformedLineException
                End Try
            End While
        End Using
        Return entityList
    End Function

    ''' <summary>
    ''' Always returns one fixed group with Id "CSV", since GetEntities ignores the group
    ''' anyway.
    ''' </summary>
    Public Function GetGroups() As IList(Of Group) Implements IDataSource.GetGroups
        Dim groups As New LinkedList(Of Group)

        Dim entityGroup As New Group
        entityGroup.Name = "CSV GROUP"
        entityGroup.Id = "CSV"

        groups.AddLast(entityGroup)
        Return groups.ToList()
    End Function

    Private Sub ParseFirstRow(headings As String())
        _mappedHeadings = New String(headings.Count) {}
        For i As Integer = 0 To headings.Count - 1
            Dim heading = headings(i)

            ' Headings are compared exactly and are case-sensitive. The first matching branch
            ' wins, so if two config headings are equal, the earlier field takes that column.
            If (heading = _config.NameHeading) Then
                _mappedHeadings(i) = "Name"
            ElseIf (heading = _config.EntityTypeHeading) Then
                _mappedHeadings(i) = "EntityType"
            ElseIf (heading = _config.ABNHeading) Then
                _mappedHeadings(i) = "Abn"
            ElseIf (heading = _config.ACNHeading) Then
                _mappedHeadings(i) = "Acn"
            ElseIf (heading = _config.DOBHeading) Then
                _mappedHeadings(i) = "Birthday"
            Else
                _mappedHeadings(i) = Nothing
            End If

        Next
    End Sub

    ''' <summary>
    ''' Builds a draft entity that only carries values. Columns missing from a short row are
    ''' left unset. Fields with no mapped heading are ignored. Columns that share a heading all
    ''' apply, so a later Name overwrites an earlier one and Abn properties stack.
    ''' </summary>
    Private Function ParseRow(row As String()) As Entity
        Dim entity As New Entity
        ' The heading array is allocated with VB's upper-bound syntax and so has one slot more
        ' than the heading count. A row one field longer than the heading is therefore
        ' accepted and its last field is ignored, while anything longer is rejected.
        If (row.Count > _mappedHeadings.Count) Then
            Throw New MalformedLineException(String.Join(", ", row))
        End If
        For i As Integer = 0 To row.Count - 1

            Dim value = row(i)
            Dim [property] = _mappedHeadings(i)

            ' A Nothing entry matches none of the cases, so columns without a mapped heading
            ' have no effect.
            Select Case ([property])
                Case "Name"
                    If String.IsNullOrWhiteSpace(value) Then
                        Throw New MalformedLineException(String.Join(", ", row))
                    End If
                    entity.Name = value
                Case "EntityType"
                    ' GetEntityType's InvalidExpressionException is turned into
                    ' MalformedLineException so the single catch in GetEntities skips the row.
                    Try
                        entity.EntityType = GetEntityType(value)
                    Catch ex As InvalidExpressionException
                        Throw New MalformedLineException(String.Join(", ", row))
                    End Try
                Case "Abn"
                    ' ABN and ACN text is stored exactly as read, including blank values.
                    entity.ExtraProperties.Add(New TextProperty(entity, ExtraProperty.PropertyType.Abn, value))
                Case "Acn"
                    entity.ExtraProperties.Add(New TextProperty(entity, ExtraProperty.PropertyType.Acn, value))
                Case "Birthday"
                    Dim birthday As DateTime
                    ' en-AU reads dates day first, so "03/04/1980" becomes 3 April 1980. A
                    ' birthday that fails to parse is dropped without error and the row is
                    ' still kept.
                    Dim cultureInfo = System.Globalization.CultureInfo.GetCultureInfo("en-AU")
                    If (DateTime.TryParse(value, cultureInfo, Globalization.DateTimeStyles.None, birthday)) Then
                        entity.ExtraProperties.Add(New DateProperty(entity, ExtraProperty.PropertyType.Birthday, birthday))
                    End If
            End Select

        Next

        Return entity

    End Function

    ''' <summary>
    ''' For example, "Unit Trust" strips to "unittrust" and gives Trust, and "Trustee-Company"
    ''' gives TrusteeCompany. Contains checks for a whole array element, so "trust" does not
    ''' catch "trusteecompany". Blank text strips to an empty string and throws.
    ''' </summary>
    Private Function GetEntityType(typeString As String) As EntityType
        Dim strippedString = StripAndLowerString(typeString)
        If (INDIVIDUAL_STRINGS.Contains(strippedString)) Then
            Return EntityType.Individual
        ElseIf (COMPANY_STRINGS.Contains(strippedString)) Then
            Return EntityType.Company
        ElseIf (TRUST_STRINGS.Contains(strippedString)) Then
            Return EntityType.Trust
        ElseIf (TRUSTEE_COMPANY_STRINGS.Contains(strippedString)) Then
            Return EntityType.TrusteeCompany
        ElseIf (PARTNERSHIP_STRINGS.Contains(strippedString)) Then
            Return EntityType.Partnership
        ElseIf (SUPERFUND_STRINGS.Contains(strippedString)) Then
            Return EntityType.Superfund
        ElseIf (CORPORATE_AGENT_STRINGS.Contains(strippedString)) Then
            Return EntityType.CorporateAgent
        Else
            Throw New InvalidExpressionException()
        End If
    End Function

    ''' <summary>
    ''' The entity service creates the real entity for the draft's type. That new entity's own
    ''' extra properties decide what is copied, so a draft value has no effect when the new
    ''' entity has no property of that type.
    ''' </summary>
    Private Sub CleanAndAddEntity(draftEntity As Entity, entityList As EntityList)
        Dim newEntity = _entityService.AddEntity(draftEntity.EntityType, entityList)
        newEntity.Name = draftEntity.Name
        For Each prop In newEntity.ExtraProperties
            Dim draftProperty = draftEntity.GetProperty(prop.Type)
            If (draftProperty IsNot Nothing) Then
                ' The draft property's runtime class decides which cast applies to the new
                ' entity's matching property.
                If (TypeOf (draftProperty) Is DateProperty) Then
                    DirectCast(prop, DateProperty).DateTime = DirectCast(draftProperty, DateProperty).DateTime
                ElseIf (TypeOf (draftProperty) Is TextProperty) Then
                    DirectCast(prop, TextProperty).Text = DirectCast(draftProperty, TextProperty).Text
                Else
                    ' Any other property class throws NotImplementedException, which
                    ' GetEntities does not catch, because it only catches
                    ' MalformedLineException.
                    Throw New NotImplementedException()
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' For example, "Super-Fund 2" lowercases to "super-fund 2" and strips to "superfund".
    ''' ToLower uses the current culture.
    ''' </summary>
    Private Function StripAndLowerString(input As String) As String
        Dim strippedString = input.ToLower()

        strippedString = New String(strippedString.Where(Function(x As Char) ALLOWEDCHARS.Contains(x)).ToArray())
        Return strippedString

    End Function

#End Region
End Class
