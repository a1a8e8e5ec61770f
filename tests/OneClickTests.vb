Imports System.IO
Imports Datacubist.Simplebim.Developer.Desktop.Players
Imports Datacubist.Simplebim.Editor.Core.Common
Imports Datacubist.Simplebim.Editor.Desktop.Common

''' <summary>Jobs 5-13 through the one-click command against the calculation service stand-in.</summary>
Public Class OneClickTests
    Implements IClassFixture(Of ServiceFixture)

    ''' <summary>
    ''' An IClassFixture is created once for the class, so every test reads the same single run of
    ''' the one-click command and the same service job.
    ''' </summary>
    Private ReadOnly _fixture As ServiceFixture

    Public Sub New(fixture As ServiceFixture)
        _fixture = fixture
    End Sub

    Private Function Lines() As List(Of String)
        Return _fixture.Service.Jobs.Values.First().Materials.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).ToList()
    End Function

    Private Function Group(name As String) As ObjectGroup
        ' Single throws on zero or duplicate names, so each lookup also proves that the group name
        ' is unique.
        Return _fixture.Sample.Model.ObjectGroups.Single(Function(g) g.Name = name)
    End Function

    <Fact>
    Public Sub SendsOneLinePerMergedMaterialWithItsParameters()
        ' The job stays single because the wrong-password run in another test posts no job.
        Dim job = _fixture.Service.Jobs.Values.Single()
        Assert.Equal("IFC", job.Fields("applicationId"))
        ' Fourteen fixed columns come first, followed by the additional text columns Name, Fire
        ' Rating and PredefinedType.
        Assert.Equal("class,material,full name,EPD number,quantity type,quantity,area,thickness,composite,structural,solidity,types,roles,Name,Fire Rating,PredefinedType", Lines()(0))
        ' The brick line sends M3 with 2.95, its calculated volume in m³, and 29.5, its calculated
        ' area in m². Thickness is sent in mm as 100, and an empty field ends the line where the
        ' brick has no PredefinedType.
        Assert.Contains("EXTERNAL WALL,Brick,,,M3,2.95,29.5,100,False,True,-1,,,Facade wall,EI60,", Lines())
        ' 19 rows, of which the two windows and the partition's two gypsum layers merge.
        Assert.Equal(1 + 17, Lines().Count)
    End Sub

    <Fact>
    Public Sub MergesEqualMaterialsSummingQuantityAndArea()
        ' The two windows merge into one line whose quantity and area are both the summed area of
        ' 2.95 m².
        Assert.Contains("Window,Glass|Aluminium,,,M2,2.95,2.95,,True,False,-1,,,Window,,", Lines())
        ' Two 13 mm gypsum layers merge into one line: 28 m² × 0.013 m = 0.364 m³.
        Assert.Contains("INTERNAL WALL,Gypsum board,,,M3,0.364,28,13,False,False,-1,,,Partition,,", Lines())
        ' A row without quantity is sent as one piece.
        Assert.Contains("Door Type,Oak,,,COUNT,1,0,,False,False,-1,,,Oak door,,", Lines())
    End Sub

    <Fact>
    Public Sub PollsUntilTheResultsAreReady()
        Dim job = _fixture.Service.Jobs.Values.Single()
        Assert.Equal(2, job.Polls)
        ' The result body is written verbatim to SeltaDex\results.csv under the temp folder.
        Assert.Equal(job.Results, File.ReadAllText(Path.Combine(Path.GetTempPath(), "SeltaDex", "results.csv")))
        Assert.True(Datacubist.Simplebim.Developer.Core.Application.Progress.CurrentPosition >= 100)
        ' A successful run shows no dialog, so any failure dialog here would mean a step went
        ' wrong.
        Assert.Empty(_fixture.Dialogs)
    End Sub

    <Fact>
    Public Sub WritesOneResultGroupPerResultLine()
        ' There is one group per result line, matching the 17 material lines sent.
        Assert.Equal(17, _fixture.Sample.Model.ObjectGroups.Count)
        ' Group names are class / material / thickness, with the thickness in mm when the material
        ' has one.
        Dim brick = Group("EXTERNAL WALL / Brick / 100mm")
        Assert.Equal("Brick", Text(brick.Rows.Single(), "MATERIAL_NAME"))
        Assert.Equal(1328.0, brick.Values("CO2"))
        Assert.Equal(450.0, brick.Values("CO2 intensity"))
        Assert.Equal("Success", brick.Values("Status"))
        ' The merged window's group holds both source rows, so selecting it selects both windows.
        Assert.Equal(2, Group("Window / Glass|Aluminium").Rows.Count)
        Assert.Equal("Ignored", Group("Column / [NO MATERIAL]").Values("Status"))
        Assert.Equal("Unidentified", Group("WALL COVERING / Spruce panel").Values("Status"))
        ' An unidentified material carries a status but no CO2 value at all, rather than a zero.
        Assert.False(Group("WALL COVERING / Spruce panel").Values.ContainsKey("CO2"))
    End Sub

    <Fact>
    Public Sub PickingAnObjectSelectsItsMaterialRowsAndTheWindowFollows()
        Dim pick = Function(id As String, style As PickDataStyle)
                       Dim candidate As RowView = Nothing
                       _fixture.View.TryGetFilteredInRow(_fixture.Sample.Rows(id).Reference, candidate)
                       ' Broker.Player is the fixture's player over its view, and the open
                       ' material browser follows the pick.
                       Return Broker.Player.Pick(New RowViewCollection(candidate), style)
                   End Function

        Dim partition = pick("W_INT", PickDataStyle.Grouped)
        ' The partition expands to three material rows, and Gypsum board is counted twice under
        ' its name.
        Assert.Equal("SeltaDex Materials : 3", partition.Caption)
        Assert.Equal("2", partition.Sections.Single().Items("Gypsum board"))
        Assert.False(Broker.Player.PickSolver.IsSingleObject)
        ' With several materials picked, the browser shows the fallback text and a blank page.
        Assert.Equal("No material details were found.", _fixture.Browser().Text)
        Assert.Equal("about:blank", _fixture.Browser().Url)

        Assert.Equal("SeltaDex Materials : Concrete", pick("S1", PickDataStyle.Grouped).Caption)
        Assert.Equal("Concrete", _fixture.Browser().Text)
        ' The token is taken after the last "=", which is the value of bearerToken.
        Dim token = _fixture.Browser().Url.Split("="c).Last()
        ' The URL is rebuilt with the live port, so the assertion covers the path, the material id
        ' M-1001 and the parameter order.
        Assert.Equal($"http://127.0.0.1:{New Uri(_fixture.Browser().Url).Port}/details?id=M-1001&bearerToken={token}", _fixture.Browser().Url)
        ' A 32-character token, the same length as a hexadecimal GUID without dashes, arrives
        ' through the URL.
        Assert.Equal(32, token.Length)

        ' The steel column's result is ignored and carries no material id.
        Assert.Equal("SeltaDex Materials : [NO MATERIAL]", pick("C1", PickDataStyle.Grouped).Caption)
        Assert.Equal("No material details were found.", _fixture.Browser().Text)
        Assert.Equal("about:blank", _fixture.Browser().Url)

        Dim compact = pick("S1", PickDataStyle.Compact)
        Assert.Equal({"Identification", "Measure Values"}, compact.Sections.Select(Function(s) s.Caption))
        ' The compact style lists the slab's own quantities: 25 m³ is the slab's net volume.
        Assert.Equal("25 m³", compact.Sections(1).Items("Net Volume"))
    End Sub

    <Fact>
    Public Sub TheWindowNamesNoMaterialForRowsOfAnotherTableOrWithoutClass()
        ' A private model keeps the class edit below out of the shared fixture.
        Dim sample = Populate(SamplePath)
        Dim view As New ModelView(sample.Model)
        Dim rowView = Function(row As Row)
                          Dim result As RowView = Nothing
                          view.TryGetFilteredInRow(row.Reference, result)
                          Return result
                      End Function
        Dim wall = rowView(sample.Rows("W_EXT"))
        Dim brick = rowView(MaterialRows(sample)(0))
        Dim wool = rowView(MaterialRows(sample)(1))
        Dim ids As New Dictionary(Of Row, String) From {{wall.ModelRow, "M-1"}, {brick.ModelRow, "M-2"}}
        ' The base URL ends at "details?id", and the browser appends "=" and the id. The token
        ' follows as bearerToken.
        Using browser As New FormMaterialBrowser(New SingleModelPlayer(view), "http://127.0.0.1/details?id", "token", ids)
            browser.SetRowSelection(New RowViewCollection(wall))
            Assert.Equal("http://127.0.0.1/details?id=M-1&bearerToken=token", browser.Url)
            ' A row from the object table loads its id's page, but the text names no material.
            Assert.Equal("", browser.Text)

            ' Blanking the wool's class leaves a selection for which the browser loads nothing.
            wool.ModelRow.Cells.Add("SELTATOR:MAT:BELONGS_TO_CLASS", "")
            browser.SetRowSelection(New RowViewCollection({brick, wool}))
            Assert.Equal("about:blank", browser.Url)
            Assert.Equal("No material details were found.", browser.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TheTableViewShowsEveryColumnAndRow()
        Dim table = _fixture.Sample.Model.Tables("SELTATOR:MAT")
        Dim view As New MaterialTableViewSeltaDex(_fixture.View, table)
        Assert.Equal(table.Columns.Count(), view.InScopeColumns.Count)
        Assert.Equal(19, view.InScopeRows.Count)
        ' Each row view reports the material view itself as its table, so the rows work with that
        ' view and not a generic one.
        Assert.All(view.InScopeRows, Sub(r) Assert.Same(view, r.Table))
    End Sub

    Private Function Settings() As OneClickSettings
        ' failedLoginUrl is the link shown on a rejected login, and errorUrl is the link shown on
        ' other failures.
        Return New OneClickSettings With {.getUrl = _fixture.Url & "results", .errorUrl = _fixture.Url & "help?topic=error", .failedLoginUrl = _fixture.Url & "help?topic=login",
            .errorMessage = "Sending the materials failed. Open this link to access the report."}
    End Function

    Private Shared Function LinkUrl(dialog As Form) As String
        ' The link target is read from the private _url field. Renaming that field makes GetField
        ' return Nothing and these tests throw.
        Return CStr(GetType(frmFail).GetField("_url", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(dialog))
    End Function

    <Fact>
    Public Sub LoginKeepsTheCredentialsAndAWrongPasswordShowsTheFailedLoginLink()
        ' Kept credentials go to a new temp settings file.
        Datacubist.Simplebim.Editor.Core.Common.Settings.FilePath = Path.GetTempFileName()
        OptimiWebServiceAPI.ApiUrlLogin = _fixture.Url & "login"
        Dim login As OptimiWebServiceAPI.LoginResult = Nothing
        Assert.True(OptimiWebServiceAPI.TryLogin(login, "anna", "secret", Settings()))
        Assert.Equal("Bearer", login.token_type)
        Dim userName As String = Nothing, password As String = Nothing
        ' TryGetSettings reads back what TryLogin stored, so the login both authenticates and
        ' keeps the credentials.
        OptimiWebServiceAPI.TryGetSettings(userName, password)
        Assert.Equal({"anna", "secret"}, {userName, password})

        Dim player = Broker.Player
        Dim jobs = _fixture.Service.Jobs.Count
        Dim dialog = Assert.Single(_fixture.RunCommand(New ModelView(Populate(SamplePath).Model), "wrong"))
        ' RunCommand replaces Broker.Player, so the fixture's player is put back for the other
        ' tests' picks.
        Broker.Player = player
        ' A rejected login shows the response in the caption without the usual "Automated data
        ' sending failed" prefix.
        Assert.Equal("(403): Wrong username or password", dialog.Text)
        Assert.Equal(_fixture.Url & "help?topic=login", LinkUrl(dialog))
        ' An unchanged job count proves that nothing is uploaded after a failed login.
        Assert.Equal(jobs, _fixture.Service.Jobs.Count)
    End Sub

    <Fact>
    Public Sub AFinalErrorCodeStopsThePolling()
        OptimiWebServiceAPI.ApiUrlLogin = _fixture.Url & "login"
        Dim login As OptimiWebServiceAPI.LoginResult = Nothing
        OptimiWebServiceAPI.TryLogin(login, "anna", "secret", Settings())
        Dim responseCode As Integer
        Using watcher As New DialogWatcher
            ' Unknown job ids get a 410, which ends polling at once. The call returns False and
            ' reports the code through the out argument.
            Assert.False(OptimiWebServiceAPI.TryGetResults(Settings(), "unknown", "unknown", Path.GetTempFileName(), login, False, responseCode))
            Dim dialog = Assert.Single(watcher.Dialogs)
            Assert.Equal("Automated data sending failed ((410): No such job)", dialog.Text)
            ' The error link carries the login's access token as bearerToken.
            Assert.Equal($"{_fixture.Url}help?topic=error&bearerToken={login.access_token}", LinkUrl(dialog))
        End Using
        Assert.Equal(410, responseCode)
    End Sub

End Class
