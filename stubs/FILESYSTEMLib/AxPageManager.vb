' Stand-in for the ActiveX control PageManager of the page library FILESYSTEMLib, which can't be had here.
' It opens documents in the stand-in layout read by KESIFILE and asks for their password by its event.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace AxFILESYSTEMLib

    Public Class _DPageManagerEvents_RequestPasswordEvent
        Public requestCount As Integer
        Public password As String
        Public cancel As Boolean

        Public Sub New(ByVal requestCount As Integer, ByVal password As String, ByVal cancel As Boolean)
            Me.requestCount = requestCount
            Me.password = password
            Me.cancel = cancel
        End Sub
    End Class

    Public Class AxPageManager
        Inherits Control
        Implements ISupportInitialize

        Public Event RequestPassword(ByVal sender As Object, ByVal e As _DPageManagerEvents_RequestPasswordEvent)

        Public Property OcxState As AxHost.State

        Public Sub New()
            Visible = False
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ' Gives Nothing when the file is missing, not in the stand-in layout, read-only while asked
        ' for writing, or when the password request is cancelled.
        Public Function OpenFile(ByVal fileName As String, ByVal [readOnly] As Boolean, ByVal password As String) As FILESYSTEMLib.KESIFILE
            Dim file As FILESYSTEMLib.KESIFILE
            Try
                If Not [readOnly] AndAlso New System.IO.FileInfo(fileName).IsReadOnly Then
                    Return Nothing
                End If
                file = New FILESYSTEMLib.KESIFILE(fileName, [readOnly])
            Catch ex As Exception
                Return Nothing
            End Try
            Dim requestCount As Integer = 0
            Do While file.Password.Length > 0 AndAlso password <> file.Password
                requestCount += 1
                Dim e As New _DPageManagerEvents_RequestPasswordEvent(requestCount, "", True)
                RaiseEvent RequestPassword(Me, e)
                If e.cancel Then
                    file.Close()
                    Return Nothing
                End If
                password = e.password
            Loop
            Return file
        End Function
    End Class
End Namespace
