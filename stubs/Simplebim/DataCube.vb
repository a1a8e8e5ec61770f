' Stand-in for the host's API (Datacubist.Simplebim.Developer.Core.DataCube): the cube of identities and
' classifications, template modules, and the library look-ups that the add-on calls. In memory only.
Imports Datacubist.Simplebim.Developer.Core.DataCube
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.Simplebim.Developer.Core.DataCube.Identification

Namespace Datacubist.Simplebim.Developer.Core.DataCube

    Public Class Cube
        Public ReadOnly Property Identities As New IdentityCollection
        Public ReadOnly Property Classifications As New ClassificationCollection
    End Class

End Namespace

Namespace Datacubist.Simplebim.Developer.Core.DataCube.Identification

    ''' <summary>A key such as IFC4:IfcWall with its display name.</summary>
    Public Class IdentityBase
        Public ReadOnly Property Key As String
        Public ReadOnly Property Name As String

        Public Sub New(key As String, name As String)
            Me.Key = key
            Me.Name = name
        End Sub

        Public ReadOnly Property SourceKey As String
            Get
                Return Key
            End Get
        End Property
    End Class

    Public Class ClassificationBase
        Inherits IdentityBase
        Public ReadOnly Property Description As String

        Public Sub New(key As String, name As String, description As String)
            MyBase.New(key, name)
            Me.Description = description
        End Sub
    End Class

    ''' <summary>Identities by key; adding a key that is already there keeps the first.</summary>
    Public Class IdentityCollection
        Inherits ObjectModel.KeyedCollection(Of String, IdentityBase)

        Protected Overrides Function GetKeyForItem(item As IdentityBase) As String
            Return item.Key
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As IdentityBase)
            If Not Contains(item.Key) Then MyBase.InsertItem(index, item)
        End Sub

        Public Overloads Function Add(key As String, name As String) As IdentityBase
            If Not Contains(key) Then Add(New IdentityBase(key, name))
            Return Me(key)
        End Function
    End Class

    Public Class ClassificationCollection
        Inherits IdentityCollection

        Public Overloads Function Add(key As String, name As String, description As String, isSystem As Boolean) As ClassificationBase
            If Not Contains(key) Then Add(New ClassificationBase(key, name, description))
            Return DirectCast(Me(key), ClassificationBase)
        End Function
    End Class

End Namespace

Namespace Datacubist.Simplebim.Developer.Core.DataCube.Layers

    ''' <summary>A module that a template applies to the model view.</summary>
    Public Interface ITemplateModule2
        Inherits IDescribable, IUsable
        Sub Apply(modelView As ModelView)
        ReadOnly Property ModelChanged As Boolean
        ReadOnly Property ModelViewChanged As Boolean
        ReadOnly Property ReferenceGeometryChanged As Boolean
        ReadOnly Property IsUndoable As Boolean
        ReadOnly Property OldNames As ObjectModel.ReadOnlyCollection(Of String)
    End Interface

End Namespace

Namespace Datacubist.Simplebim.Developer.Core.Libraries.DC

    ''' <summary>DC library classifications, added to the cube on first use.</summary>
    Public NotInheritable Class Classifications
        Public Shared Function GetClassification(key As String, cube As Cube) As ClassificationBase
            Return cube.Classifications.Add(key, key, String.Empty, True)
        End Function

        Public Shared Function GetClassificationIdentity(key As String, model As Model) As ClassificationBase
            Return GetClassification(key, model.Cube)
        End Function
    End Class

    Public NotInheritable Class Identities
        Public Shared Function GetIdentity(key As String, model As Model) As IdentityBase
            Return model.Cube.Identities.Add(key, key)
        End Function

        ''' <summary>True when one of the column's identities is a DC (calculated) one.</summary>
        Public Shared Function HasDatacubistIdentity(column As ColumnBase) As Boolean
            Return column.Identities.Any(Function(i) i.Key.StartsWith("DC:"))
        End Function
    End Class

End Namespace

Namespace Datacubist.Simplebim.Developer.Core.Libraries.IFC4

    Public NotInheritable Class Classifications
        ''' <summary>The classification key of a table that is the named entity or inherits from it.</summary>
        Public Shared Function GetInheritanceHierarchyKey(entity As String) As String
            Return "IFC4:HIERARCHY:" & entity
        End Function
    End Class

End Namespace
