' A read-only Stream over an OLE stream. The caller sets iStream, and releases it itself after Close.
' It can't seek, so that a reader such as Bitmap.FromStream reads on from where the stream stands.
Public Class IStreamStream
    Inherits System.IO.Stream

    ''' <summary>
    ''' The OLE stream this reads from. It must be set before the first Read, because Read calls it
    ''' without checking.
    ''' </summary>
    Public iStream As Microsoft.VisualStudio.OLE.Interop.IStream

    Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        ' The OLE Read fills its array from index 0 and has no offset argument, so the bytes go
        ' into this temporary array first. When count is 0, the array is empty.
        Dim part(count - 1) As Byte
        Dim done As UInteger
        ' done receives the number of bytes actually read, which can be fewer than count. If the
        ' OLE stream returns 0, Read returns 0 too, and Stream readers treat that as the end of
        ' the stream.
        iStream.Read(part, CUInt(count), done)
        ' Only the first done bytes are copied. Anything in buffer beyond offset + done is left as
        ' it was.
        Array.Copy(part, 0, buffer, offset, done)
        Return done
    End Function

    Public Overrides ReadOnly Property CanRead() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Length() As Long
        Get
            Throw New NotSupportedException
        End Get
    End Property

    Public Overrides Property Position() As Long
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Long)
            Throw New NotSupportedException
        End Set
    End Property

    ''' <summary>
    ''' Left empty: no byte is ever written, so there is nothing to flush.
    ''' </summary>
    Public Overrides Sub Flush()
    End Sub

    Public Overrides Function Seek(ByVal offset As Long, ByVal origin As System.IO.SeekOrigin) As Long
        Throw New NotSupportedException
    End Function

    Public Overrides Sub SetLength(ByVal value As Long)
        Throw New NotSupportedException
    End Sub

    Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Throw New NotSupportedException
    End Sub
End Class
