Imports Datacubist.Simplebim.Developer.Core.DataCube.Layers
Imports Seltator.Simplebim.Addon.SeltaDex

''' <summary>
''' Applies the SeltaDex template (SeltaDex.template, shipped beside the add-on) as the host does: its
''' identities go into the cube, then its steps run in order.
''' </summary>
Public Class Template
    Public Shared ReadOnly Property DefaultPath As String = Path.Combine(Path.GetDirectoryName(GetType(ToolAddMaterialTable).Assembly.Location), "SeltaDex.template")

    Public Shared Sub Apply(modelView As ModelView, Optional path As String = Nothing)
        Dim columns As New List(Of String())
        For Each record In ModelFile.Records(If(path, DefaultPath))
            Select Case record(0)
                Case "identity"
                    modelView.Cube.Identities.Add(record(1), record(2))
                    If record.Length > 3 Then columns.Add(record)
                Case "columns" ' the template's columns that the table lacks
                    Dim table = modelView.Model.Tables(record(1))
                    For Each column In columns.Where(Function(c) c(1).StartsWith(record(1) & ":") AndAlso table.Columns(c(1)) Is Nothing)
                        ModelFile.AddColumn(table, modelView.Cube.Identities(column(1)), column(3), column.ElementAtOrDefault(4))
                    Next
                Case "tool"
                    Dim tool = GetType(ToolAddMaterialTable).Assembly.GetType(GetType(ToolAddMaterialTable).Namespace & "." & record(1))
                    DirectCast(Activator.CreateInstance(tool), ITemplateModule2).Apply(modelView)
            End Select
        Next
    End Sub
End Class
