' Part of the stand-in for the XNA Framework 3.1 (which does not run here): ContentTypeWriter, ContentTypeWriter(Of T)
' and the attribute that marks a writer. ContentWriter.WriteObject hands a value on to the writer for its type.
Namespace Microsoft.Xna.Framework.Content.Pipeline.Serialization.Compiler

    Public MustInherit Class ContentTypeWriter
        Private ReadOnly _targetType As Type

        Friend Sub New(targetType As Type)
            _targetType = targetType
        End Sub

        ''' <summary>The type of value the writer writes.</summary>
        Friend ReadOnly Property TargetType As Type
            Get
                Return _targetType
            End Get
        End Property

        ''' <summary>The name of the reader that reads back what this writer writes.</summary>
        Public MustOverride Function GetRuntimeReader(targetPlatform As TargetPlatform) As String

        ''' <summary>The name of the type the value loads as; by default the written type itself.</summary>
        Public Overridable Function GetRuntimeType(targetPlatform As TargetPlatform) As String
            Return _targetType.AssemblyQualifiedName
        End Function

        Friend MustOverride Sub WriteValue(output As ContentWriter, value As Object)
    End Class

    Public MustInherit Class ContentTypeWriter(Of T)
        Inherits ContentTypeWriter

        Protected Sub New()
            MyBase.New(GetType(T))
        End Sub

        ''' <summary>Writes value's data (WriteObject has already written that it is there).</summary>
        Protected MustOverride Sub Write(output As ContentWriter, value As T)

        Friend NotOverridable Overrides Sub WriteValue(output As ContentWriter, value As Object)
            Write(output, DirectCast(value, T))
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class ContentTypeWriterAttribute
        Inherits Attribute
    End Class

End Namespace
