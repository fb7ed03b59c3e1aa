Imports System.Diagnostics
Imports System.Drawing.Imaging
Imports System.Text.RegularExpressions
Imports System.Threading

' Runs PrintKes.exe as its users do, on the X display in DISPLAY, and works its windows with
' xwininfo and xdotool, reads message boxes through the clipboard (xclip) and the screen through import.
Public Class Desk
    Implements IDisposable

    Public Shared ReadOnly ProgramFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/bin/Debug/net48"))
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "printkes-" & Guid.NewGuid().ToString("N"))
    Private Program As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Start(ByVal ParamArray args As String())
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(ProgramFolder, "PrintKes.exe") & """ " & String.Join(" ", args))
        info.UseShellExecute = False
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Program = Process.Start(info)
    End Sub

    ' True when the program ended by itself, and not by an exception.
    Public Function Ended() As Boolean
        Return Program.WaitForExit(15000) AndAlso Program.ExitCode = 0
    End Function

    Public Shared Function Run(ByVal tool As String, ByVal args As String) As String
        Dim info As New ProcessStartInfo(tool, args)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using p As Process = Process.Start(info)
            p.StandardError.ReadToEndAsync()
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ' The id of the window whose name matches the pattern, once it is there.
    Public Function Window(ByVal pattern As String) As String
        For i As Integer = 1 To 100
            Dim id As String = Run("xdotool", "search --name """ & pattern & """").Split(ControlChars.Lf)(0).Trim()
            If id <> "" Then
                Return id
            End If
            Thread.Sleep(200)
        Next
        Throw New TimeoutException("No window " & pattern)
    End Function

    ' The main window, made as large as asked: under Xvfb its first layout leaves the bottom row out of sight.
    Public Function MainWindow(ByVal name As String, Optional ByVal width As Integer = 800, Optional ByVal height As Integer = 600) As String
        Dim id As String = Window("^" & Regex.Escape("Print-KES (v5.0) - [" & name & "]") & "$")
        Run("xdotool", "windowsize " & id & " " & width & " " & height)
        Thread.Sleep(2500)
        Return id
    End Function

    ' The line of xwininfo for the window of that name: width, height, x and y within its parent, x and y on the screen.
    Private Shared Function Geometry(ByVal name As String) As GroupCollection
        Return Regex.Match(Run("xwininfo", "-root -tree"), """" & Regex.Escape(name) & """: \(\)\s+(\d+)x(\d+)\+(-?\d+)\+(-?\d+)\s+\+(-?\d+)\+(-?\d+)").Groups
    End Function

    Public Shared Function Place(ByVal name As String) As Rectangle
        Dim found As GroupCollection = Geometry(name)
        Return New Rectangle(CInt(found(3).Value), CInt(found(4).Value), CInt(found(1).Value), CInt(found(2).Value))
    End Function

    Public Shared Function ScreenPlace(ByVal name As String) As Point
        Dim found As GroupCollection = Geometry(name)
        Return New Point(CInt(found(5).Value), CInt(found(6).Value))
    End Function

    Public Sub ClickAt(ByVal x As Integer, ByVal y As Integer)
        Run("xdotool", "mousemove " & x & " " & y & " click 1")
        Thread.Sleep(1000)
    End Sub

    Public Sub Click(ByVal name As String)
        Run("xdotool", "mousemove --window " & Window("^" & Regex.Escape(name) & "$") & " 8 8 click 1")
        Thread.Sleep(2500)
    End Sub

    Public Sub Keys(ByVal window As String, ByVal keys As String)
        Run("xdotool", "key --window " & window & " " & keys)
        Thread.Sleep(2500)
    End Sub

    Public Sub Type(ByVal window As String, ByVal text As String)
        Run("xdotool", "type --window " & window & " " & text)
    End Sub

    ' The text of the program's last message box, of that title (Ctrl+C copies it); once it is closed the program ends.
    Public Function Farewell(ByVal title As String) As String
        Dim box As String = Window("^" & title & "$")
        Keys(box, "ctrl+c")
        Dim text As String = Run("xclip", "-o -selection clipboard")
        Keys(box, "Return")
        Assert.True(Ended())
        Return text
    End Function

    Public Function Screen() As Shot
        Dim file As String = Path.Combine(Folder, "screen.png")
        Run("import", "-window root " & file)
        Return New Shot(New Bitmap(New MemoryStream(System.IO.File.ReadAllBytes(file))))
    End Function

    ' A document in the page library's stand-in layout; a page is made by Page.
    Public Function Document(ByVal name As String, ByVal attributes As String, ByVal ParamArray pages As String()) As String
        Dim file As String = Path.Combine(Folder, name)
        System.IO.File.WriteAllText(file, "<KES " & attributes & ">" & String.Concat(pages) & "</KES>")
        Return file
    End Function

    Public Shared Function Page(ByVal colour As Color, Optional ByVal inner As String = "") As String
        Return "<Page><TextPicture>" & Convert.ToBase64String(Picture(colour, 850, 1100, ImageFormat.Png)) & "</TextPicture>" & inner & "</Page>"
    End Function

    Public Shared Function Picture(ByVal colour As Color, ByVal width As Integer, ByVal height As Integer, ByVal format As ImageFormat) As Byte()
        Using image As New Bitmap(width, height), g As Graphics = Graphics.FromImage(image), data As New MemoryStream
            g.Clear(colour)
            image.Save(data, format)
            Return data.ToArray()
        End Using
    End Function

    ' A note at x, y of the page picture, w by h pixels; HeightWidth -1 makes it a text note.
    Public Shared Function Note(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal heightWidth As Integer, ByVal description As String, Optional ByVal tag As String = "") As String
        Return String.Format("<Highlight Tag=""{0}"" TopLeft=""{1}"" HeightWidth=""{2}"" HeightWidth2=""{3}"" Description=""{4}""/>", tag, (y \ 2) * 65536 + x, heightWidth, (h \ 2) * 65536 + w, description)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Program IsNot Nothing AndAlso Not Program.HasExited Then
            Program.Kill()
            Program.WaitForExit()
        End If
        Directory.Delete(Folder, True)
    End Sub
