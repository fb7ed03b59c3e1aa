Option Compare Text
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports FILESYSTEMLib
Imports System.Text


''' <summary>
''' Shows a document in a print preview window and prints its pages, drawing each page's stored
''' picture through a colour matrix and overlaying its notes. A one-shot timer started on load gets
''' the file from the command line or an open dialog. It sends .sek files through a native
''' conversion into a temp copy, applies tag-based lock rules, and reads note styling and print
''' flags from the document tag into the fields. The page navigation controls clamp the page box and
''' rebuild the preview for that one page, while the print button prints a chosen range. BeginPrint,
''' PrintPage and EndPrint share iPageNum and the printer page range to paginate, and the temp copy
''' is deleted when the form closes.
''' </summary>
Class KesiPrint
    ''' <summary>
    ''' Called with null-terminated UTF-8 byte buffers for the source and target paths plus the
    ''' form's window handle; the caller treats a return of 1 as success.
    ''' </summary>
    Declare Function OpenProtectedKES Lib "Sekurity.dll" (ByVal SEKFilename() As Byte, ByVal KESFilename() As Byte, ByVal Window As Long) As Byte
    Public Declare Function SaveProtectedKES Lib "Sekurity.dll" (ByVal OrgSEKFilename As String, ByVal NewSEKFilename As String, ByVal KESFilename As String) As Boolean

    ''' <summary>
    ''' Orientation is decided once in Tim_Tick from one page's picture and applied to every page in
    ''' PrintDoc_QueryPageSettings.
    ''' </summary>
    Dim glb_Landscape As Boolean = False
    Dim glb_Teller As Integer = 0

    Dim glb_FileName As String

    ''' <summary>
    ''' UpdatePage replaces this with a new instance each time the shown page changes, so other code
    ''' must read the field rather than keep a reference.
    ''' </summary>
    Dim PrintPreviewControl1 As New PrintPreviewControl
    ''' <summary>
    ''' Set by any edit of the page box and cleared by UpdatePage, so UpdatePage does nothing unless
    ''' the number changed since the last rebuild.
    ''' </summary>
    Dim glb_Changed As Boolean = False
    Dim glb_PassWord As String
    ''' <summary>
    ''' Late-bound document returned by PageManager.OpenFile; it is copied into OrgKESIFile only
    ''' after opening and the tag checks pass.
    ''' </summary>
    Dim TempKESI
    ''' <summary>
    ''' The print handlers read pages from this document and call TIFFBlackIsZero on it; FormClosed
    ''' closes it.
    ''' </summary>
    Private OrgKESIFile As FILESYSTEMLib.KESIFILE
    ''' <summary>
    ''' Late-bound page collection, assigned in PrintDoc_BeginPrint and indexed by iPageNum in
    ''' PrintDoc_PrintPage.
    ''' </summary>
    Dim Pages

    ''' <summary>
    ''' Note styling defaults. Tim_Tick resets them, setting italic to False, and then overrides
    ''' each one from the document tag when the matching property is present.
    ''' </summary>
    Dim glb_StickyNoteFont As String = "Times New Roman"
    Dim glb_StickyNoteFontSize As Integer = 12
    Dim glb_StickyNoteFontBold As Boolean = True
    Dim glb_StickyNoteFontItalic As Boolean = True
    Dim glb_StickyNoteBackColor As System.Drawing.Brush = Brushes.Yellow
    Dim glb_StickyNoteForeColor As System.Drawing.Brush = Brushes.Black
    Dim glb_TextNoteFont As String = "Times New Roman"
    Dim glb_TextNoteFontSize As Integer = 12
    Dim glb_TextNoteFontBold As Boolean = True
    Dim glb_TextNoteFontItalic As Boolean = True
    Dim glb_TextNoteForeColor As System.Drawing.Brush = Brushes.Blue
    ''' <summary>
    ''' Tim_Tick sets these two flags from the NoPrinting and DRAVAVIK_PrintLight tag properties, to
    ''' False when a property is absent; together they pick the colour matrix and decide whether
    ''' PrintPage draws the watermark text.
    ''' </summary>
    Dim glb_NoPrinting As Boolean = True
    Dim glb_DravavikPrintFlag As Boolean = False


    ''' <summary>
    ''' Maps a tag colour index from "0" to "15" to a new solid brush from a fixed 16-colour
    ''' palette; any other text, including "", gives black. For example, "12" yields RGB(255,0,0)
    ''' and "7" yields RGB(192,192,192).
    ''' </summary>
    Private Function GetColor(ByVal s As String) As Brush
        Select Case s
            Case "0"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(0, 0, 0)))
            Case "1"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(0, 0, 128)))
            Case "2"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(0, 128, 0)))
            Case "3"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(0, 128, 128)))
            Case "4"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(128, 0, 0)))
            Case "5"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(128, 0, 128)))
            Case "6"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(128, 128, 0)))
            Case "7"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(192, 192, 192)))
            Case "8"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(128, 128, 128)))
            Case "9"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(0, 0, 255)))
            Case "10"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(0, 255, 0)))
            Case "11"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(0, 255, 255)))
            Case "12"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(255, 0, 0)))
            Case "13"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(255, 0, 255)))
            Case "14"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(255, 255, 0)))
            Case "15"
                Return (New SolidBrush(System.Drawing.Color.FromArgb(255, 255, 255)))
            Case Else
                Return (New SolidBrush(System.Drawing.Color.FromArgb(0, 0, 0)))
        End Select
    End Function


    ''' <summary>
    ''' Printing from the dialog allows a page range but not a selection or print-to-file.
    ''' </summary>
    Private Sub ButtonPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonPrint.Click

        PrintDlg.AllowPrintToFile = False
        PrintDlg.AllowSelection = False
        PrintDlg.AllowSomePages = True

        If PrintDlg.ShowDialog = DialogResult.OK Then
            ' Copying the dialog's settings carries the chosen range into BeginPrint; when no
            ' range is set, FromPage is 0 and BeginPrint widens the job to the whole document.
            PrintDoc.PrinterSettings = PrintDlg.PrinterSettings
            ' StandardPrintController prints without the status dialog that the default controller
            ' shows.
            PrintDoc.PrintController = New System.Drawing.Printing.StandardPrintController
            Try
                PrintDoc.Print()

            Finally
                PrintDoc.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shows the same PrintDoc in a modal preview dialog, so the same BeginPrint and PrintPage
    ''' handlers render it.
    ''' </summary>
    Private Sub ShowPreviewDialog(ByVal sender As System.Object, ByVal e As System.EventArgs)

        PrintPreviewDlg.Document = PrintDoc
        PrintPreviewDlg.ShowDialog()

    End Sub


    ''' <summary>
    ''' Page number to render next. BeginPrint sets it from FromPage, PrintPage advances it and
    ''' EndPrint resets it to 0.
    ''' </summary>
    Private iPageNum As Integer = 0


    Private Sub PrintDoc_BeginPrint(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles PrintDoc.BeginPrint
        Dim kesipage
        ' A FromPage of 0 means no range was chosen, so the job covers page 1 through the page
        ' count.
        If PrintDoc.PrinterSettings.FromPage = 0 Then
            PrintDoc.PrinterSettings.FromPage = 1
            PrintDoc.PrinterSettings.ToPage = Pages.Count
        End If
        iPageNum = PrintDoc.PrinterSettings.FromPage

        ' Pages is fetched from the open document here so PrintPage can index it by iPageNum.
        Pages = OrgKESIFile.RootSection.Pages
        For i As Integer = 1 To iPageNum
            kesipage = Pages.Item(iPageNum)
        Next
    End Sub



    Private Sub PrintDoc_EndPrint(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles PrintDoc.EndPrint

        ' Resetting the range to 0 makes the next job fall back to the whole-document default in
        ' BeginPrint, unless a caller sets a range again as UpdatePage does.
        PrintDoc.PrinterSettings.FromPage = 0
        PrintDoc.PrinterSettings.ToPage = 0
        iPageNum = 0
    End Sub

    ''' <summary>
    ''' Renders page iPageNum onto the print graphics. The picture is scaled to the page bounds
    ''' through a colour matrix chosen from the print flags and image type, followed by an optional
    ''' watermark and then each visible highlight drawn as a sticky or text note. It asks for
    ''' another page while iPageNum is below ToPage, and a page without a picture gets only the "No
    ''' image on page" text.
    ''' </summary>
    Private Sub PrintDoc_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDoc.PrintPage

        Dim kesipage
        Dim pageImage As System.Drawing.Image

        ' Starts as the last page, so every early exit below ends the job.
        e.HasMorePages = False
        If e.Cancel = True Then
            Exit Sub
        End If

        kesipage = Pages.Item(iPageNum)


        If Not kesipage Is Nothing Then
            Dim streamkes As Microsoft.VisualStudio.OLE.Interop.IStream
            Dim kesistream As IStreamStream
            streamkes = kesipage.OCRStream.IStream
            Dim largeIntX As Microsoft.VisualStudio.OLE.Interop.LARGE_INTEGER
            largeIntX.QuadPart = 0
            ' Rewinds the COM stream to offset 0 (origin 0 seeks from the start) before reading.
            streamkes.Seek(largeIntX, 0, Nothing)
            kesistream = New IStreamStream
            kesistream.iStream = streamkes
            Dim kesbuffer(50000) As Byte
            Dim iLength As Integer

            iLength = kesistream.Read(kesbuffer, 0, 50000)

            kesistream.Close()
            ' COM references are released explicitly rather than left for garbage collection.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(streamkes)
            streamkes = Nothing
            System.Runtime.InteropServices.Marshal.ReleaseComObject(kesistream.iStream)
            kesistream.iStream = Nothing
            kesistream = Nothing
            Dim ColorImage As Boolean
            ColorImage = kesipage.ContainsColorJPEG

            Dim MonoImageIsBlack As Boolean
            MonoImageIsBlack = False

            Dim imageAttributes As New System.Drawing.Imaging.ImageAttributes

            ' When the page has a picture, a colour page decodes it from the colour info stream
            ' and a mono page has it copied out to a file and loaded from there.
            If kesipage.ContainsTextPicture Then

                Dim TextImageFileName As String
                TextImageFileName = ""
                If ColorImage Then
                    Dim colorstream As Microsoft.VisualStudio.OLE.Interop.IStream
                    Dim colorkesistream As IStreamStream
                    colorstream = kesipage.ColorInfoStream.IStream
                    Dim colorlargeIntX As Microsoft.VisualStudio.OLE.Interop.LARGE_INTEGER
                    colorlargeIntX.QuadPart = 0
                    colorstream.Seek(colorlargeIntX, 0, Nothing)
                    colorkesistream = New IStreamStream
                    colorkesistream.iStream = colorstream
                    Dim colorbuffer(13) As Byte

                    ' Reads and discards the first 12 bytes, so Bitmap.FromStream begins decoding
                    ' at offset 12 of the colour stream.
                    colorkesistream.Read(colorbuffer, 0, 12)

                    pageImage = Bitmap.FromStream(colorkesistream)

                    colorkesistream.Close()
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(colorstream)
                    colorstream = Nothing
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(colorkesistream.iStream)
                    colorkesistream.iStream = Nothing
                    colorkesistream = Nothing

                Else

                    If kesipage.ContainsTextPicture Then
                        ' A failure in CopyTextPictureFromPage is swallowed and leaves
                        ' TextImageFileName as "", which the length test below turns into skipping
                        ' the page.
                        On Error Resume Next
                        TextImageFileName = kesipage.CopyTextPictureFromPage
                        On Error GoTo 0
                        ' A non-zero length converts to True here.
                        If TextImageFileName.Length Then

                            pageImage = Bitmap.FromFile(TextImageFileName)

                            Dim Color1 As Color = Color.White
                            Dim Color2 As Color = Color.Black
                            ' Polarity is checked only for two-entry (1-bit) palettes; when
                            ' TIFFBlackIsZero reports True, MonoImageIsBlack routes the page to
                            ' the second group of matrices below.
                            If pageImage.Palette.Entries.Length = 2 Then
                                Color1 = pageImage.Palette.Entries(0)
                                Color2 = pageImage.Palette.Entries(1)
                                If OrgKESIFile.TIFFBlackIsZero(TextImageFileName, 1) Then
                                    'code monochrone wrong way round black is white
                                    MonoImageIsBlack = True
                                Else
                                    'Single Color Image
                                End If

                            End If

                        Else
                            ' Leaving here keeps HasMorePages False, so the job stops at this
                            ' page.
                            Exit Sub
                        End If
                    Else
                        e.Cancel = True
                        Exit Sub
                    End If
                End If
                ' For colour pages and mono pages of normal polarity, the result depends on the
                ' flags. Both flags set give a copy at 20% alpha, NoPrinting alone makes every
                ' channel and alpha 0 so only the watermark shows, and otherwise the picture is
                ' drawn unchanged.
                If ColorImage Or MonoImageIsBlack = False Then
                    If glb_NoPrinting Then
                        If glb_DravavikPrintFlag Then
                            ' Keeps RGB and scales alpha by 0.2, so a pixel of alpha 255 is drawn
                            ' with alpha 51.
                            Dim colorMatrix As New System.Drawing.Imaging.ColorMatrix(New Single()() _
                                    { _
                                     New Single() {1, 0, 0, 0, 0}, _
                                     New Single() {0, 1, 0, 0, 0}, _
                                     New Single() {0, 0, 1, 0, 0}, _
                                     New Single() {0, 0, 0, 0.2!, 0}, _
                                     New Single() {0, 0, 0, 0, 1} _
                                    })
                            imageAttributes.SetColorMatrix(colorMatrix, Imaging.ColorMatrixFlag.Default)
                        Else
                            ' Every row zeroes its channel, so each pixel ends with alpha 0 and
                            ' nothing of the picture appears.
                            Dim colorMatrix As New System.Drawing.Imaging.ColorMatrix(New Single()() _
                                    { _
                                     New Single() {0, 0, 0, 0, 0}, _
                                     New Single() {0, 0, 0, 0, 0}, _
                                     New Single() {0, 0, 0, 0, 0}, _
                                     New Single() {0, 0, 0, 0, 0}, _
                                     New Single() {0, 0, 0, 0, 1} _
                                    })
                            imageAttributes.SetColorMatrix(colorMatrix, Imaging.ColorMatrixFlag.Default)

                        End If
                    Else
                        Dim colorMatrix As New System.Drawing.Imaging.ColorMatrix(New Single()() _
                                    { _
                                     New Single() {1, 0, 0, 0, 0}, _
                                     New Single() {0, 1, 0, 0, 0}, _
                                     New Single() {0, 0, 1, 0, 0}, _
                                     New Single() {0, 0, 0, 1, 0}, _
                                     New Single() {0, 0, 0, 0, 1} _
                                    })
                        imageAttributes.SetColorMatrix(colorMatrix, Imaging.ColorMatrixFlag.Default)
                    End If

                Else
                    ' Mono pages of reversed polarity. The OS test passes only on Win32NT version
                    ' 6.1 or later: 6.1 passes, while 6.0 and 5.1 fail. Passing systems keep RGB
                    ' and add 1 to each channel, while the others scale each channel by -1 and add
                    ' 1, so a channel of 0 becomes 1 and 1 becomes 0.
                    If glb_NoPrinting Then
                        If glb_DravavikPrintFlag Then

                            If (System.Environment.OSVersion.Platform = PlatformID.Win32NT) And _
                          ((System.Environment.OSVersion.Version.Major > 6) Or _
                           ((System.Environment.OSVersion.Version.Major = 6) And _
                            (System.Environment.OSVersion.Version.Minor > 0))) Then

                                Dim colorMatrix As New System.Drawing.Imaging.ColorMatrix(New Single()() _
                                                { _
                                                 New Single() {1, 0, 0, 0, 0}, _
                                                 New Single() {0, 1, 0, 0, 0}, _
                                                 New Single() {0, 0, 1, 0, 0}, _
                                                 New Single() {0, 0, 0, 0.2!, 0}, _
                                                 New Single() {1, 1, 1, 0, 1} _
                                                })
                                imageAttributes.SetColorMatrix(colorMatrix, Imaging.ColorMatrixFlag.Default)
                            Else
                                Dim colorMatrix As New System.Drawing.Imaging.ColorMatrix(New Single()() _
                                                { _
                                                 New Single() {-1, 0, 0, 0, 0}, _
                                                 New Single() {0, -1, 0, 0, 0}, _
                                                 New Single() {0, 0, -1, 0, 0}, _
                                                 New Single() {0, 0, 0, 0.2!, 0}, _
                                                 New Single() {1, 1, 1, 0, 1} _
                                                })
                                imageAttributes.SetColorMatrix(colorMatrix, Imaging.ColorMatrixFlag.Default)

                            End If
                        Else
                            ' Zeroes RGB and alpha and then adds 1 to each colour channel, giving
                            ' white at alpha 0.
                            Dim colorMatrix As New System.Drawing.Imaging.ColorMatrix(New Single()() _
                                            { _
                                             New Single() {0, 0, 0, 0, 0}, _
                                             New Single() {0, 0, 0, 0, 0}, _
                                             New Single() {0, 0, 0, 0, 0}, _
                                             New Single() {0, 0, 0, 0, 0}, _
                                             New Single() {1, 1, 1, 0, 1} _
                                            })
                            imageAttributes.SetColorMatrix(colorMatrix, Imaging.ColorMatrixFlag.Default)

                        End If
                    Else
                        ' Same OS test as above but at full alpha: version 6.1 and later get the
                        ' identity matrix, and older systems get the inversion.
                        If (System.Environment.OSVersion.Platform = PlatformID.Win32NT) And _
                          ((System.Environment.OSVersion.Version.Major > 6) Or _
                           ((System.Environment.OSVersion.Version.Major = 6) And _
                            (System.Environment.OSVersion.Version.Minor > 0))) Then


                            Dim colorMatrix As New System.Drawing.Imaging.ColorMatrix(New Single()() _
                                            { _
                                             New Single() {1, 0, 0, 0, 0}, _
                                             New Single() {0, 1, 0, 0, 0}, _
                                             New Single() {0, 0, 1, 0, 0}, _
                                             New Single() {0, 0, 0, 1, 0}, _
                                             New Single() {0, 0, 0, 0, 1} _
                                            })
                            imageAttributes.SetColorMatrix(colorMatrix, Imaging.ColorMatrixFlag.Default)

                        Else
                            Dim colorMatrix As New System.Drawing.Imaging.ColorMatrix(New Single()() _
                                        { _
                                         New Single() {-1, 0, 0, 0, 0}, _
                                         New Single() {0, -1, 0, 0, 0}, _
                                         New Single() {0, 0, -1, 0, 0}, _
                                         New Single() {0, 0, 0, 1, 0}, _
                                         New Single() {1, 1, 1, 0, 1} _
                                        })
                            imageAttributes.SetColorMatrix(colorMatrix, Imaging.ColorMatrixFlag.Default)

                        End If
                    End If
                End If
                ' libgdiplus drops the alpha of the colour matrix for an image without an alpha channel
                Dim pictureImage As System.Drawing.Image = pageImage
                pageImage = New Bitmap(pictureImage)
                ' Disposing the image loaded by FromFile or FromStream after the copy also
                ' releases the picture file it keeps open.
                pictureImage.Dispose()
                ' Stretches the whole picture over PageBounds, so picture pixels map to page units
                ' by the same width and height ratios used for the highlights below.
                e.Graphics.DrawImage(pageImage, e.PageBounds, 0, 0, pageImage.Width, pageImage.Height, GraphicsUnit.Pixel, imageAttributes)

                Dim highlights = kesipage.Highlights

                Dim i1 As Integer
                Dim highlightCount As Integer
                Dim tag As String
                Dim invisible As String
                Dim kesihighlight
                Dim x1 As UInteger, y1 As UInteger
                ' The watermark is drawn only when printing is barred and the faded mode is off,
                ' which is the case where the picture itself was made transparent.
                If glb_NoPrinting And glb_DravavikPrintFlag = False Then


                    Dim noPrintingFont As System.Drawing.Font
                    noPrintingFont = New Font("Times New Roman", 12, FontStyle.Regular, GraphicsUnit.Point)
                    Dim printstring As String
                    printstring = "Print protected document. Print protected document. Print protected document. Print protected document. Print protected document. Print protected document."
                    e.Graphics.DrawString(printstring, noPrintingFont, Brushes.LightGray, 10, 10)
                    ' The second line is drawn 35 units above the bottom of the page bounds.
                    e.Graphics.DrawString(printstring, noPrintingFont, Brushes.LightGray, 10, e.PageBounds.Height - 35)
                    noPrintingFont.Dispose()


                End If

                highlightCount = highlights.Count
                ' The highlight collection is indexed from 1.
                For i1 = 1 To highlightCount
                    kesihighlight = highlights.Item(i1)
                    tag = kesihighlight.Tag

                    ' Highlights whose tag holds Invis=True, in any case, are skipped; a missing
                    ' Invis gives "" and the highlight is drawn.
                    invisible = GetPropValueFromTag(tag, "Invis")


                    If String.Compare(invisible, "True", True) <> 0 Then
                        Dim l1, l2 As Long, l3 As Long
                        Dim result As String
                        Dim ColorInt As Long
                        ' TopLeft packs a position in picture pixels, and each part is scaled to
                        ' page units. With x 1000, page width 850 and picture width 2550, x1 =
                        ' 1000*850/2550 = 333.33, which CUInt rounds to 333.
                        l1 = GetLoWord(kesihighlight.TopLeft)
                        x1 = CUInt((l1 * e.PageBounds.Width) / pageImage.Width)
                        l1 = GetHiWord(kesihighlight.TopLeft)
                        y1 = CUInt((l1 * e.PageBounds.Height) / pageImage.Height)

                        l2 = kesihighlight.HeightWidth
                        l3 = kesihighlight.HeightWidth2
                        ' A HeightWidth of 0 draws nothing, and any other value draws a note sized
                        ' by HeightWidth2.
                        If l2 Then
                            Dim x2 As UInteger, y2 As UInteger
                            l1 = GetLoWord(l3)
                            x2 = CUInt((l1 * e.PageBounds.Width) / pageImage.Width)
                            l1 = GetHiWord(l3)
                            y2 = CUInt((l1 * e.PageBounds.Height) / pageImage.Height)

                            ' x2 and y2 are the scaled width and height taken from HeightWidth2,
                            ' not a far corner, because this Rectangle constructor takes a
                            ' location followed by a size.
                            Dim rect As New System.Drawing.Rectangle(x1, y1, x2, y2)
                            ' In VB the literal &HFFFFFFFF is the Integer -1, so a HeightWidth of
                            ' -1 draws a text note and any other non-zero value draws a sticky
                            ' note.
                            If l2 <> &HFFFFFFFF Then
                                ' The style value follows the FontStyle bits: bold adds 1 and
                                ' italic adds 2, so both together give 3.
                                Dim noteFontStyle As Integer
                                noteFontStyle = 0
                                If glb_StickyNoteFontBold Then
                                    noteFontStyle = noteFontStyle + 1
                                End If
                                If glb_StickyNoteFontItalic Then
                                    noteFontStyle = noteFontStyle + 2
                                End If
                                Dim fnt As New Font(glb_StickyNoteFont, glb_StickyNoteFontSize, noteFontStyle, GraphicsUnit.Point)
                                ' A sticky note gets a gray outline and a filled background in the
                                ' note rectangle. Its text goes in a box starting 2 units further
                                ' left, wider by twice the font size and 100 units taller, drawn
                                ' with NoClip so it can run past the fill.
                                e.Graphics.DrawRectangle(Pens.Gray, rect)
                                e.Graphics.FillRectangle(glb_StickyNoteBackColor, rect)
                                Dim rectF1 As System.Drawing.Rectangle
                                rectF1 = New System.Drawing.Rectangle(x1 - 2, y1, x2 + glb_StickyNoteFontSize * 2, y2 + 100)

                                Dim drawFormat As New StringFormat
                                drawFormat.Trimming = StringTrimming.Character
                                drawFormat.Alignment = StringAlignment.Near
                                drawFormat.FormatFlags = StringFormatFlags.FitBlackBox Or StringFormatFlags.NoClip
                                result = kesihighlight.Description
                                ' Every CR is widened to CR LF, so DrawString breaks the line at
                                ' each one.
                                result = result.Replace(vbCr, vbCrLf)

                                e.Graphics.DrawString(result, fnt, glb_StickyNoteForeColor, rectF1, drawFormat)
                                fnt.Dispose()
                                drawFormat.Dispose()
                            Else
                                Dim noteFontStyle As Integer
                                noteFontStyle = 0
                                If glb_TextNoteFontBold Then
                                    noteFontStyle = noteFontStyle + 1
                                End If
                                If glb_TextNoteFontItalic Then
                                    noteFontStyle = noteFontStyle + 2
                                End If
                                Dim fnt As New Font(glb_TextNoteFont, glb_TextNoteFontSize, noteFontStyle, GraphicsUnit.Point)

                                Dim drawFormat As New StringFormat
                                drawFormat.Trimming = StringTrimming.Character
                                drawFormat.Alignment = StringAlignment.Near
                                drawFormat.FormatFlags = StringFormatFlags.FitBlackBox Or StringFormatFlags.NoClip
                                result = kesihighlight.Description
                                result = result.Replace(vbCr, vbCrLf)

                                ' A text note has no background and is drawn inside the scaled
                                ' rectangle in the text-note colour.
                                e.Graphics.DrawString(result, fnt, glb_TextNoteForeColor, rect, drawFormat)
                                fnt.Dispose()
                                drawFormat.Dispose()

                            End If
                            ColorInt = kesihighlight.TagType
                            l3 = kesihighlight.Color

                            l1 = kesihighlight.Start
                            l2 = kesihighlight.length
                            result = kesihighlight.Tag
                        End If
                    End If
                Next
                pageImage.Dispose()

            Else
                Dim noPrintingFont As System.Drawing.Font
                noPrintingFont = New Font("Times New Roman", 12, FontStyle.Regular, GraphicsUnit.Point)
                Dim printstring As String
                printstring = "No image on page. No image on page. No image on page. No image on page. No image on page. No image on page. No image on page. No image on page. "
                e.Graphics.DrawString(printstring, noPrintingFont, Brushes.LightGray, 10, 10)
                e.Graphics.DrawString(printstring, noPrintingFont, Brushes.LightGray, 10, e.PageBounds.Height - 35)
                noPrintingFont.Dispose()


            End If
            imageAttributes.Dispose()

            ' While iPageNum is below ToPage, another page is requested and the counter moves on.
            ' For example, a range of 2 to 4 prints pages 2, 3 and 4 and then stops.
            If iPageNum < PrintDoc.PrinterSettings.ToPage Then
                e.HasMorePages = True
                iPageNum += 1
            End If
        End If

    End Sub

    ' LowWord
    Public Function GetLoWord(ByVal l As Long) As UInteger

        ' Keeps the low 15 bits, so results run from 0 to 32767; for example, &H00030005 gives 5.
        GetLoWord = l And &H7FFF

    End Function

    ' HiWord
    Public Function GetHiWord(ByVal l As Long) As UInteger

        ' Takes bits 16 to 30, shifts them down by dividing by 65536 and then doubles them, so the
        ' result is always even; for example, &H00030005 gives 3*2 = 6.
        GetHiWord = ((l And &H7FFF0000) \ 2 ^ 16) * 2

    End Function

    ''' <summary>
    ''' Reads one property from a tag string of Name=Value pairs separated by semicolons, matching
    ''' the name without regard to case. It returns "" when the name is empty or not present.
    ''' </summary>
    Public Function GetPropValueFromTag(ByVal tag As String, ByVal PropName As String) As String


        On Error GoTo err_
        Dim iPos As Integer
        Dim EndOfProp As Integer
        GetPropValueFromTag = ""

        If PropName = "" Then
            Exit Function
        End If
        ' The leading semicolon lets the first pair match the same ";Name=" pattern as the others,
        ' and requiring the "=" stops a name such as StickyNoteFont from matching
        ' StickyNoteFontSize.
        tag = ";" & tag
        iPos = InStr(tag, ";" & PropName & "=", CompareMethod.Text)
        If iPos < 1 Then
            Exit Function
        End If
        ' Worked example: tag "Invis=True;Color=3" becomes ";Invis=True;Color=3", and ";Color=" is
        ' found at 12. The value starts at 12+5+2 = 19, and since no later ";" exists the end is
        ' set to 20, so Mid returns "3".
        iPos = iPos + Len(PropName) + 2
        EndOfProp = InStr(iPos, tag, ";", CompareMethod.Text)
        If EndOfProp < 1 Then EndOfProp = Len(tag) + 1
        GetPropValueFromTag = Mid(tag, iPos, EndOfProp - iPos)
        Exit Function

