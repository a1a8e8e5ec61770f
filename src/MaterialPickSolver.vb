' Picks the material rows behind a picked object. For each candidate row it follows the rows that
' reference it and keeps those that sit in the in-scope material table and pass the view filter.
' If none do, it falls back to the candidate itself. GetPickedRows and ExpandPickedRow both go
' through GetReferencedByMaterialRows, which rewrites the shared _singleObject flag that
' IsSingleObject reports, so the flag reflects the latest pick call. GetPickData then turns the
' picked rows into a caption and sections, either grouped by material name or built by PickHelper,
' depending on the style.
Imports Datacubist.Simplebim.Developer.Core.DataCube
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel.CellValues
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.Simplebim.Developer.Core.DataCube.Query

Public Class MaterialPickSolver
    Inherits PickSolverBase

    ''' <summary>
    ''' True when the latest pick found no material rows and fell back to the candidate, False once
    ''' any material row matched; only the pick methods write it.
    ''' </summary>
    Private _singleObject As Boolean

    Public Sub New(name As String, description As String)
        MyBase.New(name, description)
    End Sub

    ''' <summary>
    ''' Every model view is treated as relevant.
    ''' </summary>
    Public Overrides Function IsRelevant(modelView As ModelView) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property IsSingleObject As Boolean
        Get
            Return _singleObject
        End Get
    End Property

    ''' <summary>
    ''' Takes the first candidate without looking for materials, so the flag is set to mark a single
    ''' object.
    ''' </summary>
    Public Overrides Function GetPickedRow(candidates As RowViewCollection) As RowView
        _singleObject = True
        Return candidates.First
    End Function

    ''' <summary>
    ''' Example: if a candidate is referenced by three rows and two of them are filtered-in rows of
    ''' the material table, those two view rows are returned and the flag is False; if none qualify,
    ''' the result holds only the candidate and the flag stays True.
    ''' </summary>
    Private Function GetReferencedByMaterialRows(candidate As RowView) As RowViewCollection
        Dim filteredCandidate As RowView = Nothing
        Dim refTable As TableView = candidate.Table.ModelView.InScopeTables("SELTATOR:MAT")
        Dim refValueList As ReferenceValueList = candidate.ModelRow.ReferencedBy
        Dim candidateModel As Model = candidate.ModelRow.Model
        Dim result As New RowViewCollection
        ' Each call starts from a single object, so a flag cleared by an earlier pick is not kept.
        _singleObject = True
        If refValueList IsNot Nothing AndAlso refValueList.Count > 0 Then
            For Each refValue As ReferenceValue In refValueList
                Dim extCandidate As Row = Nothing
                'Try to get ReferencedBy candidate
                If refValue.TryGetRow(candidateModel, extCandidate) Then
                    ' Only rows from the SELTATOR:MAT table, when it is in scope, that are also
                    ' filtered in by the current view count as materials. Any match clears the
                    ' single-object flag.
                    If refTable IsNot Nothing AndAlso extCandidate.Table = refTable.ModelTable AndAlso candidate.Table.ModelView.TryGetFilteredInRow(extCandidate.Reference, filteredCandidate) Then
                        _singleObject = False
                        result.Add(filteredCandidate)
                    End If
                End If
            Next
        End If
        ' The fallback keeps a pick from ever coming back empty for a given candidate.
        If result.Count > 0 Then
            Return result
        Else
            Return New RowViewCollection(candidate)
        End If
    End Function

    ''' <summary>
    ''' The combined flag ends True only if every candidate's lookup left the flag True. For
    ''' example, candidate A with no materials followed by candidate B with materials gives True
    ''' then False, so the result is False. With no candidates the flag ends False.
    ''' </summary>
    Public Overrides Function GetPickedRows(candidates As RowViewCollection) As RowViewCollection
        Dim firstCandidate As Boolean = True
        Dim isSingleObject As Boolean = False
        Dim result As New RowViewCollection
        For Each candidate As RowView In candidates
            ' The helper overwrites _singleObject on each call, so the property is read right
            ' after each call, before the next candidate.
            result.Merge(GetReferencedByMaterialRows(candidate))
            If firstCandidate Then
                firstCandidate = False
                isSingleObject = Me.IsSingleObject
            Else
                If Not Me.IsSingleObject Then isSingleObject = False
            End If
        Next
        ' Writes back the combined value, because the last helper call left only that candidate's
        ' flag.
        _singleObject = isSingleObject
        Return result
    End Function

    Public Overrides Function ExpandPickedRow(sampleRow As RowView) As RowViewCollection
        Return GetReferencedByMaterialRows(sampleRow)
    End Function

    ''' <summary>
    ''' The caption uses the table of the first picked row, falling back to the sample row's table
    ''' when nothing is picked.
    ''' </summary>
    Public Overrides Function GetPickData(sampleRow As RowView, pickedRows As RowViewCollection, style As PickDataStyle) As PickData
        Dim result As PickData = Nothing
        Dim tableCaption As String
        'Name
        If pickedRows IsNot Nothing AndAlso pickedRows.Count > 0 Then
            tableCaption = pickedRows.First.Table.Name
        Else
            tableCaption = sampleRow.Table.Name
        End If

        If pickedRows Is Nothing OrElse pickedRows.Count = 0 Then
            ' With nothing picked, the sample row's table name appears on both sides of the colon.
            result = New PickData($"{tableCaption}: {sampleRow.Table.Name}")
        Else
            If pickedRows.Count > 1 Then
                Select Case style
                    Case PickDataStyle.Grouped
                        result = New PickData($"{tableCaption} : {pickedRows.Count.ToString}")
                        Dim itemSection As New PickDataSectionSingle("MTS", "Materials", True)
                        'Group by materials
                        Dim materialSections As New Dictionary(Of String, Integer)
                        For Each row As RowView In pickedRows
                            If Not materialSections.ContainsKey(row.Name) Then
                                materialSections.Add(row.Name, 1)
                            Else
                                materialSections(row.Name) += 1
                            End If
                        Next
                        For Each item As KeyValuePair(Of String, Integer) In materialSections
                            itemSection.Items.Add(item.Key, item.Value.ToString)
                        Next
                        result.Sections.Add(itemSection)
                    Case PickDataStyle.Compact
                        result = New PickData(tableCaption)
                        result.Sections.Add(PickHelper.GetIdentificationSection(pickedRows, False))
                        result.Sections.Add(PickHelper.GetMeasureValuesSection(pickedRows, False))
                    Case PickDataStyle.UserAddedUserRemoved
                        result = New PickData(tableCaption)
                        result.Sections.Add(PickHelper.GetIdentificationSection(pickedRows, True))
                        result.Sections.Add(PickHelper.GetMeasureValuesSection(pickedRows, True))
                    ' Any other style leaves result as Nothing, and that Nothing is what gets
                    ' returned.
                    Case Else
                        'Do nothing.
                End Select
            Else
                Select Case style
                    Case PickDataStyle.Grouped
                        ' For a single row, the grouped style shows only the row's name in the
                        ' caption and adds no sections.
                        result = New PickData($"{tableCaption} : {pickedRows.First.Name}")
                    Case PickDataStyle.Compact
                        result = New PickData(tableCaption)
                        result.Sections.Add(PickHelper.GetIdentificationSection(pickedRows.First, False))
                        result.Sections.Add(PickHelper.GetMeasureValuesSection(pickedRows.First, False))
                    Case PickDataStyle.UserAddedUserRemoved
                        result = New PickData(tableCaption)
                        result.Sections.Add(PickHelper.GetIdentificationSection(pickedRows.First, True))
                        result.Sections.Add(PickHelper.GetMeasureValuesSection(pickedRows.First, True))
                    Case Else
                        'Do nothing.
                End Select
            End If
        End If
        Return result
    End Function
End Class
