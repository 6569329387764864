' Part of the stand-in for the XNA Framework 3.1 (which does not run here): how vertex and index buffers keep their data,
' as the bytes of the elements given to SetData, so that GetData hands them back in any element type (e.g. Byte).
Imports System.Runtime.InteropServices

Namespace Microsoft.Xna.Framework.Graphics

    Friend Module BufferBytes

        ''' <summary>Bytes one element of the type takes (its marshalled size).</summary>
        Friend Function SizeOfElement(elementType As Type) As Integer
            Return Marshal.SizeOf(elementType)
        End Function

        ''' <summary>Copies elementCount elements of data, from startIndex on, into store at byteOffset; the store grows
        ''' when the data reaches past its end.</summary>
        Friend Sub Write(Of T As Structure)(ByRef store As Byte(), byteOffset As Integer, data As T(), startIndex As Integer, elementCount As Integer)
            If data Is Nothing Then Throw New ArgumentNullException("data")
            If startIndex < 0 OrElse elementCount < 0 OrElse startIndex + elementCount > data.Length Then Throw New ArgumentOutOfRangeException("elementCount")
            Dim bytes As Byte() = ToBytes(data, startIndex, elementCount)
            If store Is Nothing Then store = New Byte(-1) {}
            If byteOffset + bytes.Length > store.Length Then Array.Resize(store, byteOffset + bytes.Length)
            Buffer.BlockCopy(bytes, 0, store, byteOffset, bytes.Length)
        End Sub

        ''' <summary>Fills elementCount elements of data, from startIndex on, with the store's bytes from byteOffset on
        ''' (as far as the store reaches; the rest of data is left as it is).</summary>
        Friend Sub Read(Of T As Structure)(store As Byte(), byteOffset As Integer, data As T(), startIndex As Integer, elementCount As Integer)
            If data Is Nothing Then Throw New ArgumentNullException("data")
            If startIndex < 0 OrElse elementCount < 0 OrElse startIndex + elementCount > data.Length Then Throw New ArgumentOutOfRangeException("elementCount")
            Dim size As Integer = SizeOfElement(GetType(T))
            Dim available As Integer = If(store Is Nothing, 0, Math.Max(0, store.Length - byteOffset))
            Dim count As Integer = Math.Min(elementCount, available \ size)
            If count = 0 Then Return
            Dim bytes(count * size - 1) As Byte
            Buffer.BlockCopy(store, byteOffset, bytes, 0, bytes.Length)
            FromBytes(bytes, data, startIndex, count)
        End Sub

        Private Function ToBytes(Of T As Structure)(data As T(), startIndex As Integer, count As Integer) As Byte()
            Dim size As Integer = SizeOfElement(GetType(T))
            Dim bytes(count * size - 1) As Byte
            If count = 0 Then Return bytes
            Dim handle As GCHandle
            Try
                handle = GCHandle.Alloc(data, GCHandleType.Pinned)
            Catch ex As ArgumentException
                ' Not blittable: marshal one element at a time.
                Dim memory As IntPtr = Marshal.AllocHGlobal(size)
                Try
                    For i As Integer = 0 To count - 1
                        Marshal.StructureToPtr(data(startIndex + i), memory, False)
                        Marshal.Copy(memory, bytes, i * size, size)
                    Next
                Finally
                    Marshal.FreeHGlobal(memory)
                End Try
                Return bytes
            End Try
            Try
                Marshal.Copy(IntPtr.Add(handle.AddrOfPinnedObject(), startIndex * size), bytes, 0, bytes.Length)
            Finally
                handle.Free()
            End Try
            Return bytes
        End Function

        Private Sub FromBytes(Of T As Structure)(bytes As Byte(), data As T(), startIndex As Integer, count As Integer)
            Dim size As Integer = SizeOfElement(GetType(T))
            Dim handle As GCHandle
            Try
                handle = GCHandle.Alloc(data, GCHandleType.Pinned)
            Catch ex As ArgumentException
                Dim memory As IntPtr = Marshal.AllocHGlobal(size)
                Try
                    For i As Integer = 0 To count - 1
                        Marshal.Copy(bytes, i * size, memory, size)
                        data(startIndex + i) = DirectCast(Marshal.PtrToStructure(memory, GetType(T)), T)
                    Next
                Finally
                    Marshal.FreeHGlobal(memory)
                End Try
                Return
            End Try
            Try
                Marshal.Copy(bytes, 0, IntPtr.Add(handle.AddrOfPinnedObject(), startIndex * size), count * size)
            Finally
                handle.Free()
            End Try
        End Sub

    End Module

End Namespace
