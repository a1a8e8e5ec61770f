' Stand-in for the host's API (Datacubist.Simplebim.Developer.Core.DataCube.ReferenceGeometry): actors by key
' with an axis-aligned box and the triangles of their largest surface. No renderer.
Imports Datacubist.Simplebim.Developer.Core.Units

Namespace Datacubist.Simplebim.Developer.Core.DataCube.ReferenceGeometry

    ''' <summary>
    ''' Holds actors under integer keys, each with an axis-aligned box and one stored largest
    ''' surface of triangles; the helper returns that stored surface whatever filter it is given,
    ''' and the key Add makes is the actor count plus one.
    ''' </summary>
    Public MustInherit Class ReferenceGeometryBase
        ''' <summary>The unit of volumes computed from actor coordinates.</summary>
        Public Property VolumeUnit As New VolumeUnit(DimensionalUnitName.Default)
    End Class

    Public Class ReferenceGeometry3D
        Inherits ReferenceGeometryBase
        Public ReadOnly Property Actors As New ActorCollection
    End Class

    Public Class RowReferenceGeometry3D
        Public ReadOnly Property ActorKeys As New List(Of Actor3DKey)
    End Class

    Public Structure Actor3DKey
        Public Id As Integer
    End Structure

    Public Class ActorCollection
        Inherits Dictionary(Of Actor3DKey, Actor3D)

        Public Function TryGetActor(key As Actor3DKey, ByRef actor As Actor3D) As Boolean
            Return TryGetValue(key, actor)
        End Function

        ''' <summary>Adds the actor under a new key and returns the key.</summary>
        Public Overloads Function Add(actor As Actor3D) As Actor3DKey
            Dim key As New Actor3DKey With {.Id = Count + 1}
            Add(key, actor)
            Return key
        End Function
    End Class

    Public Class Actor3D
        Public Property AABB As AxisAlignedBoundingBox
        Public Property LargestSurface As New Surface

        Public ReadOnly Property Helper As Actor3DHelper
            Get
                Return New Actor3DHelper(Me)
            End Get
        End Property
    End Class

    Public Class Actor3DHelper
        Private ReadOnly _actor As Actor3D

        Friend Sub New(actor As Actor3D)
            _actor = actor
        End Sub

        Public Function GetLargestSurface(filter As String) As Surface
            Return _actor.LargestSurface
        End Function
    End Class

    Public Class Surface
        Public ReadOnly Property Triangles As New List(Of Triangle3DWithNormals)
    End Class

    Public Class Triangle3DWithNormals
        Public Property Vertex1 As Vertex3DWithNormal
        Public Property Vertex2 As Vertex3DWithNormal
        Public Property Vertex3 As Vertex3DWithNormal
    End Class

    Public Structure Vertex3DWithNormal
        Public X, Y, Z As Double
    End Structure

    ''' <summary>An empty box (all zero) is the default value, Nothing.</summary>
    Public Structure AxisAlignedBoundingBox
        Public XMin, YMin, ZMin, XMax, YMax, ZMax As Double

        Public Shared Operator =(a As AxisAlignedBoundingBox, b As AxisAlignedBoundingBox) As Boolean
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(a As AxisAlignedBoundingBox, b As AxisAlignedBoundingBox) As Boolean
            Return Not a.Equals(b)
        End Operator
    End Structure

End Namespace
