' Table view editor for one model table. It wraps each model column and row in a plain ColumnView
' or RowView and filters nothing, so every column and row of the table is shown.
Imports Datacubist.Simplebim.Developer.Core

Imports Datacubist.Simplebim.Developer.Core.DataCube.Query

Imports Datacubist.Simplebim.Editor.Desktop.Modules.Basic
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.Simplebim.Developer.Core.DataCube.Identification
Imports Datacubist.Simplebim.Developer.Core.Units


Public Class MaterialTableViewSeltaDex
    Inherits TableViewEditor

    Public Sub New(model As ModelView, modelTable As Table)
        MyBase.New(model, modelTable)
    End Sub

    Protected Overrides Function GetNewColumn(modelColumn As ColumnBase) As ColumnView
        Return New ColumnView(Me, modelColumn)
    End Function

    Protected Overrides Function GetNewRow(modelRow As Row) As RowView
        Return New RowView(Me, modelRow)
    End Function

    ''' <summary>
    ''' Returning True for every item keeps all columns visible. RowFilter below does the same for
    ''' rows.
    ''' </summary>
    Protected Overrides Function ColumnFilter(item As ColumnView) As Boolean
        Return True
    End Function

    Protected Overrides Function RowFilter(item As RowView) As Boolean
        Return True
    End Function
End Class
