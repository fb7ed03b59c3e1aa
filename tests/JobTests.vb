Imports System.Drawing.Imaging
Imports System.Threading

' The jobs of PrintKes, each done as a user does it: the program is started with mono on the X display.
Public Class JobTests

    ''' <summary>
    ''' Compares only red, green and blue, so the alpha of a screenshot pixel is ignored. A channel
    ''' that is one step off, as JPEG compression or smoothing can cause, does not match.
    ''' </summary>
    Private Shared Function Exact(ByVal colour As Color) As Func(Of Color, Boolean)
        Return Function(p) p.R = colour.R And p.G = colour.G And p.B = colour.B
    End Function

    ' Which of the page pictures red, blue and lime the preview shows.
    Private Shared Function Showing(ByVal desk As Desk) As String
        Dim screen As Shot = desk.Screen()
        ' A colour counts only above 1000 exact pixels, so a few stray pixels elsewhere on the
        ' screen are ignored. Names come out in the order red, blue, lime, so two pictures shown
        ' at once give "Red,Blue".
        Dim shown = {Color.Red, Color.Blue, Color.Lime}.Where(Function(c) screen.Count(Exact(c)) > 1000).Select(Function(c) c.Name)
        Return String.Join(",", shown)
    End Function

    <Fact>
    Public Sub OpensTheFileNamedOnTheCommandLine()
        Using desk As New Desk
            desk.Start(desk.Document("doc.kes", "", Desk.Page(Color.Red), Desk.Page(Color.Blue)))
            desk.MainWindow("doc.kes")
            ' xwininfo prints each window's name in quotes. This asserts that a window named
            ' exactly / 2 exists, which is the page count for this two-page document.
            Assert.Contains("""/ 2""", Desk.Run("xwininfo", "-root -tree"))
            Assert.Equal("Red", Showing(desk))
        End Using
    End Sub

    <Fact>
    Public Sub AsksForTheFileWhenNoneIsNamed()
        Using desk As New Desk
            Dim file As String = desk.Document("chosen.kes", "", Desk.Page(Color.Red))
            desk.Start()
            Dim dialog As String = desk.Window("^Open$")
            Assert.Contains("""All supported filetypes""", Desk.Run("xwininfo", "-root -tree"))
            desk.Type(dialog, file)
            desk.Keys(dialog, "Return")
            desk.MainWindow("chosen.kes")
            Assert.Equal("Red", Showing(desk))
        End Using
    End Sub

    <Fact>
    Public Sub CancelOnTheOpenDialogEndsTheProgram()
        Using desk As New Desk
            desk.Start()
            desk.Keys(desk.Window("^Open$"), "Escape")
            Assert.True(desk.Ended())
        End Using
    End Sub

    <Fact>
    Public Sub StepsThroughThePagesWithinTheirNumbers()
        Using desk As New Desk
            desk.Start(desk.Document("doc.kes", "", Desk.Page(Color.Red), Desk.Page(Color.Blue), Desk.Page(Color.Lime)))
            Dim main As String = desk.MainWindow("doc.kes")
            ' Keys reach the window once the box is clicked into: under Xvfb the preview's status dialog takes the focus.
            Dim label As Point = Desk.ScreenPlace("/ 3")
            Dim inBox = Sub(keys As String)
                            ' ScreenPlace gives the label's top-left corner on the screen. Moving
                            ' 8 pixels left and 8 pixels down lands in the page box just before
                            ' the label.
                            desk.ClickAt(label.X - 8, label.Y + 8)
                            desk.Keys(main, keys)
                        End Sub
            desk.Click(">>")
            Assert.Equal("Blue", Showing(desk))
            inBox("Next")
            Assert.Equal("Lime", Showing(desk))
            ' Pressing Next on the last page must stay on that page, so Lime is expected again.
            inBox("Next")
            Assert.Equal("Lime", Showing(desk))
            inBox("Prior")
            Assert.Equal("Blue", Showing(desk))
            desk.Click("<<")
            Assert.Equal("Red", Showing(desk))
            ' After <<, the box holds 1. End and BackSpace clear it, and 9 is beyond the three
            ' pages, yet the last page must be shown.
            inBox("End BackSpace 9 Return")
            Assert.Equal("Lime", Showing(desk))
            ' Text that is not a number, confirmed by leaving the box with Tab, must bring back
            ' the first page.
            inBox("End BackSpace x Tab")
            Assert.Equal("Red", Showing(desk))
        End Using
    End Sub

    ' Grey text along the top of the white page: "No image on page." or "Print protected document."
    Private Shared Function GreyLineOnTop(ByVal screen As Shot) As Boolean
        ' The bounding box of pure white is taken as the page. Only its top twentieth is searched,
        ' for example 27 rows of a page 550 pixels tall. Any grey or black pixel there counts.
        Dim page As Rectangle = screen.Box(Exact(Color.White))
        Return screen.Count(Function(p) p.R = p.G And p.G = p.B And p.R < 250, New Rectangle(page.Left, page.Top, page.Width, page.Height \ 20)) > 0
    End Function

    <Fact>
    Public Sub DrawsNotesColourPagesAndPagesWithoutPicture()
        Using desk As New Desk
            ' The third note has the tag Invis=True. The check at 700/1100 below expects its area
            ' to stay cyan.
            Dim notes As String = Desk.Note(100, 100, 300, 200, 1, "Sticky note") & Desk.Note(500, 100, 300, 200, -1, "Text note") &
                Desk.Note(100, 600, 300, 200, 1, "Hidden", "Invis=True")
            ' New Byte(11) is 12 zero bytes, filling the 12-byte header that comes before the
            ' JPEG.
            Dim colour As String = "<ColorInfo>" & Convert.ToBase64String(New Byte(11) {}.Concat(Desk.Picture(Color.Magenta, 400, 300, ImageFormat.Jpeg)).ToArray()) & "</ColorInfo>"
            desk.Start(desk.Document("doc.kes", "", Desk.Page(Color.Cyan, notes), Desk.Page(Color.Cyan, colour), "<Page/>"))
            desk.MainWindow("doc.kes")
            Dim screen As Shot = desk.Screen()
            Dim page As Rectangle = screen.Box(Exact(Color.Cyan))
            ' The point 250,200 is the centre of the first note, which spans 100 to 400 across and
            ' 100 to 300 down on the 850 by 1100 picture. That point must be yellow.
            Assert.Equal(Color.Yellow.ToArgb(), screen.Within(page, 250 / 850, 200 / 1100).ToArgb())
            Assert.Equal(Color.Cyan.ToArgb(), screen.Within(page, 250 / 850, 700 / 1100).ToArgb())
            Assert.True(screen.Count(Function(p) p.B > 200 And p.G < 100 And p.R < 100, TextNote(page)) > 0, "text note in blue")
            desk.Click(">>")
            screen = desk.Screen()
            ' The bounds are loose because JPEG shifts the magenta slightly. No cyan may remain,
            ' which shows the colour JPEG is drawn in place of the text picture.
            Assert.True(screen.Count(Function(p) p.R > 230 And p.G < 30 And p.B > 230) > 1000, "the colour page's JPEG")
            Assert.Equal(0, screen.Count(Exact(Color.Cyan)))
            desk.Click(">>")
            Assert.True(GreyLineOnTop(desk.Screen()), "No image on page.")
        End Using
    End Sub

    Private Shared Function TextNote(ByVal page As Rectangle) As Rectangle
        ' Scales the text note (at 500,100, size 300 by 200, on the 850 by 1100 picture) to the
        ' page's box on the screen. For a 425 by 550 box, this gives an offset of 250,50 from the
        ' corner and a size of 150 by 100.
        Return New Rectangle(page.Left + page.Width * 500 \ 850, page.Top + page.Height * 100 \ 1100, page.Width * 300 \ 850, page.Height * 200 \ 1100)
    End Function

    <Fact>
    Public Sub TakesTheSettingsFromTheTag()
        Using desk As New Desk
            Dim notes As String = Desk.Note(100, 100, 300, 200, 1, "Sticky note") & Desk.Note(500, 100, 300, 200, -1, "Text note")
            desk.Start(desk.Document("colours.kes", "Tag=""StickyNoteBackColor=12;FontNoteForeColor=2;TextNoteFontSize=30""", Desk.Page(Color.Cyan, notes)))
            desk.MainWindow("colours.kes")
            Dim screen As Shot = desk.Screen()
            Dim page As Rectangle = screen.Box(Exact(Color.Cyan))
            ' The test expects the sticky note to be red with setting 12, and the text note to be
            ' mid green (G from 90 to 160) with setting 2.
            Assert.Equal(Color.Red.ToArgb(), screen.Within(page, 250 / 850, 200 / 1100).ToArgb())
            Assert.True(screen.Count(Function(p) p.G > 90 And p.G < 160 And p.R < 60 And p.B < 60, TextNote(page)) > 0, "text note in green")
        End Using
        For Each light As Boolean In {False, True}
            Using desk As New Desk
                desk.Start(desk.Document("protected.kes", "Tag=""NoPrinting=True;DRAVAVIK_PrintLight=" & light & """", Desk.Page(Color.Cyan)))
                desk.MainWindow("protected.kes")
                Dim screen As Shot = desk.Screen()
                Assert.Equal(0, screen.Count(Exact(Color.Cyan)))
                ' With NoPrinting set, cyan never appears. With print light, many pixels are pale
                ' cyan (G and B at 255, R from 150 to 240). Without it, the grey notice line
                ' appears instead.
                Assert.Equal(light, screen.Count(Function(p) p.R > 150 And p.R < 240 And p.G = 255 And p.B = 255) > 1000)
                Assert.Equal(Not light, GreyLineOnTop(screen))
            End Using
        Next
    End Sub
End Class
