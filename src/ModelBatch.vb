Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' Collects model instances during a tick and draws them together.
''' </summary>
Friend NotInheritable Class ModelBatch

    ''' <summary>
    ''' An unresolved list of render instances to be rendered for this tick.
    ''' </summary>
    Public _instances As List(Of ModelInstance)

    ''' <summary>
    ''' Creates a new deferred renderer.
    ''' </summary>
    Public Sub New()

        ' Initialize the instance pool.
        Me._instances = New List(Of ModelInstance)()

    End Sub

    ''' <summary>
    ''' Renders and clears the current deferred rendering instances.
    ''' </summary>
    ''' <param name="camera"></param>
    Public Sub DrawAll(ByVal camera As Camera2, ByVal effect As Effect)

        ' Save time by not allocating an effect if the instance list is empty.
        ' Or, just iterating over it.
        If Me._instances.Count = 0 Then
            ' Returning before any effect parameter is set leaves an effect passed in with no
            ' instances untouched.
            Return
        End If

        ' Allocate a new parts buffer.
        Dim parts As Effect() = New Effect(-1) {}

        ' Set the default parameters.
        If effect IsNot Nothing Then

            ' Set the camera and fixed stuff.
            effect.Parameters(StringResolver.Lookup(1016147567)).SetValue(camera.Projection())
            ' Projection and view are the same for every instance, so they are set once per call;
            ' only the world matrix changes inside the loop.
            effect.Parameters(StringResolver.Lookup(1016161768)).SetValue(camera.View())

        End If

        ' Iterate over the instances.
        For Each inst As ModelInstance In Me._instances

            ' Set parameters for each instance.
            If effect IsNot Nothing Then

                ' Set the world matrix for the instance model.
                effect.Parameters(StringResolver.Lookup(1016161963)).SetValue(inst.Transform)

            End If

            ' Iterate over the meshes.
            For Each mesh As ModelMesh In inst.Model.GetMeshes()

                ' Change all effects to use our effect.
                If effect IsNot Nothing AndAlso parts.Length <> mesh.MeshParts.Count Then

                    ' The saved-effects buffer starts empty and is only reallocated when a mesh
                    ' has a different part count, so meshes with equal counts reuse it.
                    parts = New Effect(mesh.MeshParts.Count - 1) {}

                End If

                For i As Integer = 0 To mesh.MeshParts.Count - 1

                    If effect IsNot Nothing Then

                        ' Each part's own effect is saved before the shared effect replaces it, so
                        ' it can be put back after the draw; without this the model would keep the
                        ' shared effect.
                        parts(i) = mesh.MeshParts(i).Effect
                        mesh.MeshParts(i).Effect = effect

                    Else

                        ' Use the mesh effect by default, and just set the world
                        mesh.MeshParts(i).Effect.Parameters(StringResolver.Lookup(1016161963)).SetValue(inst.Transform)
                        ' With no shared effect, every part's own effect gets world, projection
                        ' and view for this instance.
                        mesh.MeshParts(i).Effect.Parameters(StringResolver.Lookup(1016147567)).SetValue(camera.Projection())
                        mesh.MeshParts(i).Effect.Parameters(StringResolver.Lookup(1016161768)).SetValue(camera.View())

                    End If

                Next

                ' Draw the mesh.
                mesh.Draw()

                ' Reset the mesh parts.
                If effect IsNot Nothing Then

                    For i As Integer = 0 To mesh.MeshParts.Count - 1

                        ' Restores the saved effects by the same index they were saved under.
                        mesh.MeshParts(i).Effect = parts(i)

                    Next

                End If

            Next

        Next
        ' Clearing after the draw means each tick's Add calls start from an empty list.
        Me._instances.Clear()

    End Sub

    ''' <summary>
    ''' Adds a new draw instance to the list of instance to be rendered.
    ''' </summary>
    ''' <param name="sourceModel"></param>
    ''' <param name="worldMatrix"></param>
    Public Sub Add(ByVal sourceModel As Alneren.XNA.Graphics.CModel, ByVal worldMatrix As Matrix)

        ' Instantiate a new instance struct.
        Dim inst As New ModelInstance(sourceModel, worldMatrix)

        ' Add the instance to the list of instances.
        Me._instances.Add(inst)

    End Sub

    ''' <summary>
    ''' Clears the instance list without rendering.
    ''' </summary>
    Public Sub Clear()

        Me._instances.Clear()

    End Sub

    ''' <summary>
    ''' Represents one instance of a model to be drawn.
    ''' </summary>
    Public Structure ModelInstance

        ''' <summary>
        ''' The Model.
        ''' </summary>
        Public Model As Alneren.XNA.Graphics.CModel

        ''' <summary>
        ''' The World matrix.
        ''' </summary>
        Public Transform As Matrix

        Public Sub New(ByVal sourceModel As Alneren.XNA.Graphics.CModel, ByVal worldMatrix As Matrix)
            Me.Model = sourceModel
            Me.Transform = worldMatrix
        End Sub

    End Structure

End Class
