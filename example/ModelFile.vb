Imports System.Globalization
Imports Datacubist.Simplebim.Developer.Core.DataCube.Identification

''' <summary>
''' The example's own model format: plain text, one record a line, fields separated by ";", "#" starts a
''' comment line. Records: units, table, column (of the table above), row, geometry (of a row above).
''' </summary>
Public Class ModelFile
    ''' <summary>
    ''' Built over the cube passed to the constructor and filled record by record, so it holds
    ''' nothing useful until the constructor has finished.
    ''' </summary>
    Public ReadOnly Property Model As Model
    ''' <summary>The rows by their id in the file.</summary>
    Public ReadOnly Property Rows As New Dictionary(Of String, Row)

    ''' <summary>
    ''' Template.Apply shares this reader. Lines are trimmed before the checks, so an indented "#"
    ''' line is also a comment, and a field can never contain ";".
    ''' </summary>
    Public Shared Function Records(path As String) As IEnumerable(Of String())
        ' ToList reads and splits the whole file at once, so enumerating the result again does not
        ' read the file again.
        Return File.ReadAllLines(path).Select(Function(l) l.Trim()).Where(Function(l) l <> "" AndAlso Not l.StartsWith("#")).
            Select(Function(l) l.Split(";"c).Select(Function(f) f.Trim()).ToArray()).ToList()
    End Function

    ''' <summary>type: a ColumnType name; unit: "Length:Milli" and the like, for measure values.</summary>
    Public Shared Function AddColumn(table As Table, identity As IdentityBase, type As String, unit As String) As ColumnBase
        ' The name is matched ignoring case, so "text" gives ColumnType.Text; an unknown name
        ' throws ArgumentException.
        Dim columnType As ColumnType = [Enum].Parse(GetType(ColumnType), type, True)
        ' A record with only four fields gets Nothing from ElementAtOrDefault(4) and so makes a
        ' column without a unit.
        If unit Is Nothing Then Return table.Columns.Add(identity, columnType)
        ' "Length:Milli" splits into "Length" for the UnitType and "Milli" for the
        ' DimensionalUnitName; a unit without ":" throws IndexOutOfRangeException at kind(1).
        Dim kind = unit.Split(":"c)
        Return table.Columns.Add(identity, columnType, UnitBase.Create([Enum].Parse(GetType(UnitType), kind(0), True), [Enum].Parse(GetType(DimensionalUnitName), kind(1), True)))
    End Function

    Public Sub New(path As String, cube As Cube)
        Model = New Model(cube)
        Dim table As Table = Nothing
        ' Holds each cell as (row, column key, text) until the whole file is read, because a
        ' reference can name a row that comes later.
        Dim cells As New List(Of Tuple(Of Row, String, String))
        For Each record In Records(path)
            ' Every field containing "=" becomes an option. For a row record these are its cells;
            ' for a table record they are identities and classifications.
            Dim options = ReadOptions(record)
            Select Case record(0)
                Case "units" ' units; length=Milli; geometry=Default
                    ' A missing option, such as no "length=" field, throws KeyNotFoundException.
                    Dim prefix = Function(name As String) CType([Enum].Parse(GetType(DimensionalUnitName), options(name), True), DimensionalUnitName)
                    Model.Units.LengthUnit = New LengthUnit(prefix("length"))
                    Model.ReferenceGeometry3D.VolumeUnit = New VolumeUnit(prefix("geometry"))
                Case "table" ' table; key; name[; identities=k,k][; classifications=k,k]; again for more rows
                    cube.Identities.Add(record(1), record(2))
                    ' A later "table" record with a key already seen reuses that table, so the
                    ' columns and rows that follow go on adding to it.
                    table = If(Model.Tables(record(1)), Model.Tables.Add(record(1)))
                    Dim keys As String = Nothing
                    If options.TryGetValue("identities", keys) Then
                        For Each key In keys.Split(","c)
                            ' Each listed key is used as both its own identity key and its name.
                            table.Identities.Add(cube.Identities.Add(key, key))
                        Next
                    End If
                    If options.TryGetValue("classifications", keys) Then
                        For Each key In keys.Split(","c)
                            table.Classifications.Add(cube.Classifications.Add(key, key, String.Empty, False))
                        Next
                    End If
                Case "column" ' column; key; name; type[; Length:Milli]
                    ' A column or row record that comes before any table record finds table
                    ' Nothing and throws NullReferenceException.
                    AddColumn(table, cube.Identities.Add(record(1), record(2)), record(3), record.ElementAtOrDefault(4))
                Case "row" ' row; id[; column key=value]...
                    Dim row = table.Rows.Add()
                    ' A duplicate row id throws ArgumentException, because rows are looked up by
                    ' id later.
                    Rows.Add(record(1), row)
                    ' "row; w1; NAME=Wall" adds (w1's row, "NAME", "Wall"); its value is parsed
                    ' only after all records are read.
                    cells.AddRange(options.Select(Function(o) Tuple.Create(row, o.Key, o.Value)))
                Case "geometry" ' geometry; row id; box=x,y,z,x,y,z[; surface=x,y,z x,y,z x,y,z | ...]
                    ' The row must appear above this record. The actor is added to the model's
                    ' geometry, and its key is linked to that row.
                    Rows(record(1)).ReferenceGeometry3D.ActorKeys.Add(Model.ReferenceGeometry3D.Actors.Add(ReadActor(options)))
            End Select
        Next
        ' References may point at rows further down, so cells are filled once every row is there.
        For Each cell In cells
            ' The column is found by key on the row's own table, and the text is parsed according
            ' to that column's type.
            cell.Item1.Cells.Add(cell.Item2, ReadValue(cell.Item1.Table.Columns(cell.Item2), cell.Item3))
        Next
    End Sub

    Private Shared Function ReadOptions(record As String()) As Dictionary(Of String, String)
        ' The split is at the first "=", so "box=0,0,0,1,1,1" gives key "box" with the rest kept
        ' whole; repeating a key in one record throws ArgumentException.
        Return record.Where(Function(f) f.Contains("=")).ToDictionary(Function(f) f.Substring(0, f.IndexOf("="c)).Trim(), Function(f) f.Substring(f.IndexOf("="c) + 1).Trim())
    End Function

    ''' <summary>References are written @id, lists of them @id,@id.</summary>
    Private Function ReadValue(column As ColumnBase, text As String) As Object
        Select Case column.ColumnType
            Case ColumnType.Text : Return text
            Case ColumnType.Boolean : Return Boolean.Parse(text)
            ' "@w2" looks up Rows("w2"), so the target row must exist in the file; an unknown id
            ' throws KeyNotFoundException.
            Case ColumnType.Reference : Return Rows(text.TrimStart("@"c)).Reference
            Case ColumnType.ReferenceList : Return New ReferenceValueList(text.Split(","c).Select(Function(id) Rows(id.Trim().TrimStart("@"c)).Reference).ToArray())
            ' Every other column type is read as a number in invariant culture, so "1.5" is the
            ' only accepted form and "1,5" fails.
            Case Else : Return Double.Parse(text, CultureInfo.InvariantCulture)
        End Select
    End Function

    Private Shared Function ReadActor(options As Dictionary(Of String, String)) As Actor3D
        Dim numbers = Function(text As String) text.Split(","c).Select(Function(n) Double.Parse(n, CultureInfo.InvariantCulture)).ToArray()
        ' The six numbers are, in order, XMin, YMin, ZMin, XMax, YMax, ZMax; fewer than six throws
        ' IndexOutOfRangeException.
        Dim box = numbers(options("box"))
        Dim actor As New Actor3D With {.AABB = New AxisAlignedBoundingBox With {.XMin = box(0), .YMin = box(1), .ZMin = box(2), .XMax = box(3), .YMax = box(4), .ZMax = box(5)}}
        Dim surface As String = Nothing
        If options.TryGetValue("surface", surface) Then
            For Each triangle In surface.Split("|"c)
                ' Vertices are separated by spaces and each is "x,y,z". Only the first three
                ' vertices are used, and the normals are left unset.
                Dim v = triangle.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) numbers(p)).Select(Function(p) New Vertex3DWithNormal With {.X = p(0), .Y = p(1), .Z = p(2)}).ToArray()
                actor.LargestSurface.Triangles.Add(New Triangle3DWithNormals With {.Vertex1 = v(0), .Vertex2 = v(1), .Vertex3 = v(2)})
            Next
        End If
        Return actor
    End Function
End Class
