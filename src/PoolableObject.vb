''' <summary>
''' Keeps one pool per concrete subclass, keyed by runtime type, so instances are recycled instead
''' of rebuilt. CreateInstance or Create finds or makes the pool, takes a freed object or constructs
''' a new one, marks it in use and runs the subclass's Initialize hook, while Release hands the
''' index back and runs OnReleased. Inside a pool, a list owns every object ever made at the
''' position equal to its PoolIndex, a sorted list tracks the active indices, and a first-in
''' first-out queue holds freed indices for reuse.
''' </summary>
Friend Class PoolableObject

    ''' <summary>
    ''' Position of this object in its pool's object list; assigned once when the pool constructs it
    ''' and kept across every reuse.
    ''' </summary>
    Friend PoolIndex As Integer

    Private bIsAllocated As Boolean

    Protected Sub New()
    End Sub

    Private Shared pools As New System.Collections.Generic.Dictionary(Of Type, PoolableObject.ObjectPool)

    Private Shared Sub Prepare(Of T As {PoolableObject, New})()
        EnsurePool(GetType(T))
    End Sub
    Private Shared Sub EnsurePool(ByVal t As Type)
        If pools.ContainsKey(t) = False Then _
            pools.Add(t, New ObjectPool)
    End Sub
    Private Shared Function GetPool(Of T As {PoolableObject, New})() As ObjectPool
        Prepare(Of T)()
        Return pools(GetType(T))
    End Function
    Private Shared Function GetPool(ByVal t As Type) As ObjectPool
        EnsurePool(t)
        Return pools(t)
    End Function

    Public Shared Function CountOf(Of T)() As Integer
        Dim poolType = GetType(T)

        ' Asking before any instance of T was created gives 0 without creating a pool.
        If pools.ContainsKey(poolType) = False Then _
            Return 0
        Return pools(poolType).GetActiveCount()
    End Function
    Public Shared Function Create(Of I As {PoolableObject, New})(ByVal args As Object()) As I
        Return DirectCast(CreateInstance(GetType(I), args), I)
    End Function
    Friend Shared Function CreateInstance(ByVal t As Type, ByVal args As Object()) As PoolableObject
        Dim pool = GetPool(t)
        Dim obj = pool.Acquire(t)
        obj.bIsAllocated = True

        ' Initialize may set this flag to True to refuse the arguments; the object is then
        ' released at once and Nothing is returned, so callers must check for Nothing.
        Dim b As Boolean = False
        obj.Initialize(b, args)

        If b Then
            obj.Release()
            Return Nothing
        End If

        Return obj

    End Function

    Public Function GetPoolIndex() As Integer
        Return PoolIndex
    End Function
    Public Function IsInUse() As Boolean
        Return bIsAllocated
    End Function

    ''' <summary>
    ''' Acts only when a pool exists for the object's runtime type; otherwise the object stays
    ''' marked in use and OnReleased is not called.
    ''' </summary>
    Public Sub Release()
        Dim j = Me.GetType()
        Dim obj As ObjectPool = Nothing
        If pools.TryGetValue(j, obj) Then
            obj.Return(PoolIndex)

            bIsAllocated = False
            OnReleased()
        End If
    End Sub


#Region "User Override Space"

    Protected Overridable Sub Initialize(ByRef pass As Boolean, ByVal args As Object())
    End Sub
    Protected Overridable Sub OnReleased()

    End Sub

#End Region

    <System.Reflection.DefaultMember("Item")> _
    Private NotInheritable Class ObjectPool

        Private objectStack As New System.Collections.Generic.List(Of PoolableObject)
        Private stackIndexTable As New System.Collections.Generic.List(Of Integer)

        ''' <summary>
        ''' Freed indices wait here in release order, so the object released longest ago is handed
        ''' out first.
        ''' </summary>
        Private markedFreePoolIdsLast As New System.Collections.Generic.Queue(Of Integer)

        Friend Sub New()
        End Sub

        Friend Function Acquire(Of T As {PoolableObject, New})() As T
            Dim available As Integer
            Dim obj As T

            If markedFreePoolIdsLast.Count > 0 Then

                available = markedFreePoolIdsLast.Dequeue()
                obj = DirectCast(objectStack(available), T)
            Else

                obj = New T
                obj.PoolIndex = objectStack.Count

                objectStack.Add(obj)
            End If

            stackIndexTable.Add(obj.PoolIndex)

            ' Keeping the list sorted after every add lets Return find the index with
            ' BinarySearch.
            stackIndexTable.Sort()

            Return obj
        End Function
        Friend Function Acquire(ByVal t As Type) As PoolableObject
            Dim available As Integer
            Dim obj As PoolableObject

            If markedFreePoolIdsLast.Count > 0 Then

                available = markedFreePoolIdsLast.Dequeue()
                obj = objectStack(available)
            Else

                ' Reflection here finds only a public parameterless constructor; for a type
                ' without one GetConstructor returns Nothing and the Invoke call fails.
                obj = CType(t.GetConstructor(New Type() {}).Invoke(New Object() {}), PoolableObject)
                obj.PoolIndex = objectStack.Count

                objectStack.Add(obj)
            End If

            stackIndexTable.Add(obj.PoolIndex)

            stackIndexTable.Sort()

            Return obj
        End Function
        Friend Sub [Return](ByVal index As Integer)
            markedFreePoolIdsLast.Enqueue(index)
            ' The index must currently be active, so releasing an object twice gives BinarySearch
            ' a negative result and RemoveAt throws.
            stackIndexTable.RemoveAt(stackIndexTable.BinarySearch(index))
        End Sub
        ''' <summary>
        ''' Drops both the free queue and the active list but keeps the objects, so later Acquire
        ''' calls append new objects after them.
        ''' </summary>
        Friend Sub Clear()
            markedFreePoolIdsLast.Clear()
            stackIndexTable.Clear()
        End Sub
        Friend Sub ReturnAll()

            Dim free As Integer = 0
            While free < stackIndexTable.Count

                markedFreePoolIdsLast.Enqueue(stackIndexTable(free))
                free += 1
            End While

            stackIndexTable.Clear()
        End Sub
        Friend Function GetActiveCount() As Integer
            Return stackIndexTable.Count
        End Function
        Friend Function GetObject(ByVal i As Integer) As Object
            Return stackIndexTable(i)
        End Function
        Friend Function GetActive(Of T)() As System.Collections.Generic.IList(Of T)
            Dim find As New System.Collections.Generic.List(Of T)

            Dim i As Integer = 0
            While i < stackIndexTable.Count

                find.Add(DirectCast(CObj(objectStack(stackIndexTable(i))), T))
                i += 1
            End While

            Return find.AsReadOnly

        End Function
    End Class


End Class