' Any error resumes at the next line, so the result is whatever was assigned before the failure,
' which is "" at worst.
err_:
        Resume Next
    End Function

    ''' <summary>
    ''' Every page uses the orientation decided once in Tim_Tick.
    ''' </summary>
    Private Sub PrintDoc_QueryPageSettings(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.QueryPageSettingsEventArgs) Handles PrintDoc.QueryPageSettings
        e.PageSettings.Landscape = glb_Landscape
    End Sub

    ''' <summary>
    ''' PageUp and PageDown step the page box by one. The TextChanged handler flags the change so
    ''' UpdatePage rebuilds the preview, clamping the number to the valid range.
    ''' </summary>
    Private Sub KesiPrint_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.PageUp Then
            TextBoxPageNum.Text = Convert.ToInt32(TextBoxPageNum.Text) - 1
            UpdatePage()
        Else
            If e.KeyCode = Keys.PageDown Then
                TextBoxPageNum.Text = Convert.ToInt32(TextBoxPageNum.Text) + 1
                UpdatePage()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Puts Print at the top left and Previous and Next at the bottom, 50 pixels either side of the
    ''' centre. The page label starts at the centre, with the page box directly to its left at the
    ''' label's width.
    ''' </summary>
    Private Sub KesiPrint_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        ButtonPrint.Left = 5
        ButtonPrint.Top = 5
        ButtonNext.Left = Me.ClientRectangle.Width / 2 + 50
        ButtonNext.Top = Me.ClientRectangle.Height - ButtonNext.Height
        ButtonPrevious.Left = Me.ClientRectangle.Width / 2 - 50 - ButtonPrevious.Width
        ButtonPrevious.Top = Me.ClientRectangle.Height - ButtonPrevious.Height

        LblCurrPage.Top = Me.ClientRectangle.Height - LblCurrPage.Height
        LblCurrPage.Left = Me.ClientRectangle.Width / 2
        TextBoxPageNum.Top = Me.ClientRectangle.Height - TextBoxPageNum.Height + 1
        TextBoxPageNum.Left = LblCurrPage.Left - LblCurrPage.Width
        TextBoxPageNum.Width = LblCurrPage.Width

    End Sub

    Private Sub KesiPrint_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd

    End Sub

    ''' <summary>
    ''' The edit sets glb_Changed through TextChanged, so UpdatePage clamps the new number and
    ''' rebuilds the preview.
    ''' </summary>
    Private Sub ButtonPrevious_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonPrevious.Click
        TextBoxPageNum.Text = Convert.ToInt32(TextBoxPageNum.Text) - 1
        UpdatePage()
    End Sub

    Private Sub ButtonNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonNext.Click
        TextBoxPageNum.Text = Convert.ToInt32(TextBoxPageNum.Text) + 1
        UpdatePage()
    End Sub


    ''' <summary>
    ''' Opening the file on a 50 ms timer lets the form appear before any dialog or message box from
    ''' Tim_Tick.
    ''' </summary>
    Private Sub KesiPrint_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Print-KES (v5.0)"
        Tim.Interval = 50
        Tim.Start()
    End Sub

    ''' <summary>
    ''' Enter applies the typed page number, and leaving the box does the same through LostFocus.
    ''' </summary>
    Private Sub TextBoxPageNum_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBoxPageNum.KeyUp
        If e.KeyCode = Keys.Enter Then
            UpdatePage()

        End If
    End Sub

    ''' <summary>
    ''' Shows the page typed in the page box, clamped to between 1 and the total parsed from the
    ''' label text "/ N"; non-numeric input falls back to 1. The preview control is replaced rather
    ''' than reused so it renders afresh with FromPage and ToPage set to that single page.
    ''' </summary>
    Sub UpdatePage()
        If glb_Changed = False Then
            Exit Sub
        End If
        Dim pagenumInDoc As String
        If IsNumeric(TextBoxPageNum.Text) Then
            ' Trimming the "/" and the space turns a label of "/ 12" into "12".
            pagenumInDoc = LblCurrPage.Text.TrimStart(New [Char]() {"/"c})
            pagenumInDoc = pagenumInDoc.TrimStart(New [Char]() {" "c})
            ' For example, with a total of 12, typing 15 gives 12 and typing 0 gives 1.
            If Convert.ToInt32(TextBoxPageNum.Text) > Convert.ToInt32(pagenumInDoc) Then
                TextBoxPageNum.Text = pagenumInDoc
            Else
                If Convert.ToInt32(TextBoxPageNum.Text) < 1 Then
                    TextBoxPageNum.Text = "1"
                End If
            End If
        Else
            TextBoxPageNum.Text = "1"
        End If

        ' The old control is removed and disposed before the field is replaced, so the form holds
        ' only one preview.
        Me.Controls.Remove(PrintPreviewControl1)
        PrintPreviewControl1.Dispose()
        PrintPreviewControl1 = New PrintPreviewControl
        PrintPreviewControl1.Name = "PrintPreviewControl1"
        PrintPreviewControl1.Dock = DockStyle.Fill

        ' The one-page range makes BeginPrint start at this page and PrintPage stop after it.
        PrintDoc.PrinterSettings.FromPage = Convert.ToInt32(TextBoxPageNum.Text)
        PrintDoc.PrinterSettings.ToPage = Convert.ToInt32(TextBoxPageNum.Text)

        PrintDoc.PrintController = New System.Drawing.Printing.StandardPrintController
        PrintPreviewControl1.Document = Nothing
        PrintPreviewControl1.Document = PrintDoc

        PrintPreviewControl1.AutoZoom = True
        PrintPreviewControl1.UseAntiAlias = False
        Me.Controls.Add(PrintPreviewControl1)
        ' Cleared last because setting the page box text above raises TextChanged, which sets the
        ' flag again.
        glb_Changed = False
    End Sub

    Private Sub TextBoxPageNum_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxPageNum.LostFocus
        UpdatePage()
    End Sub

    Private Sub TextBoxPageNum_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxPageNum.TextChanged
        glb_Changed = True
    End Sub

    ''' <summary>
    ''' Cancel starts as True, so closing the dialog without OK aborts the open. A requestCount
    ''' above 1 means an earlier password failed, so the prompt asks the user to try again.
    ''' </summary>
    Private Sub PageManager_RequestPassword(ByVal sender As Object, ByVal e As AxFILESYSTEMLib._DPageManagerEvents_RequestPasswordEvent) Handles PageManager.RequestPassword
        Dim passwordFrm As New Password
        glb_PassWord = ""
        e.cancel = True
        If e.requestCount > 1 Then
            passwordFrm.LblPass.Text = "Incorrect password. Please try again."
        End If
        If passwordFrm.ShowDialog = DialogResult.OK Then
            e.cancel = False
            e.password = passwordFrm.TxtPass.Text
        End If
    End Sub

    ''' <summary>
    ''' Creates each missing folder along a path, and a path not ending in ".kes" gets a trailing
    ''' backslash so its last segment counts as a folder. For "C:\App\temp\file.kes" the prefixes
    ''' "C:", "C:\App" and "C:\App\temp" are checked and created as needed, but the file itself is
    ''' not.
    ''' </summary>
    Private Sub CreateFolderPath(ByVal FileName As String)
        Dim i As Integer
        Dim MyDir As System.IO.DirectoryInfo
        If FileName.EndsWith(".kes") = False Then
            If FileName.EndsWith("\") = False Then
                FileName = FileName & "\"
            End If
        End If
        i = FileName.IndexOf("\", 0)
        ' IndexOf returns -1 after the last backslash, which ends the loop; a path starting with
        ' "\" gives 0 and creates nothing.
        Do While i > 0
            MyDir = New System.IO.DirectoryInfo(Strings.Left(FileName, i))
            If MyDir.Exists = False Then
                MyDir.Create()
            End If
            i = FileName.IndexOf("\", i + 1)
        Loop

    End Sub


    ''' <summary>
    ''' The document is closed before its temp copy is deleted. File.Delete raises no error when the
    ''' copy does not exist.
    ''' </summary>
    Private Sub KesiPrint_FormClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FormClosed
        If Not OrgKESIFile Is Nothing Then
            OrgKESIFile.Close()
            OrgKESIFile = Nothing
        End If

        Dim sTemp As String
        sTemp = Application.StartupPath
        sTemp = sTemp.TrimEnd("\"c)
        sTemp = sTemp & "\temp\file.kes"
        System.IO.File.Delete(sTemp)
    End Sub

    ''' <summary>
    ''' Runs once, because the timer is stopped first. It opens the document, applies the tag lock
    ''' rules, loads the styling and print flags, picks the orientation and then sets up the preview
    ''' on page 1.
    ''' </summary>
    Private Sub Tim_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tim.Tick


        Dim OpeningSuccessful As Boolean

        Dim startUpDir As String
        Dim kesisection
        Dim kesipages
        Dim kesipage

        Tim.Stop()

        ' args(0) is the program path, so exactly two entries means one file argument. Anything
        ' else falls back to the open dialog, and cancelling the dialog exits.
        Dim args As String() = Environment.GetCommandLineArgs()


        If (args.Length = 2) Then
            glb_FileName = args(1)
        Else
            OpenFileDlg.Multiselect = False
            OpenFileDlg.Filter = "All supported filetypes|*.kes;*.sek|KES files (*.kes)|*.kes|Secure KES files (*.sek)|*.SEK"
            OpenFileDlg.FileName = ""
            If OpenFileDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                glb_FileName = OpenFileDlg.FileName
            Else

                Application.Exit()

                Exit Sub


            End If
        End If
        Dim pathParts As String()

        ' The path is split on the directory separator so its last part can serve as the file name
        ' in the title and document name.
        pathParts = Split(glb_FileName, System.IO.Path.DirectorySeparatorChar)

        OpeningSuccessful = False
        startUpDir = Application.StartupPath
        startUpDir = startUpDir.TrimEnd("\"c)
        ' A fixed temp path under the program folder holds both the output of the protected-file
        ' conversion and the fallback copy; FormClosed deletes it.
        Dim okesfile As String = startUpDir + "\temp\file.kes"


        CreateFolderPath(okesfile)

        Dim sekfilename As String
        ' The last three characters decide the route and are compared in lower case, so "x.SEK"
        ' also counts as protected.
        If glb_FileName.Substring(glb_FileName.Length - 3, 3).ToLower = "sek" Then
            sekfilename = okesfile
            ' Both paths go to the native call as null-terminated UTF-8 bytes. Only a return of 1
            ' counts as success, after which the temp .kes is opened instead.
            If OpenProtectedKES(System.Text.Encoding.UTF8.GetBytes(glb_FileName & vbNullChar), System.Text.Encoding.UTF8.GetBytes(sekfilename & vbNullChar), Me.Handle) = &H1 Then
                glb_FileName = sekfilename
                OpeningSuccessful = True
            Else
                MsgBox("Unable to open the sek file.", MsgBoxStyle.Critical, "Print KES")
                Application.Exit()
                Exit Sub
            End If
        End If

        TempKESI = PageManager.OpenFile(glb_FileName, False, "")

        ' If opening in place fails, a non-protected file is copied over the temp path, made
        ' writable and opened again from there. For a protected file the temp copy already exists
        ' and is only made writable.
        If TempKESI Is Nothing Then
            If OpeningSuccessful = False Then
                System.IO.File.Copy(glb_FileName, okesfile, True)

            End If
            Dim fi As System.IO.FileInfo
            fi = My.Computer.FileSystem.GetFileInfo(okesfile)
            fi.IsReadOnly = False
            glb_FileName = okesfile
            TempKESI = PageManager.OpenFile(glb_FileName, False, "")
        End If
        If TempKESI Is Nothing Then
            MsgBox("Unable to open the kes file.", MsgBoxStyle.Critical, "Print KES")
            Application.Exit()
            Exit Sub
        Else
            glb_StickyNoteFont = "Times New Roman"
            glb_StickyNoteFontSize = 12
            glb_StickyNoteFontBold = True
            glb_StickyNoteFontItalic = False
            glb_TextNoteFont = "Times New Roman"
            glb_TextNoteFontSize = 12
            glb_TextNoteFontBold = True
            glb_TextNoteFontItalic = False
            Dim s As String
            Dim passwordString As String
            Dim i As Long
            s = TempKESI.Tag
            ' Files opened in place, not through the .sek route, are refused when LockOut holds
            ' any value other than empty, "0" or "1".
            If OpeningSuccessful = False Then
                passwordString = GetPropValueFromTag(s, "LockOut")
                If passwordString.Length And _
                    (Not passwordString = "0") And _
                    (Not passwordString = "1") Then
                    MsgBox("Unable to open locked KES Document")
                    Application.Exit()
                End If
                passwordString = ""
            End If
            i = 0
            Dim copyProtection As String
            ' When CopyProtectionLight is set, LockOut and CountTag must both be present. CountTag
            ' must equal the sum of each CopyProtectionLight character code XORed with the first
            ' LockOut character code. For example, "AB" with a LockOut of "1" gives (65 Xor 49) +
            ' (66 Xor 49) = 112 + 115 = 227, so CountTag must be "227".
            copyProtection = GetPropValueFromTag(s, "CopyProtectionLight")
            If (copyProtection.Length > 0) Then
                Dim passwordStr2, Tag3 As String
                Dim iLen, iCtr As Integer
                passwordStr2 = GetPropValueFromTag(s, "LockOut")
                Tag3 = GetPropValueFromTag(s, "CountTag")
                If (passwordStr2.Length = 0) Or (Tag3.Length = 0) Then
                    MsgBox("Unable to open Protected KES Document")
                    Application.Exit()
                    Exit Sub
                End If
                iLen = copyProtection.Length
                For iCtr = 0 To iLen - 1
                    i = i + (Asc(copyProtection(iCtr)) Xor Asc(passwordStr2(0)))
                Next
                If i.ToString <> Tag3 Then
                    MsgBox("Unable to open Protected KES Document")
                    Application.Exit()
                End If
            End If

            ' Each style property replaces its default only when present. Sizes go through
            ' Convert.ToInt16, and booleans become True only for "True" in any case.
            passwordString = GetPropValueFromTag(s, "StickyNoteFont")
            If passwordString.Length > 0 Then
                glb_StickyNoteFont = passwordString
            End If
            passwordString = ""
            passwordString = GetPropValueFromTag(s, "StickyNoteFontSize")
            If passwordString.Length > 0 Then
                glb_StickyNoteFontSize = Convert.ToInt16(passwordString)
            End If
            passwordString = ""
            passwordString = GetPropValueFromTag(s, "StickyNoteFontBold")
            If passwordString.Length > 0 Then
                If String.Compare(passwordString, "True", True) = 0 Then
                    glb_StickyNoteFontBold = True
                Else
                    glb_StickyNoteFontBold = False
                End If
            End If
            passwordString = ""
            passwordString = GetPropValueFromTag(s, "StickyNoteFontItalic")
            If passwordString.Length > 0 Then
                If String.Compare(passwordString, "True", True) = 0 Then
                    glb_StickyNoteFontItalic = True
                Else
                    glb_StickyNoteFontItalic = False
                End If
            End If

            passwordString = ""
            passwordString = GetPropValueFromTag(s, "StickyNoteForeColor")
            If passwordString.Length > 0 Then
                ' Colour properties hold palette indices, which GetColor turns into brushes.
                glb_StickyNoteForeColor = GetColor(passwordString)
            End If
            Dim t1 As String = GetPropValueFromTag(s, "StickyNoteBackColor")
            If t1.Length > 0 Then
                glb_StickyNoteBackColor = GetColor(t1)
            End If

            ' The FontNoteForeColor property sets the colour used for text notes.
            t1 = GetPropValueFromTag(s, "FontNoteForeColor")
            If t1.Length > 0 Then
                glb_TextNoteForeColor = GetColor(t1)
            End If
            t1 = GetPropValueFromTag(s, "TextNoteFont")
            If t1.Length > 0 Then
                glb_TextNoteFont = t1
            End If
            t1 = ""
            t1 = GetPropValueFromTag(s, "TextNoteFontSize")
            If t1.Length > 0 Then
                glb_TextNoteFontSize = Convert.ToInt16(t1)
            End If
            t1 = ""
            t1 = GetPropValueFromTag(s, "TextNoteFontBold")
            If t1.Length > 0 Then
                If String.Compare(t1, "True", True) = 0 Then
                    glb_TextNoteFontBold = True
                Else
                    glb_TextNoteFontBold = False
                End If
            End If
            t1 = ""
            t1 = GetPropValueFromTag(s, "TextNoteFontItalic")
            If t1.Length > 0 Then
                If String.Compare(t1, "True", True) = 0 Then
                    glb_TextNoteFontItalic = True
                Else
                    glb_TextNoteFontItalic = False
                End If
            End If

            t1 = ""
            ' An absent NoPrinting or DRAVAVIK_PrintLight means False, unlike the fields' initial
            ' values.
            t1 = GetPropValueFromTag(s, "NoPrinting")
            If t1.Length > 0 Then
                If String.Compare(t1, "True", True) = 0 Then
                    glb_NoPrinting = True
                Else
                    glb_NoPrinting = False
                End If
            Else
                glb_NoPrinting = False
            End If
            t1 = ""
            t1 = GetPropValueFromTag(s, "DRAVAVIK_PrintLight")
            If t1.Length > 0 Then
                If String.Compare(t1, "True", True) = 0 Then
                    glb_DravavikPrintFlag = True
                Else
                    glb_DravavikPrintFlag = False
                End If
            Else
                glb_DravavikPrintFlag = False
            End If
            t1 = ""
            ' Orientation comes from one page's picture: item Count-1, or item 1 if that item is
            ' Nothing. A picture wider than it is tall makes every page landscape.
            kesisection = TempKESI.RootSection
            kesipages = kesisection.Pages
            Dim pagenumInDoc As Integer
            pagenumInDoc = kesipages.Count
            glb_Landscape = False
            kesipage = kesipages.Item(kesipages.Count - 1)
            If kesipage Is Nothing Then
                kesipage = kesipages.Item(1)
            End If
            If Not kesipage Is Nothing AndAlso kesipage.ContainsTextPicture Then
                Dim TextImageFileName As String
                ' An error while copying or loading the picture jumps to err_ and leaves the
                ' orientation as portrait.
                On Error GoTo err_
                TextImageFileName = kesipage.CopyTextPictureFromPage
                Dim pageImage As System.Drawing.Image
                pageImage = Bitmap.FromFile(TextImageFileName)
                If pageImage.Width > pageImage.Height Then
                    glb_Landscape = True
                End If
                pageImage.Dispose()
err_:
            End If
            ' Only at this point does the document read by the print handlers become the newly
            ' opened one.
            OrgKESIFile = TempKESI
            PrintPreviewControl1.Name = "PrintPreviewControl1"

            PrintPreviewControl1.Dock = DockStyle.Fill
            ' The preview first renders page 1 only.
            PrintDoc.PrinterSettings.FromPage = 1
            PrintDoc.PrinterSettings.ToPage = 1
            PrintDoc.PrintController = New System.Drawing.Printing.StandardPrintController
            PrintPreviewControl1.Document = PrintDoc
            PrintPreviewControl1.AutoZoom = True
            PrintPreviewControl1.Document.DocumentName = pathParts(pathParts.Length - 1)
            Me.Text = "Print-KES (v5.0) - [" & pathParts(pathParts.Length - 1) & "]"
            PrintPreviewControl1.UseAntiAlias = False

            ButtonPrevious.TabIndex = 2
            ButtonPrint.TabIndex = 1
            TextBoxPageNum.TabIndex = 3
            ButtonNext.TabIndex = 4


            Me.Controls.Add(PrintPreviewControl1)
            ' UpdatePage parses this "/ N" label text to get the page count.
            LblCurrPage.Text = "/ " + pagenumInDoc.ToString
            TextBoxPageNum.Text = "1"
            TextBoxPageNum.Top = Me.ClientRectangle.Height - TextBoxPageNum.Height + 1
            TextBoxPageNum.Left = LblCurrPage.Left - LblCurrPage.Width
            TextBoxPageNum.Width = LblCurrPage.Width
            ' Setting the page box text raised TextChanged, so the flag is cleared here to avoid a
            ' needless rebuild.
            glb_Changed = False
        End If
    End Sub
End Class
