' Part of the stand-in for the XNA Framework 3.1 (which does not run here): how the stand-in finds the project's own
' content readers and writers by reflection (ContentTypeReader.FindReader, ContentWriter.FindWriter).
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
