Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Text
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Models.Visualisation

Namespace Models.Resources

    ''' <summary>
    ''' Stores a file of interest.
    ''' </summary>
    <DataContract()>
    Public Class FileResource

        ''' <summary>
        ''' The declared image formats for a stored file. The Content bytes themselves are not
        ''' checked against this value.
        ''' </summary>
        Public Enum FileType
            Png
            Jpg
        End Enum
        ''' <summary>
        ''' A unique id for this file.
        ''' </summary>
        ''' <returns></returns>
        <DataMember>
        Public Property Id As String
        ''' <summary>
        ''' A type for this file.
        ''' </summary>
        ''' <returns></returns>
        <DataMember>
        Public Property Type As FileType
        ''' <summary>
        ''' The binary content of the file.
        ''' </summary>
        ''' <returns></returns>
        <DataMember>
        Public Property Content As Byte()

        ''' <summary>
        ''' Returns the MD5 hash of this file.
        ''' </summary>
        Public ReadOnly Property Md5 As String
            Get
                ' The hash is recomputed with a new hasher on every read. Content must not be
                ' Nothing, because ComputeHash throws ArgumentNullException for a null array.
                Using md5Hasher = System.Security.Cryptography.MD5.Create()
                    Dim hash = md5Hasher.ComputeHash(Content)
                    ' MD5 gives 16 bytes and each byte becomes two hex characters, so the result
                    ' is always 32 characters.
                    Dim sb = New StringBuilder(hash.Length * 2)
                    For i = 0 To hash.Length - 1
                        ' The "x2" format gives lowercase, zero-padded hex, so the byte 10 becomes
                        ' "0a" rather than "a". This keeps every byte at two characters, and equal
                        ' content always produces an equal string.
                        sb.Append(hash(i).ToString("x2"))
                    Next
                    Return sb.ToString()
                End Using
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A resouce pack holding resources for FuseChartsEngine.
    ''' </summary>
    Public Class ResourcePack
        ''' <summary>
        ''' This doesn't seem to be used...
        ''' </summary>
        ''' <returns></returns>
        Public Property Id As String
        ''' <summary>
        ''' This doesn't seem to be used...
        ''' </summary>
        ''' <returns></returns>
        Public Property Name As String
        ''' <summary>
        ''' Background color for the charts, in the form of a hexadecimal value: ("#FF1A1A1A")
        ''' </summary>
        ''' <returns></returns>
        Public Property BrandColour As String
        ''' <summary>
        ''' Logo to be displayed in the top right cornet of each page (above the table).
        ''' </summary>
        ''' <returns></returns>
        Public Property BrandLogo As FileResource
        ''' <summary>
        ''' If true the chart will have black lines on a white background
        ''' </summary>
        ''' <returns></returns>
        Public Property InvertCharts As Boolean
        ''' <summary>
        ''' Decide how lines should be drawn: in a diagonal or direct way.
        ''' </summary>
        ''' <returns></returns>
        Public Property LineType As LineMode = LineMode.Direct
        ''' <summary>
        ''' Dictates the chart's shapes drawing properties for each <see cref="EntityType"/>.
        ''' </summary>
        Public Property ShapeDrawProperties As IDictionary(Of EntityType, ShapeDrawProperties)
        ''' <summary>
        ''' Dictates annotation's shape drawing properties.
        ''' </summary>
        ''' <returns></returns>
        Public Property AnnotationDrawProperties As ShapeDrawProperties
    End Class

    ''' <summary>
    ''' Holds a list of <see cref="ResourcePack"/>'s.
    ''' </summary>
    Public Class ResourcesPackList
        ''' <summary>
        ''' A list of resource packs in the form of a tuple of Name and PackLocation.
        ''' </summary>
        ''' <returns></returns>
        Public Property PackRefs As ObservableCollection(Of Tuple(Of String, String))
        ''' <summary>
        ''' The name of the resource pack used by default.
        ''' </summary>
        ''' <returns></returns>
        Public Property DefaultPack As String
    End Class

End Namespace
