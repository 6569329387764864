' Part of the stand-in for the XNA Framework 3.1 (which does not run here): ContentTypeReader and ContentTypeReader(Of T),
' the base of the project's own readers, which ContentReader.ReadObject finds by reflection and hands on to.
Imports System.Reflection

Namespace Microsoft.Xna.Framework.Content

    Public MustInherit Class ContentTypeReader
        Private Shared ReadOnly ReadersByTarget As New Dictionary(Of Type, ContentTypeReader)
        Private ReadOnly _targetType As Type

        Protected Sub New(targetType As Type)
            _targetType = targetType
        End Sub

        ''' <summary>The type of object the reader reads.</summary>
        Friend ReadOnly Property TargetType As Type
            Get
                Return _targetType
            End Get
        End Property

        ''' <summary>Reads one object of TargetType (the "not Nothing" flag has already been read).</summary>
        Friend MustOverride Function ReadValue(input As ContentReader, existingInstance As Object) As Object

        ''' <summary>
        ''' The project's reader for the type: a concrete class, in any loaded assembly, that inherits
        ''' ContentTypeReader(Of targetType); Nothing if there is none. One instance per type, made on first request.
        ''' </summary>
        Friend Shared Function FindReader(targetType As Type) As ContentTypeReader
            SyncLock ReadersByTarget
                Dim found As ContentTypeReader = Nothing
                If ReadersByTarget.TryGetValue(targetType, found) Then Return found
                For Each candidate As Type In ProjectTypes.ConcreteClasses()
                    If ProjectTypes.GenericArgumentOf(candidate, GetType(ContentTypeReader(Of ))) Is targetType Then
                        found = DirectCast(Activator.CreateInstance(candidate, nonPublic:=True), ContentTypeReader)
                        Exit For
                    End If
                Next
                ReadersByTarget.Add(targetType, found)
                Return found
            End SyncLock
        End Function
    End Class

    Public MustInherit Class ContentTypeReader(Of T)
        Inherits ContentTypeReader

        Protected Sub New()
            MyBase.New(GetType(T))
        End Sub

        ''' <summary>Reads a T from input; existingInstance is an object to fill, or Nothing.</summary>
        Protected MustOverride Function Read(input As ContentReader, existingInstance As T) As T

        Friend NotOverridable Overrides Function ReadValue(input As ContentReader, existingInstance As Object) As Object
            Dim existing As T = Nothing
            If existingInstance IsNot Nothing Then existing = DirectCast(existingInstance, T)
            Return Read(input, existing)
        End Function
    End Class

End Namespace
