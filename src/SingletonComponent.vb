''' <summary>
''' Creates an instance through PoolableObject.CreateInstance with no arguments, taking the type
''' that declares GetInstance from the top stack frame.
''' </summary>
Friend NotInheritable Class SingletonComponent
    Inherits PoolableObject

    Protected Shared Function GetInstance() As SingletonComponent
        Dim trace As New StackTrace
        Dim declaringType As Type = trace.GetFrame(0).GetMethod.DeclaringType

        Dim newInstance As SingletonComponent = CType(PoolableObject.CreateInstance(declaringType, New Object() {}), SingletonComponent)

        Return newInstance
    End Function

End Class
