Imports System.Threading

' Opening documents that are locked, protected, password-protected, read-only or secure, printing and resizing.
Public Class OpeningTests

    ''' <summary>
    ''' Builds a one-page document with the given attributes, starts the program on it and returns
    ''' the text that Farewell reports for "PrintKes"; the Using block disposes the desk even if
    ''' Start or Farewell throws.
    ''' </summary>
    Private Shared Function Refusal(ByVal attributes As String) As String
        Using desk As New Desk
            desk.Start(desk.Document("doc.kes", attributes, "<Page/>"))
            Return desk.Farewell("PrintKes")
        End Using
    End Function

    <Fact>
    Public Sub RefusesLockedAndProtectedDocuments()
        ' Each Refusal call starts a fresh program, so the three cases run independently of one
        ' another.
        Assert.Contains("Unable to open locked KES Document", Refusal("Tag=""LockOut=5"""))
        ' LockOut=1 with a CountTag that does not fit CopyProtectionLight is refused, while the
        ' counted document below differs only in CountTag and opens.
        Assert.Contains("Unable to open Protected KES Document", Refusal("Tag=""CopyProtectionLight=abc;LockOut=1;CountTag=5"""))
        ' Leaving CountTag out altogether is refused in the same way as a wrong count.
        Assert.Contains("Unable to open Protected KES Document", Refusal("Tag=""CopyProtectionLight=abc;LockOut=1"""))
        Using desk As New Desk
            ' 245 = (a Xor 1) + (b Xor 1) + (c Xor 1), by their character codes
            desk.Start(desk.Document("counted.kes", "Tag=""CopyProtectionLight=abc;LockOut=1;CountTag=245""", "<Page/>"))
            ' Reaching the main window is the whole assertion: the matching count lets the
            ' protected document open.
            desk.MainWindow("counted.kes")
        End Using
    End Sub

    <Fact>
    Public Sub AsksForThePasswordUntilItIsRight()
        Using desk As New Desk
            desk.Start(desk.Document("secret.kes", "Password=""secret""", Desk.Page(Color.Red)))
            ' The anchored pattern matches only a window titled exactly Password, not one whose
            ' title merely contains the word.
            Dim dialog As String = desk.Window("^Password$")
            desk.Type(dialog, "wrong")
            desk.Keys(dialog, "Return")
            ' The window is looked up again after the wrong entry, so the later typing goes to the
            ' dialog found at that point.
            dialog = desk.Window("^Password$")
            ' xwininfo -root -tree lists every window with its name in quotes, so the quoted text
            ' shows the message is a window of its own.
            Assert.Contains("""Incorrect password. Please try again.""", Desk.Run("xwininfo", "-root -tree"))
            desk.Type(dialog, "secret")
            desk.Keys(dialog, "Return")
            desk.MainWindow("secret.kes")
        End Using
    End Sub

    <Fact>
    Public Sub CancelOnThePasswordEndsTheProgram()
        Using desk As New Desk
            desk.Start(desk.Document("secret.kes", "Password=""secret""", "<Page/>"))
            ' asked once for the file, once more for its copy in temp\file.kes
            desk.Keys(desk.Window("^Password$"), "Escape")
            desk.Keys(desk.Window("^Password$"), "Escape")
            Assert.Contains("Unable to open the kes file.", desk.Farewell("Print KES"))
        End Using
    End Sub

    <Fact>
    Public Sub OpensAReadOnlyFileThroughItsCopy()
        ' The copy is cleared up front so that the later Exists check can only pass if this run
        ' created it; the read-only flag is dropped first so a read-only leftover can still be
        ' deleted.
        Dim copy As New FileInfo(Path.Combine(Desk.ProgramFolder, "temp", "file.kes"))
        If copy.Exists Then
            copy.IsReadOnly = False
            copy.Delete()
        End If
        Using desk As New Desk
            Dim file As New FileInfo(desk.Document("readonly.kes", "", Desk.Page(Color.Red)))
            file.IsReadOnly = True
            desk.Start(file.FullName)
            desk.MainWindow("readonly.kes")
            copy.Refresh()
            ' The copy must exist and be writable even though the source file was marked
            ' read-only.
            Assert.True(copy.Exists And Not copy.IsReadOnly)
        End Using
        Using desk As New Desk
            Dim broken As String = Path.Combine(desk.Folder, "broken.kes")
            ' Plain text with the .kes extension takes the same failure path as a document whose
            ' password is cancelled.
            File.WriteAllText(broken, "not a KES document")
            desk.Start(broken)
            Assert.Contains("Unable to open the kes file.", desk.Farewell("Print KES"))
        End Using
    End Sub

    <Fact>
    Public Sub RefusesSecureFilesThroughTheProtectionLibrary()
        Using desk As New Desk
            desk.Start(desk.Document("doc.sek", "", Desk.Page(Color.Red)))
            Assert.Contains("Unable to open the sek file.", desk.Farewell("Print KES"))
        End Using
    End Sub

    <Fact>
    Public Sub PrintsTheChosenPages()
        Dim folder As New DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF"))
        ' Set one second back, so a PDF written within the same second as the click still counts
        ' as newer.
        Dim started As Date = Date.Now.AddSeconds(-1)
        Using desk As New Desk
            desk.Start(desk.Document("doc.kes", "", Desk.Page(Color.Red), Desk.Page(Color.Blue), Desk.Page(Color.Lime)))
            desk.MainWindow("doc.kes")
            desk.Click("&Print...")
            desk.Window("^Print$")
            desk.Click("Pa&ges")
            ' from 2 to 3, reached by the keyboard: a click into these boxes throws in Mono's TextBox
            desk.Keys(desk.Window("^Print$"), "Tab 3 shift+Tab 2")
            desk.Click("OK")
            Dim printed As FileInfo = Nothing
            ' Polls up to 60 times at 500 ms, about 30 seconds; if no new PDF appears, printed
            ' stays Nothing and the read of printed.FullName below throws.
            For i As Integer = 1 To 60
                folder.Refresh()
                printed = If(folder.Exists, folder.GetFiles("*.pdf").Where(Function(f) f.LastWriteTime > started).FirstOrDefault(), Nothing)
                If printed IsNot Nothing Then Exit For
                Thread.Sleep(500)
            Next
            Thread.Sleep(2000)
            ' The range 2 to 3 leaves two pages.
            Assert.Contains("Pages:           2", Desk.Run("pdfinfo", printed.FullName))
            Dim png As String = Path.Combine(desk.Folder, "printed")
            ' With -singlefile, pdftoppm renders only the first page and writes it to printed.png
            ' without a page suffix; -r 20 keeps the image small.
            Desk.Run("pdftoppm", "-r 20 -png -singlefile " & printed.FullName & " " & png)
            ' The pages are red, blue and lime, so more than 100 strongly blue pixels on the first
            ' printed page show that printing began at page 2.
            Assert.True(New Shot(New Bitmap(png & ".png")).Count(Function(p) p.B > 200 And p.R < 50 And p.G < 50) > 100, "page 2 printed first")
        End Using
    End Sub

    <Fact>
    Public Sub KeepsTheButtonsInPlaceWhenResized()
        Using desk As New Desk
            desk.Start(desk.Document("doc.kes", "", Desk.Page(Color.Red)))
            desk.MainWindow("doc.kes", 900, 700)
            Assert.Equal(New Point(5, 5), Desk.Place("&Print...").Location)
            Dim back As Rectangle = Desk.Place("<<"), forward As Rectangle = Desk.Place(">>"), count As Rectangle = Desk.Place("/ 1")
            ' Around the counter, back ends 50 px to its left and forward starts 50 px to its
            ' right, with all three bottoms at 700.
            Assert.Equal(New Point(400, 700), New Point(back.Right, back.Bottom))
            Assert.Equal(New Point(500, 700), New Point(forward.Left, forward.Bottom))
            Assert.Equal(New Point(450, 700), New Point(count.Left, count.Bottom))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsSettingsFromTheTagByTheirWholeName()
        ' The form is constructed directly, so the tag parsing is tested without starting the
        ' program.
        Dim form As New KesiPrint
        ' Key matching ignores case.
        Assert.Equal("Arial", form.GetPropValueFromTag("NoPrinting=True;StickyNoteFont=Arial", "stickynotefont"))
        ' A whole name is needed: "Font" skips the StickyNoteFont entry, and a trailing semicolon
        ' is tolerated.
        Assert.Equal("X", form.GetPropValueFromTag("StickyNoteFont=Arial;Font=X;", "Font"))
        Assert.Equal("", form.GetPropValueFromTag("StickyNoteFont=Arial", "Font"))
        ' An empty key yields an empty string rather than matching any entry.
        Assert.Equal("", form.GetPropValueFromTag("Font=X", ""))
    End Sub
End Class
