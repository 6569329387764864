' Holds Tether.Courier objects in an ObjectPool2: Add takes a courier from the pool and starts it
' on the given Tether, while the remaining methods index, count, remove and clear by delegating
' straight to the pool.
Imports System.Reflection

<DefaultMember("Item")>
Friend NotInheritable Class EntityList

    Private _c As New ObjectPool2(Of Tether.Courier)

    Friend Sub New()
        MyBase.New()


    End Sub

    Friend Sub Add(entity As Tether)

        Dim courier As Tether.Courier = _c.Add()
        courier.Start(entity)

    End Sub

    Friend Sub Clear()
        _c.Clear()
    End Sub

    Friend Function GetAt(index As Int32) As Tether.Courier
        Return _c.Item(index)
    End Function

    Friend Function GetCount() As Int32
        Return _c.Count()
    End Function

    Friend Sub RemoveAt(index As Int32)
        _c.RemoveAt(index)
    End Sub

    Friend Sub Remove(courier As Tether.Courier)
        _c.Remove(courier)
    End Sub

End Class
