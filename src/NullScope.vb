''' <summary>
''' The context under which ObjectSerializer handles the null flag that comes before a nullable
''' value. Like ObjectHolder, it is named by a type name: its own.
''' </summary>
Friend NotInheritable Class NullScope
    Inherits TreeNode

    Public Overrides Function DescribeNode() As String
        Return Me.GetType().Name
    End Function

End Class
