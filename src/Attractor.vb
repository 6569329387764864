Imports Microsoft.Xna.Framework

''' <summary>
''' A point that attracted sparks steer toward (Spark.EmitAttracted). A spark that comes within two
''' of its radii reports its arrival, and sparks spawn no children while the attractor is full.
''' </summary>
Friend Interface Attractor
    Function GetPosition() As Vector3
    Sub AbsorbSpark()
    Function IsFull() As Boolean
End Interface
