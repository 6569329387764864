' Gives each registered SpaceObject a free offset in a local plane around a centre and converts
' that offset to world space on demand. Occupy asks NextAvailableOffset for the first offset that
' IsOccupied reports free. Depending on the mode, candidates come from rings of evenly spaced
' points, from square rings of cells, or from the centre alone. IsOccupied also drops objects that
' are no longer alive, so their offsets become free again. GetWorldPosition rotates an offset by
' the plane's normal and then moves it to the centre.
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework


Friend NotInheritable Class PlacementSearcher
    Private _Center As Vector3
    Friend Label As String
    Private _Normal As Vector3 = Vector3.Up
    Private Spacing As PlacementMode = PlacementMode.Square
    Private SlotWidth As Single = 512.0F
    Private mSlots As New SortedList(Of SpaceObject, Vector3)
    Friend Sub New(ByVal center As Vector3, ByVal normal As Vector3, ByVal _spacing As PlacementMode)
        Me.SetPosition(center)
        Me.SetUp(normal)
        Me.Spacing = _spacing
    End Sub
    Friend Function GetPosition() As Vector3
        Return _Center
    End Function
    Friend Sub SetPosition(ByVal v As Vector3)
        _Center = v
    End Sub
    Friend Function GetUp() As Vector3
        Return _Normal
    End Function
    Friend Sub SetUp(ByVal v As Vector3)
        _Normal = v
    End Sub
    Friend Function GetCount() As Integer
        Return mSlots.Count
    End Function
    Friend Sub Occupy(ByVal gob As SpaceObject)
        ' SortedList.Add throws if the object is already registered.
        Me.mSlots.Add(gob, Me.NextAvailableOffset())
    End Sub
    Friend Sub Release(ByVal gob As SpaceObject)
        Me.mSlots.Remove(gob)
    End Sub
    Friend Function GetWorldPosition(ByVal gob As SpaceObject) As Vector3
        ' Throws KeyNotFoundException for an object that was never registered, or that was
        ' released or pruned.
        Return Vector3.Transform(Me.mSlots(gob), DirectionMath.CreateRotation(_Normal) * Matrix.CreateTranslation(Me.GetPosition()))
    End Function
    Private Function NextAvailableOffset() As Vector3
        Dim wave As Integer = 0
        ' Circular rings: ring k has radius k times SlotWidth and 1 + 5k points, with ring 0 being
        ' the centre alone. With SlotWidth 512, ring 1 has 6 points 60 degrees apart, the first at
        ' (512, 0, 0).
        If Me.Spacing = PlacementMode.Circular Then
            Dim r As Single = 0
            Dim maxWave As Integer = 1
            While True
                Dim wave_index As Integer = 0
                While wave_index < maxWave
                    Dim wavePointSeparationAngle As Single = 6.2831855F / maxWave
                    Dim member As New Vector3(r * CSng(Math.Cos(wave_index * wavePointSeparationAngle)), r * CSng(Math.Sin(wave_index * wavePointSeparationAngle)), 0)
                    If Not Me.IsOccupied(member) Then
                        Return member
                    End If
                    wave_index += 1
                End While
                r += Me.SlotWidth
                maxWave += 5
                wave += 1
            End While
        End If
        ' Every mode other than Square and Circular puts all members at the centre offset.
        If Me.Spacing <> PlacementMode.Square Then
            Return Vector3.Zero
        End If
        If Not Me.IsOccupied(Vector3.Zero) Then
            Return Vector3.Zero
        End If
        ' Ring radius visits the 8 × radius cells on the border of a square with half-width
        ' SlotWidth × radius. It walks the bottom, right, top and then left edge, so each corner
        ' is tested once. With SlotWidth 512, ring 1 tries (-512,-512), (0,-512), (512,-512),
        ' (512,0), (0,512), (512,512), (-512,0) and (-512,512).
        For radius As Integer = 1 To Integer.MaxValue
            Dim extent As Single = Me.SlotWidth * radius
            Dim xoffset As Single = -extent
            Dim yoffset As Single
            While xoffset <= extent - Me.SlotWidth
                yoffset = -extent
                If Not Me.IsLocalOccupied(xoffset, yoffset) Then
                    Return New Vector3(xoffset, yoffset, 0)
                End If
                xoffset += Me.SlotWidth
            End While
            yoffset = -extent
            While yoffset <= extent - Me.SlotWidth
                xoffset = extent
                If Not Me.IsLocalOccupied(xoffset, yoffset) Then
                    Return New Vector3(xoffset, yoffset, 0)
                End If
                yoffset += Me.SlotWidth
            End While
            xoffset = -extent + Me.SlotWidth
            While xoffset <= extent
                yoffset = extent
                If Not Me.IsLocalOccupied(xoffset, yoffset) Then
                    Return New Vector3(xoffset, yoffset, 0)
                End If
                xoffset += Me.SlotWidth
            End While
            yoffset = -extent + Me.SlotWidth
            While yoffset <= extent
                xoffset = -extent
                If Not Me.IsLocalOccupied(xoffset, yoffset) Then
                    Return New Vector3(xoffset, yoffset, 0)
                End If
                yoffset += Me.SlotWidth
            End While
        Next
        Return Me.GetPosition()
    End Function
    Private Function IsLocalOccupied(ByVal xoffset As Single, ByVal yoffset As Single) As Boolean
        Return Me.IsOccupied(New Vector3(xoffset, yoffset, 0))
    End Function
    Friend Function IsOccupied(ByVal slot As Vector3) As Boolean
        Dim n As Integer
        ' Walks backwards so RemoveAt does not skip an entry. It stops at the first match, so dead
        ' entries at lower indices stay until a later call reaches them.
        For n = Me.mSlots.Count - 1 To 0 Step -1
            If Not Me.mSlots.Keys(n).IsAlive() Then
                Me.mSlots.RemoveAt(n)
            ElseIf Me.mSlots.Values(n) = slot Then
                Return True
            End If
        Next
        Return False
    End Function
    Friend Function ContainsType(ByVal aType As Type) As Boolean
        Dim n As Integer
        For n = 0 To Me.mSlots.Count - 1 Step 1
            ' Matches the exact runtime type only, not subclasses.
            If Me.mSlots.Keys(n).GetType() Is aType Then
                Return True
            End If
        Next
        Return False
    End Function
    Friend Function ContainsComponent(ByVal gob As EmitterConfig) As Boolean
        Dim n As Integer
        For n = 0 To Me.mSlots.Count - 1 Step 1
            ' Compares each object's definition data by reference.
            If Me.mSlots.Keys(n).GetDefinitionData() Is gob Then
                Return True
            End If
        Next
        Return False
    End Function

    Friend Enum PlacementMode As Byte
        Circular = 0
        Square = 1
        Linear = 2
    End Enum
End Class
