' Loads a model, loads a matching instancing effect asset through the same content manager, and
' sets that effect to shader instancing.
Option Strict On
Option Explicit On
Option Infer On

Imports Alneren.XNA.Graphics
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics

Public NotInheritable Class InstancedModel2
  Inherits CModel
  Public InstancingEffect As InstancingBatch
  Public Sub New(ByVal manager As ContentManager, ByVal assetName As String)
    MyBase.New(manager.Load(Of Model)(assetName))
    Dim helfRoute As String = IO.Path.GetDirectoryName(assetName)
    Dim helfName As String = IO.Path.GetFileName(assetName)
    ' The effect's asset name joins the model's directory, a looked-up string and the model's file
    ' name.
    InstancingEffect = manager.Load(Of InstancingBatch)(helfRoute & StringResolver.Lookup(1016150183) & helfName)

    InstancingEffect.SetMode(InstancingMode.ShaderInstancing)
  End Sub
End Class
