Imports System.Collections.Generic
Imports Microsoft.Xna.Framework

Namespace Alneren.XNA.ContentPipeline.Skinned
    ''' <summary>
    ''' Skinning data set only through the public constructor. The getters return the stored
    ''' collections themselves, so a caller changing them changes this tag.
    ''' </summary>
    Friend NotInheritable Class CSkinnedModelTag

        ''' <summary>
        ''' Lookups use whatever comparer the dictionary passed to the constructor was built with.
        ''' </summary>
        Private boneMap As Dictionary(Of String, Timeline)
        Private bindTransforms As List(Of Matrix)
        Private inverseBindTransforms As List(Of Matrix)
        Private boneIndices As List(Of Integer)
    
    #Region "Methods"
    
        ''' <summary>
        ''' Each argument is stored as given, with no copy and no check for Nothing or for matching
        ''' list lengths. The parameter names differ from the fields: nodeNames becomes the bone
        ''' map, matrices the bind transforms, AbsoluteBoneTransforms the inverse bind transforms
        ''' and nodeLevels the bone indices.
        ''' </summary>
        Public Sub New( _
            ByVal nodeNames As Dictionary(Of String, Timeline), _
            ByVal matrices As List(Of Matrix), _
            ByVal AbsoluteBoneTransforms As List(Of Matrix), _
            ByVal nodeLevels As List(Of Integer))

            ' The four setters each assign one separate field, so the order of these calls does
            ' not change the result.
            SetBoneMap(nodeNames)
            SetBindTransforms(matrices)
            SetInverseBindTransforms(AbsoluteBoneTransforms)
            SetBoneIndices(nodeLevels)
        End Sub

        ''' <summary>
        ''' Leaves all four fields Nothing and is reachable only from inside this class.
        ''' </summary>
        Private Sub New()
        End Sub
        
    #End Region

    #Region "Properties"

        ''' <summary>
        ''' Returns Nothing if the constructor was given Nothing for this argument, and likewise for
        ''' the other three getters.
        ''' </summary>
        Public Function GetBoneMap() As Dictionary(Of String, Timeline)
            Return boneMap
        End Function
        Private Sub SetBoneMap(ByVal value As Dictionary(Of String, Timeline))
            boneMap = value
        End Sub

        Public Function GetBindTransforms() As List(Of Matrix)
            Return bindTransforms
        End Function
        Private Sub SetBindTransforms(ByVal value As List(Of Matrix))
            bindTransforms = value
        End Sub

        Public Function GetInverseBindTransforms() As List(Of Matrix)
            Return inverseBindTransforms
        End Function
        Private Sub SetInverseBindTransforms(ByVal value As List(Of Matrix))
            inverseBindTransforms = value
        End Sub

        Public Function GetBoneIndices() As List(Of Integer)
            Return boneIndices
        End Function
        Private Sub SetBoneIndices(ByVal value As List(Of Integer))
            boneIndices = value
        End Sub
        
    #End Region

    End Class
End Namespace
