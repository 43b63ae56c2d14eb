Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Runtime.Serialization
Imports System.Collections.ObjectModel
Imports FuseChartsEngine.Models
Imports FuseChartsEngine.Models.Entities
Imports FuseChartsEngine.Models.Visualisation
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters
Imports System.Windows
Imports System.IO.Compression
Imports Syncfusion.Pdf.Parsing
Imports FuseChartsEngine.Services.Runtime
Imports FuseChartsEngine.Services.IO
Imports FuseChartsEngine.Services.Annotations
Imports System.Windows.Media.Imaging

Namespace Services.IO
''' <summary>
''' Writes packs as indented UTF-16 DataContract XML and reads them back from the product's own file
''' type, or from compressed XML stored in PDF metadata or in PNG iTXt chunks. An MD5 of the
''' serialised XML, kept in SavedHash, is how HasChanged detects unsaved edits.
''' </summary>
Public Class FuseChartsSerializer
    Implements ISaveFuseChartsPacks, ILoadFuseChartsPacks

    ''' <summary>
    ''' Decompresses the Base64 text embedded in PDF and PNG exports.
    ''' </summary>
    Private ReadOnly _zipper As IZipper
    Private ReadOnly _productInfoProvider As IProductInfoProvider
    ''' <summary>
    ''' Supplies the version that Save stamps on every pack.
    ''' </summary>
    Private ReadOnly _assemblyHelper As IAssemblyHelper
    Private ReadOnly _annotationService As IAnnotationService

    Public Sub New(zipper As IZipper, productInfoProvider As IProductInfoProvider, assemblyHelper As IAssemblyHelper, annotationService As IAnnotationService)
        _productInfoProvider = productInfoProvider
        _assemblyHelper = assemblyHelper
        _annotationService = annotationService
        _zipper = zipper
    End Sub

    ''' <summary>
    ''' FileMode.Create truncates an existing file. SaveLocation is updated only after the stream
    ''' has been written and closed, so a failed write leaves the old location in place.
    ''' </summary>
    Public Sub Save(pack As FuseChartsPack, path As String, Optional updateHash As Boolean = False) Implements ISaveFuseChartsPacks.Save
        Using fs = File.Open(path, FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
            Save(pack, fs, updateHash)
        End Using
        pack.SaveLocation = path
    End Sub

    ''' <summary>
    ''' The schema and product versions are stamped on the pack before writing. That puts them in
    ''' the XML and in any hash taken from it.
    ''' </summary>
    Public Sub Save(pack As FuseChartsPack, stream As Stream, Optional updateHash As Boolean = False) Implements ISaveFuseChartsPacks.Save
        Dim ser As DataContractSerializer = New DataContractSerializer(GetType(FuseChartsPack))
        pack.SchemaVersion = 2
        pack.FuseChartsVersion = _assemblyHelper.GetVersion.ToString
        ' The last argument True keeps the caller's stream open after the writer is disposed, so
        ' GetSerialisedHash can still read it.
        Using sw As StreamWriter = New StreamWriter(stream, Encoding.Unicode, 1024, True)

            Using xw As XmlWriter = XmlWriter.Create(sw, New XmlWriterSettings() With {.Indent = True})
                ser.WriteObject(xw, pack)
            End Using
        End Using

        ' Hashes what was just written. The helper rewinds the stream, and its reader closes the
        ' stream, so nothing more can be written to it after this.
        If updateHash Then
            pack.SavedHash = GetSerialisedHash(stream)
        End If
    End Sub

    ''' <summary>
    ''' Serialises the current pack into memory and compares its hash with the one stored at load or
    ''' at the last hashed save. Any difference in the XML counts as a change, including the stamped
    ''' version.
    ''' </summary>
    Public Function HasChanged(pack As FuseChartsPack) As Boolean Implements ISaveFuseChartsPacks.HasChanged
        Return Not GetSerialisedHash(pack) = pack.SavedHash
    End Function

    ''' <summary>
    ''' Picks the source by lower-cased extension, gets the XML text, deserialises it, then
    ''' reattaches references before returning. Any exception is shown in a message box and gives
    ''' Nothing. An unrecognised extension, or a PDF or PNG without the embedded entry, also gives
    ''' Nothing.
    ''' </summary>
    Public Function Load(path As String) As FuseChartsPack Implements ILoadFuseChartsPacks.Load
        Dim extension = System.IO.Path.GetExtension(path).ToLower
        Dim fcp As FuseChartsPack = Nothing
        Dim dcs As DataContractSerializer = New DataContractSerializer(GetType(FuseChartsPack))

        Dim filepath As String = Nothing
        Dim xml As String = Nothing
        Try
            ''One way or the other, read the xml string
            If extension = $".{_productInfoProvider.ProductFileExtension}" Then
                ' Only this branch sets filepath, so packs read from PDF or PNG come back with no
                ' SaveLocation.
                filepath = path
                Using reader As StreamReader = New StreamReader(path)
                    xml = reader.ReadToEnd()
                End Using
            ElseIf extension = ".pdf" Then
                Using doc = New PdfLoadedDocument(path)
                    If doc.DocumentInformation.CustomMetadata.ContainsKey("FuseChartsXml") Then
                        Dim compressedString = doc.DocumentInformation.CustomMetadata.Item("FuseChartsXml")

                        ' The metadata string is written as UTF-16 and read back again. The reader
                        ' detects the byte-order mark, so Decompress receives the same text.
                        Using ms As MemoryStream = New MemoryStream()
                            Using myWriter As New StreamWriter(ms, System.Text.Encoding.Unicode, 1024, True)
                                myWriter.Write(compressedString)
                                myWriter.Flush()
                                ms.Position = 0
                            End Using
                            Using myReader As New StreamReader(ms)
                                xml = _zipper.Decompress(myReader.ReadToEnd())
                                ' Only the PDF route passes its XML through UpgradeXML.
                                xml = UpgradeXML(xml)
                            End Using
                        End Using
                    Else
                        MessageBox.Show($"This PDF does not appear to be a valid {_productInfoProvider.SimpleProductName} PDF.")
                    End If
                End Using
            ElseIf extension = ".png" Then
                Using stream As FileStream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Dim decoder = New PngBitmapDecoder(stream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default)
                    Dim md = DirectCast(decoder.Frames(0).Metadata, BitmapMetadata)
                    ' i starts at 0, and each iTXt chunk is checked in index order until one has
                    ' the keyword FuseChartsXml.
                    Dim i As Integer
                    If Not md.GetQuery("/[" + i.ToString + "]iTXt/Keyword") Is Nothing Then
                        While Not md.GetQuery("/[" + i.ToString + "]iTXt/Keyword") Is Nothing
                            Dim keyword = md.GetQuery("/[" + i.ToString + "]iTXt/Keyword").ToString
                            Dim textEntry = md.GetQuery("/[" + i.ToString + "]iTXt/TextEntry").ToString
                            If keyword.Equals("FuseChartsXml") Then
                                xml = _zipper.Decompress(textEntry)
                                Exit While
                            End If
                            i += 1
                        End While
                        If xml Is Nothing Then MessageBox.Show($"This image does not appear to be a valid {_productInfoProvider.SimpleProductName} PNG.")
                    Else
                        MessageBox.Show($"This image does not appear to be a valid {_productInfoProvider.SimpleProductName} PNG.")
                    End If
                End Using
            End If

            ''Populate the packs from the xml if it isn't null
            If (Not xml Is Nothing) Then
                ' The XML string is written to memory with the writer's default UTF-8 encoding,
                ' then rewound before the XmlReader parses it.
                Using ms As MemoryStream = New MemoryStream()
                    Using myWriter As New StreamWriter(ms)
                        myWriter.Write(xml)
                        myWriter.Flush()
                        ms.Flush()
                        ms.Position = 0

                        Using sr As StreamReader = New StreamReader(ms)
                            Using xmlReader = System.Xml.XmlReader.Create(sr)
                                fcp = dcs.ReadObject(xmlReader)
                            End Using
                        End Using
                    End Using

                End Using
            End If

        Catch ex As Exception
            ' Errors are reported here and swallowed, so callers only ever see a Nothing result.
            MessageBox.Show($"Could not load pack: {ex.Message}", "Error loading pack", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        If Not fcp Is Nothing Then

            ' Back references are not part of the serialised data. The pack, list, entity,
            ' property and chart links are reattached here before the pack is used.
            fcp.SaveLocation = filepath
            ''needs a ref to the pack
            fcp.EntityList.Pack = fcp

            If fcp.AnnotationList Is Nothing Then
                ' Packs saved without annotations get a fresh list from the annotation service.
                fcp.AnnotationList = _annotationService.CreateNewAnnotationList(fcp)
            Else
                fcp.AnnotationList.Pack = fcp
            End If


            ''Needs a ref to the entityList - could create these new lists using a factory or use DI, manual construction is evil!!
            For Each ent In fcp.EntityList
                ent.EntityList = fcp.EntityList
                For Each ep In ent.ExtraProperties
                    ep.Entity = ent
                    Dim op = TryCast(ep, OwnershipProperty)
                    If Not op Is Nothing Then
                        For Each o In op.Ownerships
                            o.OwnedEntity = ent
                            ' Owners are looked up by OwnerEntityId in the same entity list. This
                            ' works only because every entity was deserialised before this loop
                            ' runs.
                            o.OwnerEntity = ent.EntityList.GetEntityById(o.OwnerEntityId)
                            ' Ownerships lacking OwnershipInfo get one built from type and
                            ' quantity. For example, type "Shares" with quantity "50" gives
                            ' "Shares 50".
                            If o.OwnershipInfo Is Nothing And (Not o.OwnershipQuantity Is Nothing OrElse Not o.OwnershipType Is Nothing) Then
                                o.OwnershipInfo = $"{o.OwnershipType} {o.OwnershipQuantity}"
                            End If
                        Next
                    End If

                    Dim cp = TryCast(ep, ControlProperty)
                    If Not cp Is Nothing Then
                        For Each c In cp.Controls
                            c.ControlledEntity = ent
                            ' Controlling entities are resolved by id in the same way as owners.
                            c.ControllingEntity = ent.EntityList.GetEntityById(c.ControllingEntityId)
                        Next
                    End If
                Next
            Next
            ''Needs a ref to the chart!
            If Not fcp Is Nothing AndAlso Not fcp.Chart Is Nothing Then
                fcp.Chart.Pack = fcp

                ' Missing chart collections become empty ones, so later code can add to them
                ' without null checks.
                If fcp.Chart.ChartNodes Is Nothing Then
                    fcp.Chart.ChartNodes = New ObservableCollection(Of ChartNode)
                End If

                If fcp.Chart.ChartLines Is Nothing Then
                    fcp.Chart.ChartLines = New ObservableCollection(Of ChartLine)
                End If

                If fcp.Chart.ChartContainers Is Nothing Then
                    fcp.Chart.ChartContainers = New ObservableCollection(Of ChartContainer)
                End If
            End If
            ' Hashing comes last, after the defaults above are filled in, so the freshly loaded
            ' pack compares as unchanged in HasChanged.
            fcp.SavedHash = GetSerialisedHash(fcp)


        End If

        Return fcp
    End Function

    ''' <summary>
    ''' Marks untyped ChartNode elements as the derived ChartEntityNode so DataContractSerializer
    ''' builds that type. It is a plain text replace, so only elements written with exactly this
    ''' prefix are affected.
    ''' </summary>
    Private Function UpgradeXML(xmlString As String) As String
        Return xmlString.Replace("<d2p1:ChartNode>", "<d2p1:ChartNode i:type=""d2p1:ChartEntityNode"">")
    End Function

    Private Function GetSerialisedHash(pack As FuseChartsPack) As String
        Using stream As MemoryStream = New MemoryStream()
            Save(pack, stream)
            Return GetSerialisedHash(stream)
        End Using
    End Function

    ''' <summary>
    ''' Rewinds the stream and reads it all as text, honouring the UTF-16 byte-order mark. The text
    ''' is re-encoded as UTF-16 and its MD5 returned as 32 lowercase hex digits. Disposing the
    ''' reader also closes the stream.
    ''' </summary>
    Private Function GetSerialisedHash(stream As Stream) As String
        stream.Position = 0
        Using hasher As MD5 = MD5.Create()
            Using sr As StreamReader = New StreamReader(stream)
                Dim s = sr.ReadToEnd()
                Dim result() As Byte = hasher.ComputeHash(Encoding.Unicode.GetBytes(s))
                Dim sb As StringBuilder = New StringBuilder()
                For Each b In result
                    sb.Append(b.ToString("x2"))
                Next

                Return sb.ToString
            End Using
        End Using
    End Function

End Class
End Namespace