End Class

' A screenshot, read for its colours.
Public Class Shot
    Private ReadOnly Pixels As Color(,)

    Public Sub New(ByVal image As Bitmap)
        Dim data As BitmapData = image.LockBits(New Rectangle(0, 0, image.Width, image.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Dim values(image.Width * image.Height - 1) As Integer
        Runtime.InteropServices.Marshal.Copy(data.Scan0, values, 0, values.Length)
        image.UnlockBits(data)
        ReDim Pixels(image.Width - 1, image.Height - 1)
        For i As Integer = 0 To values.Length - 1
            Pixels(i Mod image.Width, i \ image.Width) = Color.FromArgb(values(i))
        Next
    End Sub

    Public Function Count(ByVal fits As Func(Of Color, Boolean), Optional ByVal area As Rectangle = Nothing) As Integer
        If area.IsEmpty Then
            area = New Rectangle(0, 0, Pixels.GetLength(0), Pixels.GetLength(1))
        End If
        Count = 0
        For x As Integer = area.Left To area.Right - 1
            For y As Integer = area.Top To area.Bottom - 1
                If fits(Pixels(x, y)) Then
                    Count += 1
                End If
            Next
        Next
    End Function

    ' The smallest rectangle holding every pixel that fits.
    Public Function Box(ByVal fits As Func(Of Color, Boolean)) As Rectangle
        Dim left As Integer = Integer.MaxValue, top As Integer = Integer.MaxValue, right As Integer = -1, bottom As Integer = -1
        For x As Integer = 0 To Pixels.GetLength(0) - 1
            For y As Integer = 0 To Pixels.GetLength(1) - 1
                If fits(Pixels(x, y)) Then
                    left = Math.Min(left, x) : right = Math.Max(right, x)
                    top = Math.Min(top, y) : bottom = Math.Max(bottom, y)
                End If
            Next
        Next
        Return If(right < 0, Rectangle.Empty, Rectangle.FromLTRB(left, top, right + 1, bottom + 1))
    End Function

    ' The colour at that fraction of the rectangle.
    Public Function Within(ByVal area As Rectangle, ByVal fx As Double, ByVal fy As Double) As Color
        Return Pixels(area.Left + CInt(fx * area.Width), area.Top + CInt(fy * area.Height))
    End Function
End Class
