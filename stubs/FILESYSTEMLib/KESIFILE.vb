' Stand-in for the document objects of the page library FILESYSTEMLib, which can't be had here.
' A document in the stand-in layout is one XML file:
'   <KES Tag="..." Password="...">
'     <Page>
'       <TextPicture>base64 of an image file</TextPicture>
'       <ColorInfo>base64 of the colour stream: 12 header bytes, then a JPEG</ColorInfo>
'       <OCR>the page's text</OCR>
'       <Highlight Tag="" TopLeft="" HeightWidth="" HeightWidth2="" Description="" TagType="" Color="" Start="" Length=""/>
'     </Page>
'   </KES>
' Every element and attribute but KES may be left out: a number is then 0, a text "".
Imports System.IO
Imports System.Xml

Namespace FILESYSTEMLib

    Public Class KESIFILE
        Private ReadOnly File As FileStream
        Public ReadOnly Tag As String
        Public ReadOnly RootSection As KESISECTION
        Friend ReadOnly Password As String

        ' The file stays open, and so in use, until Close.
        Friend Sub New(ByVal fileName As String, ByVal [readOnly] As Boolean)
            File = New FileStream(fileName, FileMode.Open, If([readOnly], FileAccess.Read, FileAccess.ReadWrite), FileShare.Read)
            Try
                Dim document As New XmlDocument
                document.Load(File)
                If document.DocumentElement.Name <> "KES" Then
                    Throw New InvalidDataException(fileName & " is not a KES document.")
                End If
                Tag = document.DocumentElement.GetAttribute("Tag")
                Password = document.DocumentElement.GetAttribute("Password")
                RootSection = New KESISECTION
                For Each page As XmlElement In document.DocumentElement.SelectNodes("Page")
                    RootSection.Pages.Add(New KESIPAGE(page))
                Next
            Catch
                File.Close()
                Throw
            End Try
        End Sub

        Public Sub Close()
            File.Close()
        End Sub

        ' True when the page-th image of that TIFF file has PhotometricInterpretation 1 (BlackIsZero).
        Public Function TIFFBlackIsZero(ByVal fileName As String, ByVal page As Integer) As Boolean
            Try
                Using reader As New BinaryReader(System.IO.File.OpenRead(fileName))
                    Dim order As String = System.Text.Encoding.ASCII.GetString(reader.ReadBytes(2))
                    If order <> "II" And order <> "MM" Then
                        Return False
                    End If
                    Dim bigEndian As Boolean = order = "MM"
                    If ReadNumber(reader, 2, bigEndian) <> 42 Then
                        Return False
                    End If
                    Dim offset As Long = ReadNumber(reader, 4, bigEndian)
                    For directory As Integer = 1 To page
                        If offset = 0 Then
                            Return False
                        End If
                        reader.BaseStream.Position = offset
                        Dim entries As Long = ReadNumber(reader, 2, bigEndian)
                        For entry As Integer = 1 To entries
                            Dim tiffTag As Long = ReadNumber(reader, 2, bigEndian)
                            Dim type As Long = ReadNumber(reader, 2, bigEndian)
                            reader.ReadBytes(4)
                            Dim value As Long = ReadNumber(reader, If(type = 3, 2, 4), bigEndian)
                            reader.ReadBytes(If(type = 3, 2, 0))
                            If directory = page And tiffTag = 262 Then
                                Return value = 1
                            End If
                        Next
                        offset = ReadNumber(reader, 4, bigEndian)
                    Next
                End Using
            Catch ex As IOException
            End Try
            Return False
        End Function

        Private Shared Function ReadNumber(ByVal reader As BinaryReader, ByVal size As Integer, ByVal bigEndian As Boolean) As Long
            Dim bytes As Byte() = reader.ReadBytes(size)
            If bytes.Length < size Then
                Throw New EndOfStreamException
            End If
            If bigEndian Then
                Array.Reverse(bytes)
            End If
            Dim value As Long = 0
            For i As Integer = size - 1 To 0 Step -1
                value = value * 256 + bytes(i)
            Next
            Return value
        End Function
    End Class

    Public Class KESISECTION
        Public ReadOnly Pages As New KESILIST(Of KESIPAGE)
    End Class

    ' Pages and highlights, counted from 1.
    Public Class KESILIST(Of T As Class)
        Private ReadOnly Items As New List(Of T)

        Friend Sub Add(ByVal item As T)
            Items.Add(item)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function Item(ByVal index As Integer) As T
            If index < 1 Or index > Items.Count Then
                Return Nothing
            End If
            Return Items(index - 1)
        End Function
    End Class

    Public Class KESIPAGE
        Private ReadOnly TextPicture As Byte()
        Public ReadOnly OCRStream As KESISTREAM
        Public ReadOnly ColorInfoStream As KESISTREAM
        Public ReadOnly Highlights As New KESILIST(Of KESIHIGHLIGHT)

        Friend Sub New(ByVal page As XmlElement)
            TextPicture = Base64(page, "TextPicture")
            Dim colorInfo As Byte() = Base64(page, "ColorInfo")
            ContainsColorJPEG = colorInfo IsNot Nothing
            ColorInfoStream = New KESISTREAM(If(colorInfo, New Byte() {}))
            OCRStream = New KESISTREAM(System.Text.Encoding.UTF8.GetBytes(If(page.SelectSingleNode("OCR")?.InnerText, "")))
            For Each highlight As XmlElement In page.SelectNodes("Highlight")
                Highlights.Add(New KESIHIGHLIGHT(highlight))
            Next
        End Sub

        Private Shared Function Base64(ByVal page As XmlElement, ByVal name As String) As Byte()
            Dim text As String = page.SelectSingleNode(name)?.InnerText
            Return If(String.IsNullOrWhiteSpace(text), Nothing, Convert.FromBase64String(text))
        End Function

        Public ReadOnly Property ContainsTextPicture As Boolean
            Get
                Return TextPicture IsNot Nothing
            End Get
        End Property

        Public ReadOnly ContainsColorJPEG As Boolean

        ' Writes the text picture to a new temporary file and gives its path, "" when the page has none.
        Public Function CopyTextPictureFromPage() As String
            If TextPicture Is Nothing Then
                Return ""
            End If
            Dim fileName As String = Path.GetTempFileName()
            System.IO.File.WriteAllBytes(fileName, TextPicture)
            Return fileName
        End Function
    End Class

    Public Class KESISTREAM
        Private ReadOnly Data As Byte()

        Friend Sub New(ByVal data As Byte())
            Me.Data = data
        End Sub

        ' A new COM stream over the bytes each time: the caller releases it.
        Public ReadOnly Property IStream As Microsoft.VisualStudio.OLE.Interop.IStream
            Get
                Return OleStream.Create(Data)
            End Get
        End Property
    End Class

    Public Class KESIHIGHLIGHT
        Public ReadOnly Tag, Description As String
        Public ReadOnly TopLeft, HeightWidth, HeightWidth2, TagType, Color, Start, Length As Integer

        Friend Sub New(ByVal highlight As XmlElement)
            Tag = highlight.GetAttribute("Tag")
            Description = highlight.GetAttribute("Description")
            TopLeft = Number(highlight, "TopLeft")
            HeightWidth = Number(highlight, "HeightWidth")
            HeightWidth2 = Number(highlight, "HeightWidth2")
            TagType = Number(highlight, "TagType")
            Color = Number(highlight, "Color")
            Start = Number(highlight, "Start")
            Length = Number(highlight, "Length")
        End Sub

        Private Shared Function Number(ByVal highlight As XmlElement, ByVal name As String) As Integer
            Dim text As String = highlight.GetAttribute(name)
            Return If(text = "", 0, Integer.Parse(text, Globalization.CultureInfo.InvariantCulture))
        End Function
    End Class
End Namespace
