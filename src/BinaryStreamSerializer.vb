' Serializes objects to a stream and back with BinaryWriter and BinaryReader, choosing the write
' or read method for each value by reflection on the value's type. The base ObjectSerializer
' drives the process: it calls OnBeginWrite to set up the writer or reader over the current
' stream, then WriteValue or ReadValue per value, then OnEndWrite to flush and clear them.
' Serialize and Deserialize let a caller supply an existing writer or reader instead.
Imports System.IO

Friend NotInheritable Class BinaryStreamSerializer
    Inherits ObjectSerializer(Of Stream)

    ''' <summary>
    ''' Shared by every instance and filled once, by the first constructor call.
    ''' </summary>
    Private Shared Writables As List(Of Reflection.MethodInfo)

    Private m_bw As BinaryWriter
    Private m_br As BinaryReader

    Public Sub New()
        If Writables Is Nothing Then
            Writables = New List(Of Reflection.MethodInfo)()

            Dim all As Reflection.MethodInfo() = GetType(BinaryReader).GetMethods()
            For i As Integer = 0 To all.Length - 1
                ' Keeps parameterless Read* methods such as ReadInt32 or ReadString, leaving out
                ' the Read overloads.
                If all(i).Name.Substring(0, 4) = "Read" _
                    AndAlso all(i).Name <> "Read" _
                    AndAlso all(i).GetParameters().Length = 0 Then

                    Writables.Add(all(i))
                End If
            Next
        End If
    End Sub 'New

    ''' <summary>
    ''' Returns the first cached reader method whose return type equals the given type, e.g. Int32
    ''' gives ReadInt32, or Nothing when none matches.
    ''' </summary>
    Private Shared Function ReadMethod(ByVal returnType As Type) As Reflection.MethodInfo
        For i As Integer = 0 To Writables.Count - 1
            If Writables(i).ReturnParameter.ParameterType Is returnType Then
                Return Writables(i)
            End If
        Next

        Return Nothing
    End Function 'ReadMethod

    Protected Overrides Sub OnBeginWrite()
        MyBase.OnBeginWrite()
        If GetMode() = Direction.Write Then
            ' Keeps a writer passed to Serialize instead of replacing it.
            If m_bw Is Nothing Then
                m_bw = New BinaryWriter(_currentValue)
            End If
        Else
            ' In read mode a new reader over the current stream is always created.
            m_br = New BinaryReader(_currentValue)
        End If
    End Sub

    Protected Overrides Sub OnEndWrite()
        MyBase.OnEndWrite()
        If m_bw IsNot Nothing Then
            m_bw.Flush()
            m_bw = Nothing
        End If
        ' Clearing both lets the next Serialize or Deserialize pass its busy check.
        m_br = Nothing
    End Sub 'OnEndWrite

    Protected Overrides Sub WriteValue(ByVal item As Object)
        ' Picks the Write overload matching the exact runtime type.
        Dim method As Reflection.MethodInfo = m_bw.GetType().GetMethod("Write", New Type() {item.GetType()})

        If method Is Nothing Then
            Throw New ArgumentException("Cannot write object of this type: " & item.GetType().Name & ".")
        End If

        method.Invoke(m_bw, New Object() {item})
    End Sub 'WriteValue

    Protected Overrides Function ReadValue(ByVal valueType As Type) As Object
        Dim method As Reflection.MethodInfo = ReadMethod(valueType)

        If method Is Nothing Then
            Throw New ArgumentException("Cannot read object of this type from stream: " & valueType.Name & ".")
        End If

        Return method.Invoke(m_br, New Object() {})
    End Function 'ReadValue

    Public Sub Deserialize(ByVal item As Object, ByVal br As BinaryReader)

        If m_br IsNot Nothing Then
            Throw New InvalidOperationException("Already reading.")
        End If

        m_br = br
        Read(item, br.BaseStream)

    End Sub 'Deserialize

    Public Sub Serialize(ByVal item As Object, ByVal bw As BinaryWriter)

        If m_bw IsNot Nothing Then
            Throw New InvalidOperationException("Already writing.")
        End If

        m_bw = bw
        Write(item, bw.BaseStream)

    End Sub 'Serialize

End Class 'BinaryStreamSerializer
