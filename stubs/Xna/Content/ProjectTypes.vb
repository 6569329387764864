' Part of the stand-in for the XNA Framework 3.1 (which does not run here): how the stand-in finds the project's own
' content readers and writers by reflection (ContentTypeReader.FindReader, ContentWriter.FindWriter), the reader a
' piece of content names, and the fields of a project object that has no writer of its own.
Imports System.Reflection

Namespace Microsoft.Xna.Framework.Content

    Friend Module ProjectTypes

        ''' <summary>Every concrete, closed class in the loaded assemblies.</summary>
        Friend Iterator Function ConcreteClasses() As IEnumerable(Of Type)
            For Each loaded As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                Dim types As Type()
                Try
                    types = loaded.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types
                End Try
                For Each candidate As Type In types
                    If candidate Is Nothing OrElse Not candidate.IsClass OrElse candidate.IsAbstract OrElse candidate.ContainsGenericParameters Then Continue For
                    Yield candidate
                Next
            Next
        End Function

        ''' <summary>
        ''' The concrete class whose full name is the part of name before any comma (the assembly part is not checked: the
        ''' game's own build named its assembly otherwise than this build does); Nothing when there is none.
        ''' </summary>
        Friend Function ClassNamed(name As String) As Type
            Dim fullName As String = name.Split(","c)(0).Trim()
            If fullName.Length = 0 Then Return Nothing
            Return ConcreteClasses().FirstOrDefault(Function(candidate) candidate.FullName = fullName)
        End Function

        ''' <summary>A project type serialized field by field (as XNA serializes a type that has no writer of its own):
        ''' a class, neither the framework's nor this stand-in's.</summary>
        Friend Function IsSerializedByFields(type As Type) As Boolean
            Return type.IsClass AndAlso type.Assembly IsNot GetType(Object).Assembly AndAlso type.Assembly IsNot GetType(ContentManager).Assembly
        End Function

        ''' <summary>The type's own instance fields, public or not, in declaration order: what is written of an object
        ''' that has no writer of its own.</summary>
        Friend Function SerializedFields(type As Type) As IEnumerable(Of FieldInfo)
            Return type.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly).OrderBy(Function(field) field.MetadataToken)
        End Function

        ''' <summary>X for a class inheriting genericBase(Of X) (e.g. ContentTypeReader(Of X)), else Nothing.</summary>
        Friend Function GenericArgumentOf(candidate As Type, genericBase As Type) As Type
            Dim current As Type = candidate.BaseType
            While current IsNot Nothing
                If current.IsGenericType AndAlso current.GetGenericTypeDefinition() Is genericBase Then
                    Return current.GetGenericArguments()(0)
                End If
                current = current.BaseType
            End While
            Return Nothing
        End Function

    End Module

End Namespace
