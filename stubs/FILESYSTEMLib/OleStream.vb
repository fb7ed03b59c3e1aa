' Part of the stand-in for the page library FILESYSTEMLib: the page streams it hands out are true COM
' objects, as the library's are, so that Marshal.ReleaseComObject takes them. Each is a native object whose
' IStream table points at the delegates below; only QueryInterface, AddRef, Release, Read and Seek work.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.OLE.Interop

Namespace FILESYSTEMLib

    Friend Module OleStream
        Private Delegate Function QueryInterfaceMethod(ByVal self As IntPtr, ByRef iid As Guid, ByRef result As IntPtr) As Integer
        Private Delegate Function SelfMethod(ByVal self As IntPtr) As Integer
        Private Delegate Function ReadMethod(ByVal self As IntPtr, ByVal buffer As IntPtr, ByVal count As Integer, ByVal done As IntPtr) As Integer
        Private Delegate Function SeekMethod(ByVal self As IntPtr, ByVal move As Long, ByVal origin As Integer, ByVal position As IntPtr) As Integer

        Private Class State
            Public Data As Byte()
            Public Position As Long
            Public References As Integer
        End Class

        Private Const E_NOINTERFACE As Integer = &H80004002
        Private Const E_NOTIMPL As Integer = &H80004001
        Private ReadOnly IUnknownId As New Guid("00000000-0000-0000-C000-000000000046")
        Private ReadOnly Streams As New Dictionary(Of IntPtr, State)
        ' QueryInterface, AddRef, Release, Read, Write, Seek; the other eight slots of IStream get NotImplemented.
        Private ReadOnly Methods As [Delegate]() = {
            New QueryInterfaceMethod(AddressOf QueryInterface), New SelfMethod(AddressOf AddRef), New SelfMethod(AddressOf Release),
            New ReadMethod(AddressOf Read), New SelfMethod(AddressOf NotImplemented), New SeekMethod(AddressOf Seek)}
        Private ReadOnly Table As IntPtr = MakeTable()

        Private Function MakeTable() As IntPtr
            Dim slots As IntPtr = Marshal.AllocHGlobal(14 * IntPtr.Size)
            For slot As Integer = 0 To 13
                Marshal.WriteIntPtr(slots, slot * IntPtr.Size, Marshal.GetFunctionPointerForDelegate(Methods(If(slot < Methods.Length, slot, 4))))
            Next
            Return slots
        End Function

        Public Function Create(ByVal data As Byte()) As IStream
            Dim self As IntPtr = Marshal.AllocHGlobal(IntPtr.Size)
            Marshal.WriteIntPtr(self, Table)
            SyncLock Streams
                Streams(self) = New State With {.Data = data, .References = 1}
            End SyncLock
            Dim stream As Object = Marshal.GetObjectForIUnknown(self)
            Release(self)
            Return CType(stream, IStream)
        End Function

        Private Function Find(ByVal self As IntPtr) As State
            SyncLock Streams
                Return Streams(self)
            End SyncLock
        End Function

        Private Function QueryInterface(ByVal self As IntPtr, ByRef iid As Guid, ByRef result As IntPtr) As Integer
            If iid = IUnknownId Or iid = GetType(IStream).GUID Then
                result = self
                AddRef(self)
                Return 0
            End If
            result = IntPtr.Zero
            Return E_NOINTERFACE
        End Function

        Private Function AddRef(ByVal self As IntPtr) As Integer
            SyncLock Streams
                Streams(self).References += 1
                Return Streams(self).References
            End SyncLock
        End Function

        Private Function Release(ByVal self As IntPtr) As Integer
            SyncLock Streams
                Dim left As Integer = Streams(self).References - 1
                Streams(self).References = left
                If left = 0 Then
                    Streams.Remove(self)
                    Marshal.FreeHGlobal(self)
                End If
                Return left
            End SyncLock
        End Function

        Private Function Read(ByVal self As IntPtr, ByVal buffer As IntPtr, ByVal count As Integer, ByVal done As IntPtr) As Integer
            Dim stream As State = Find(self)
            Dim length As Integer = CInt(Math.Max(0, Math.Min(count, stream.Data.Length - stream.Position)))
            Marshal.Copy(stream.Data, CInt(stream.Position), buffer, length)
            stream.Position += length
            If done <> IntPtr.Zero Then
                Marshal.WriteInt32(done, length)
            End If
            Return 0
        End Function

        ' origin: 0 from the start, 1 from the current position, 2 from the end.
        Private Function Seek(ByVal self As IntPtr, ByVal move As Long, ByVal origin As Integer, ByVal position As IntPtr) As Integer
            Dim stream As State = Find(self)
            ' A position before the start is accepted and stored. IStream.Seek instead returns
            ' STG_E_INVALIDFUNCTION for that case, and for an origin above 2. In this stub, an
            ' origin above 2 throws when the array is indexed.
            stream.Position = {0, stream.Position, stream.Data.Length}(origin) + move
            If position <> IntPtr.Zero Then
                Marshal.WriteInt64(position, stream.Position)
            End If
            Return 0
        End Function

        Private Function NotImplemented(ByVal self As IntPtr) As Integer
            Return E_NOTIMPL
        End Function
    End Module
End Namespace
