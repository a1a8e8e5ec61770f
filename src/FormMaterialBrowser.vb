Imports Datacubist.Simplebim.Developer.Core.Application
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.Simplebim.Developer.Desktop.Players

''' <summary>
''' Shows the details page of the material picked in the model player and follows the player's
''' selection changes.
''' </summary>
Public Class FormMaterialBrowser

    Private _url As String
    Private WithEvents _modelPlayer As SingleModelPlayer
    Private _idDic As Dictionary(Of Row, String)
    Private _baseUrl As String
    Private _token As String

    Public Sub New(player As SingleModelPlayer, baseUrl As String, token As String, idDic As Dictionary(Of Row, String))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _modelPlayer = player
        _idDic = idDic

        _baseUrl = baseUrl
        _token = token

        Me.Icon = Datacubist.Simplebim.Developer.Core.Application.BitmapToIcon(My.Resources.Resources.small_64)
    End Sub

    ''' <summary>
    ''' Selection events are ignored until the player, the id dictionary and a base URL are set. An
    ''' empty selection shows a blank page.
    ''' </summary>
    Private Sub _modelPlayer_RowViewSelectionChanged(source As SingleModelPlayer, e As RowViewSelectionChangedEventArgs) Handles _modelPlayer.RowViewSelectionChanged
        If _modelPlayer IsNot Nothing AndAlso _idDic IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_baseUrl) Then

            If e.HasSelection Then
                ProcessSelection(New RowViewCollection(e.Selection))
            Else
                Me.Url = "about:blank"
                MyBase.Text = "No material details were found."
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only rows of the SELTATOR:MAT table are compared, and the page is shown only if they all
    ''' describe the same material. The id comes from the first selected row, of any table, that has
    ''' an entry in _idDic. If the model has no SELTATOR:MAT table, the page stays as it is.
    ''' </summary>
    Private Sub ProcessSelection(rows As RowViewCollection)
        Dim matTb As Table = _modelPlayer.ActiveModel.Tables("SELTATOR:MAT")
        If matTb IsNot Nothing Then
            Dim first As Boolean = True
            Dim matFirst As MaterialResult = Nothing
            Dim same As Boolean = True
            For Each row As RowView In rows
                If row.Table.ModelTable Is matTb Then
                    If first Then
                        matFirst = GetMaterial(row.ModelRow)
                        first = False
                    Else
                        Dim matOther As MaterialResult = GetMaterial(row.ModelRow)
                        If Not IsTheSameMaterial(matFirst, matOther) Then
                            same = False
                            Exit For
                        End If
                    End If
                End If
            Next
            If same Then
                Dim id As String = String.Empty
                ' Reset so the blank page below is shown when no selected row has an id.
                same = False
                For Each row As RowView In rows
                    If _idDic.TryGetValue(row.ModelRow, id) Then
                        same = True
                        Dim fullUrl As String = String.Empty
                        ' The base URL must end with a query parameter name. A base ending in
                        ' "?id" and the id 42 give "?id=42&bearerToken=", followed by the token.
                        fullUrl = $"{_baseUrl}={id}&bearerToken={_token}"
                        Me.Url = fullUrl
                        ' Without a SELTATOR:MAT row that names its material, the title stays empty.
                        MyBase.Text = matFirst?.IfcMaterial
                        Exit For
                    End If
                Next
            End If
            If Not same Then
                Me.Url = "about:blank"
                MyBase.Text = "No material details were found."
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only class, material name, full name and EPD number are compared. Thickness is not, so rows
    ''' that differ only in thickness count as the same material. A row without class or material
    ''' name is the same as no other.
    ''' </summary>
    Private Function IsTheSameMaterial(firstMat As MaterialResult, secondMat As MaterialResult) As Boolean
        If firstMat Is Nothing OrElse secondMat Is Nothing Then
            Return False
        ElseIf firstMat.[Class] = secondMat.[Class] AndAlso firstMat.IfcMaterial = secondMat.IfcMaterial AndAlso firstMat.FullName = secondMat.FullName AndAlso firstMat.EPDNumber = secondMat.EPDNumber Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when the class or the material name is missing. Thickness is optional, and
    ''' full name and EPD number default to empty.
    ''' </summary>
    Private Function GetMaterial(matRow As Row) As MaterialResult
        Dim matClass As String = Nothing
        Dim matName As String = Nothing
        Dim matQty As Datacubist.Simplebim.Developer.Core.DataCube.DataModel.CellValues.MeasureValue = Nothing
        Dim fullName As String = String.Empty
        Dim epdNumber As String = String.Empty

        If matRow.Helper.TryGetString("SELTATOR:MAT:BELONGS_TO_CLASS", matClass) AndAlso matRow.Helper.TryGetString("SELTATOR:MAT:MATERIAL_NAME", matName) Then
            Dim hasThickness As Boolean = False
            If matRow.Helper.TryGetMeasureValue("SELTATOR:MAT:THICKNESS_(CALC)", matQty) Then
                hasThickness = True
            ElseIf matRow.Helper.TryGetMeasureValue("SELTATOR:MAT:THICKNESS_(CALC)", matQty) Then
                hasThickness = True
            End If

            matRow.Helper.TryGetString("SELTATOR:MAT:FULL_NAME_SELTADEX", fullName)
            matRow.Helper.TryGetString("SELTATOR:MAT:EPDNUMBER", epdNumber)

            If hasThickness Then
                Return New MaterialResult(matClass, matName, matQty.Value, String.Empty, Nothing, Nothing, String.Empty, fullName, epdNumber)
            Else
                Return New MaterialResult(matClass, matName, Nothing, String.Empty, Nothing, Nothing, String.Empty, fullName, epdNumber)
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Setting the WithEvents field to Nothing detaches the selection handler, so a disposed form
    ''' no longer reacts to the player.
    ''' </summary>
    Private Sub FormMaterialBrowser_Disposed(sender As Object, e As EventArgs) Handles MyClass.Disposed
        _modelPlayer = Nothing
        _idDic = Nothing
    End Sub

    ''' <summary>
    ''' Setting this navigates the browser. The value must be an absolute URI, or New Uri throws.
    ''' </summary>
    Public Property Url As String
        Get
            Return _url
        End Get
        Set(value As String)
            _url = value
            WbMaterial.Url = New Uri(value)
        End Set
    End Property

    ''' <summary>
    ''' Bypasses the guard in the selection handler, so the player, dictionary and base URL must
    ''' already be set.
    ''' </summary>
    Public Sub SetRowSelection(rows As RowViewCollection)
        ProcessSelection(rows)
    End Sub
End Class
