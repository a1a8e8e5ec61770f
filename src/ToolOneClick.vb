Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports Datacubist.Simplebim.Developer.Core
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.Simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.Simplebim.Developer.Core.DataCube.Layers
Imports Datacubist.Simplebim.Developer.Core.Units
Imports Datacubist.Simplebim.Editor.Core.Common
Imports Datacubist.Simplebim.Editor.Desktop.Common

''' <summary>
''' The one-click command, shown in the ribbon: logs in to the calculation service, sends the merged SeltaDex
''' materials, waits for the results, writes them into the model as groups of SELTATOR:CLASSIFICATION:RESULTS
''' and opens the material details window on the host's player. A failed step has shown its dialog and ends it.
''' </summary>
Public Class ToolOneClick
    Implements ITemplateModule2

    ' The same quantities are sent and matched, and full name and EPD number take part in the match.
    Private Const IfcQuantities As Boolean = False
    Private Const EPDNumberAndFullNameTest As Boolean = True

    ''' <summary>
    ''' Set only by WriteResults once the results are in the model, and reported by both
    ''' ModelChanged and ModelViewChanged. A run that stops at a failed step therefore reports no
    ''' change.
    ''' </summary>
    Private _changed As Boolean

    ''' <summary>
    ''' Reads the upload reply's JSON. A DataMember without a Name uses the field name, so these
    ''' fields must be spelled exactly like the JSON keys.
    ''' </summary>
    <DataContract()>
    Private Class UploadResult
        <DataMember()>
        Public fileToken As String
        <DataMember()>
        Public securityToken As String
    End Class

    Public ReadOnly Property Guid As Guid Implements IDescribable.Guid
        Get
            Return New Guid("5D1C0E57-3F59-4C0B-9E55-7B3E0F2A8C41")
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IDescribable.Name
        Get
            Return "SeltaDex® One Click"
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IDescribable.Description
        Get
            Return "This tool sends the SeltaDex® materials to the calculation service and shows its results"
        End Get
    End Property

    Public ReadOnly Property Image As Bitmap Implements IDescribable.Image
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements IUsable.Enabled
        Get
            Return True
        End Get
    End Property

    Public Sub Apply(modelView As ModelView) Implements ITemplateModule2.Apply
        ' Settings are read again on every Apply. The URLs go into OptimiWebServiceAPI's shared
        ' state before any call below uses them.
        Dim settings = ReadSettings()
        OptimiWebServiceAPI.ApiUrlLogin = settings.loginUrl
        OptimiWebServiceAPI.ApiUrlBase = settings.postUrl

        Dim userName As String = String.Empty
        Dim password As String = String.Empty
        Dim login As OptimiWebServiceAPI.LoginResult = Nothing
        ' The Boolean result is not read; if nothing is filled in, the empty strings go on to
        ' TryLogin.
        OptimiWebServiceAPI.TryGetSettings(userName, password)
        ' Each Try call returns False on failure, and Apply then returns at once: no files are
        ' read back and the model is left untouched.
        If Not OptimiWebServiceAPI.TryLogin(login, userName, password, settings) Then Return

        ' Working files live under the temp folder's SeltaDex folder. CreateDirectory does nothing
        ' when the folder exists, and each run overwrites materials.csv and results.csv.
        Dim folder = Path.Combine(Path.GetTempPath(), "SeltaDex")
        Directory.CreateDirectory(folder)
        Dim materialsFile = Path.Combine(folder, "materials.csv")
        WriteMaterials(modelView, materialsFile)

        Dim reply As String = Nothing
        Dim parameters As New Specialized.NameValueCollection From {{"applicationId", "IFC"}, {"importMapperId", "IFCFromSimpleBIM"}}
        ' The CSV is posted under the form field "file" together with the two parameters; on
        ' success, reply holds the JSON read next.
        If Not OptimiWebServiceAPI.TryAddModel(parameters, materialsFile, "materials.csv", "file", "text/csv", login, settings, reply) Then Return
        ' A key missing from the JSON leaves its field Nothing, and that Nothing is then passed on
        ' to TryGetResults.
        Dim tokens = DirectCast(New DataContractJsonSerializer(GetType(UploadResult)).ReadObject(New MemoryStream(Text.Encoding.UTF8.GetBytes(reply))), UploadResult)

        Dim resultsFile = Path.Combine(folder, "results.csv")
        Dim responseCode As Integer
        ' The two tokens from the upload identify the job whose results are fetched into
        ' resultsFile.
        If Not OptimiWebServiceAPI.TryGetResults(settings, tokens.fileToken, tokens.securityToken, resultsFile, login, True, responseCode) Then Return

        ' The results must be written first, because the material window needs the map from row to
        ' material id.
        Dim ids = WriteResults(modelView.Model, resultsFile)
        Broker.Player.PickSolver = New MaterialPickSolver("SeltaDex® Materials", "Selects the SeltaDex® material rows of the picked objects")
        ' The window gets the details URL, the login's access token and the ids, and is shown
        ' owned by Broker.Frame.
        Call New FormMaterialBrowser(Broker.Player, settings.materialDetailsUrl, login.access_token, ids).Show(Broker.Frame)
    End Sub

    ''' <summary>The [OneClick] section of SeltaDex.ini, whose keys are the field names of OneClickSettings.</summary>
    Private Shared Function ReadSettings() As OneClickSettings
        ' Left empty when the INI file or its section is missing, so every field then keeps its
        ' default.
        Dim configuration As New ModuleConfiguration()
        Tools.TryReadConfigurationFromIniFile(My.Application.Info.DirectoryPath & "\SeltaDex.ini", "OneClick", configuration)
        ' OneClickSettings is a structure. Holding it as ValueType boxes it once, so
        ' FieldInfo.SetValue changes that one box; with a typed variable, each SetValue would
        ' change a temporary copy and the values would be lost.
        Dim settings As ValueType = New OneClickSettings()
        For Each field In GetType(OneClickSettings).GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Dim value As String = Nothing
            ' Only non-public instance fields are matched, by exact name. Convert.ChangeType uses
            ' the current culture, and text that does not convert throws.
            If configuration.TryGetValue(field.Name, value) Then field.SetValue(settings, Convert.ChangeType(value, field.FieldType))
        Next
        Return DirectCast(settings, OneClickSettings)
    End Function

    ''' <summary>
    ''' Reads every row of SELTATOR:MAT, merges equal materials and writes one CSV line for each. A thickness
    ''' of 0 is a missing one and is sent empty.
    ''' </summary>
    Private Shared Sub WriteMaterials(modelView As ModelView, filePath As String)
        Dim table As New MaterialTableViewSeltaDex(modelView, modelView.Model.Tables("SELTATOR:MAT"))
        ' Each column classified SELTATOR:CLASSIFICATION:ADDITIONAL adds one CSV column, headed by
        ' its name, after the fixed ones.
        Dim additionalColumns = table.InScopeColumns.Where(Function(c) c.ModelColumn.Classifications.Contains("SELTATOR:CLASSIFICATION:ADDITIONAL")).ToList()
        Dim materials As New List(Of MaterialSeltaDex)
        For Each row In table.InScopeRows
            Dim material As New MaterialSeltaDex(row, additionalColumns, IfcQuantities)
            ' The first material equal to this one absorbs it through Add, so lines keep the order
            ' of first appearance; three rows with two equal materials give two lines.
            Dim same = materials.FirstOrDefault(Function(m) m.Equals(material))
            If same Is Nothing Then materials.Add(material) Else same.Add(material)
        Next

        Dim lines As New List(Of String) From {ToCsv({"class", "material", "full name", "EPD number", "quantity type", "quantity", "area", "thickness", "composite", "structural", "solidity", "types", "roles"}.Concat(additionalColumns.Select(Function(c) c.Name)))}
        For Each m In materials
            ' Numbers are written in invariant culture and Booleans as "True" or "False"; the
            ' thirteen values follow the header order above.
            Dim values = {m.Class, m.IfcMaterial, m.FullName, m.EPDNumber, m.QtyType, Number(m.Quantity), Number(m.Area), If(m.Thickness = 0, "", Number(m.Thickness)), m.Composite.ToString, m.Structural.ToString, Number(m.Solidity),
                Joined(m.TypeResolved, m.Type), Joined(m.RoleResolved, m.Role)}
            ' When AdditionalDataResolved is Nothing, the ?( ) gives Nothing, and Joined falls
            ' back to the single value.
            Dim additional = additionalColumns.Select(Function(c) Joined(m.AdditionalDataResolved?(c.Name), m.AdditionalData(c.Name)))
            lines.Add(ToCsv(values.Concat(additional)))
        Next
        File.WriteAllLines(filePath, lines)
    End Sub

    ''' <summary>
    ''' Replaces the result groups with one group a result line, holding the material rows that it belongs to,
    ''' and returns the material id of each of those rows.
    ''' </summary>
    Private Function WriteResults(model As Model, filePath As String) As Dictionary(Of Row, String)
        Dim category = model.Cube.Classifications.Add("SELTATOR:CLASSIFICATION:RESULTS", "SeltaDex Results", "Results of the SeltaDex® calculation", False)
        ' Removes only the groups whose Category is the very object returned above, then refills
        ' them from this file.
        model.ObjectGroups.RemoveAll(Function(g) g.Category Is category)
        Dim ids As New Dictionary(Of Row, String)
        Using parser As New FileIO.TextFieldParser(filePath) With {.Delimiters = {","}, .HasFieldsEnclosedInQuotes = True}
            ' Skips the header line.
            parser.ReadFields()
            While Not parser.EndOfData
                ' Fields are read by position: 0 class, 1 material, 2 thickness, 3 full name, 4
                ' EPD number, 5 status, 6 absolute, 7 by volume, 8 details.
                Dim f = parser.ReadFields()
                ' The thickness was sent in millimetres; the name shows it in the model's length unit.
                Dim thickness = Number(f(2))
                ' An empty thickness stays Nothing; "20" with metres as the model's length unit
                ' becomes 0.02.
                If thickness.HasValue Then thickness = Application.UnitUtility.ConvertMeasureValue(thickness.Value, New LengthUnit(DimensionalUnitName.Milli), model.Units.LengthUnit)
                Dim result As New MaterialResult(f(0), f(1), thickness, f(5), Number(f(6)), Number(f(7)), f(8), f(3), f(4))
                Dim rows = result.GetRows(model, IfcQuantities, EPDNumberAndFullNameTest)
                Dim group As New ObjectGroup(category, result.Name(model.Units.LengthUnit), rows)
                ' The CO2 values are set only when the result has them, while Status is always
                ' set.
                If result.HasAbsolute Then group.Values("CO2") = result.Absolute
                If result.HasByVolume Then group.Values("CO2 intensity") = result.ByVolume
                group.Values("Status") = result.Status.ToString()
                model.ObjectGroups.Add(group)
                For Each row In rows
                    ' Rows of a result with no details get no id, and a row in several results
                    ' keeps the id of the last one.
                    If Not String.IsNullOrEmpty(result.Details) Then ids(row) = result.Details
                Next
            End While
        End Using
        ' Set only after every line has been read. If parsing throws partway, the old groups are
        ' already gone and some new ones added, yet the changed flags stay False.
        _changed = True
        Return ids
    End Function

    ''' <summary>The values collected by merging, or the single value when nothing was merged.</summary>
    Private Shared Function Joined(resolved As List(Of String), value As String) As String
        ' A resolved list {"A","B"} gives "A|B".
        Return If(resolved Is Nothing, value, String.Join("|", resolved))
    End Function

    Private Shared Function Number(value As Double) As String
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Number(text As String) As Double?
        ' Nothing and "" both give Nothing. Any other text must be an invariant-culture number, or
        ' Double.Parse throws FormatException.
        If String.IsNullOrEmpty(text) Then Return Nothing
        Return Double.Parse(text, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ToCsv(fields As IEnumerable(Of String)) As String
        ' A field containing a comma, a quote, CR or LF is quoted with inner quotes doubled, so a
        ' "b" is written as "a ""b"""; a Nothing field throws NullReferenceException.
        Return String.Join(",", fields.Select(Function(f) If(f.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0, f, """" & f.Replace("""", """""") & """")))
    End Function

    Public ReadOnly Property ModelChanged As Boolean Implements ITemplateModule2.ModelChanged
        Get
            Return _changed
        End Get
    End Property

    Public ReadOnly Property ModelViewChanged As Boolean Implements ITemplateModule2.ModelViewChanged
        Get
            Return _changed
        End Get
    End Property

    Public ReadOnly Property ReferenceGeometryChanged As Boolean Implements ITemplateModule2.ReferenceGeometryChanged
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Reported as not undoable even when the run has replaced the result groups.
    ''' </summary>
    Public ReadOnly Property IsUndoable As Boolean Implements ITemplateModule2.IsUndoable
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property OldNames As ReadOnlyCollection(Of String) Implements ITemplateModule2.OldNames
        Get
            Return New List(Of String)().AsReadOnly
        End Get
    End Property
End Class
