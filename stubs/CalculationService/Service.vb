' Stand-in for the calculation service (not the real one): a small HTTP server on 127.0.0.1 for one user.
' It logs the user in, takes the materials file as multipart form data and computes each material line's CO2
' from its quantity with the factors in factors.csv. Results are "not ready" (404) on the first poll.
Imports System.Globalization
Imports System.Net
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports Microsoft.VisualBasic.FileIO

Public Module Program
    ''' <summary>Usage: CalculationService PORT USERNAME PASSWORD</summary>
    Sub Main(args As String())
        Dim service As New Service(CInt(args(0)), args(1), args(2))
        service.Start()
        Console.WriteLine($"Calculation service stand-in on http://127.0.0.1:{args(0)}/ for {args(1)}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

<DataContract>
Public Class Credentials
    <DataMember> Public username As String
    <DataMember> Public password As String
End Class

<DataContract>
Public Class Token
    <DataMember> Public username As String
    <DataMember> Public roles As String()
    <DataMember> Public token_type As String
    <DataMember> Public access_token As String
    <DataMember> Public expires_in As String
    <DataMember> Public refresh_token As String
End Class

<DataContract>
Public Class Upload
    <DataMember> Public fileToken As String
    <DataMember> Public securityToken As String
End Class

''' <summary>An uploaded materials file, its form fields and the results computed from it.</summary>
Public Class Job
    Public Property Fields As New Dictionary(Of String, String)
    Public Property Materials As String
    Public Property SecurityToken As String
    Public Property Polls As Integer
    Public Property Results As String
End Class

Public Class Service
    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _userName, _password As String
    Private ReadOnly _accessTokens As New HashSet(Of String)
    Private ReadOnly _factors As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The uploaded jobs by file token.</summary>
    Public ReadOnly Property Jobs As New Dictionary(Of String, Job)

    Public Sub New(port As Integer, userName As String, password As String)
        _listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        _userName = userName
        _password = password
        For Each line In ReadCsv(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "factors.csv"))).Skip(1)
            _factors(line(0)) = line
        Next
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim thread As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        thread.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Sub Serve()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception When Not _listener.IsListening
                Return
            End Try
            SyncLock Jobs
                Try
                    Select Case context.Request.Url.AbsolutePath
                        Case "/login" : Login(context)
                        Case "/upload" : Receive(context)
                        Case "/results" : SendResults(context)
                        Case "/details" : Reply(context, 200, $"<html><body>Material {WebUtility.HtmlEncode(context.Request.QueryString("id"))}</body></html>", "text/html")
                        Case Else : Reply(context, 404, "No such page")
                    End Select
                Catch ex As Exception
                    Reply(context, 500, ex.Message)
                End Try
            End SyncLock
        End While
    End Sub

    Private Shared Sub Reply(context As HttpListenerContext, status As Integer, body As String, Optional contentType As String = "text/plain")
        Dim bytes = Encoding.UTF8.GetBytes(body)
        context.Response.StatusCode = status
        context.Response.ContentType = contentType & "; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.KeepAlive = False
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Shared Function Json(Of T)(value As T) As String
        Using stream As New MemoryStream
            Call New DataContractJsonSerializer(GetType(T)).WriteObject(stream, value)
            Return Encoding.UTF8.GetString(stream.ToArray())
        End Using
    End Function

    Private Sub Login(context As HttpListenerContext)
        Dim credentials = DirectCast(New DataContractJsonSerializer(GetType(Credentials)).ReadObject(context.Request.InputStream), Credentials)
        If credentials.username <> _userName OrElse credentials.password <> _password Then
            Reply(context, 403, "Wrong username or password")
            Return
        End If
        Dim token As New Token With {.username = _userName, .roles = {"user"}, .token_type = "Bearer", .access_token = Guid.NewGuid().ToString("N"), .expires_in = "3600", .refresh_token = Guid.NewGuid().ToString("N")}
        _accessTokens.Add(token.access_token)
        Reply(context, 200, Json(token), "application/json")
    End Sub

    Private Function Authorized(context As HttpListenerContext) As Boolean
        Dim header = If(context.Request.Headers("Authorization"), "")
        Return header.StartsWith("Bearer ") AndAlso _accessTokens.Contains(header.Substring(7))
    End Function

    ''' <summary>Takes the multipart form: its fields, and the materials file under the field "file".</summary>
    Private Sub Receive(context As HttpListenerContext)
        If Not Authorized(context) Then
            Reply(context, 401, "Unauthorized")
            Return
        End If
        Dim boundary = "--" & context.Request.ContentType.Split({"boundary="}, StringSplitOptions.None)(1)
        Dim body = New StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd()
        Dim job As New Job With {.SecurityToken = Guid.NewGuid().ToString("N")}
        For Each part In body.Split({boundary}, StringSplitOptions.None).Skip(1).Where(Function(p) Not p.StartsWith("--"))
            Dim headerEnd = part.IndexOf(vbCrLf & vbCrLf)
            Dim name = part.Substring(0, headerEnd).Split(""""c)(1)
            Dim content = part.Substring(headerEnd + 4, part.Length - headerEnd - 6)
            If name = "file" Then job.Materials = content Else job.Fields(name) = content
        Next
        If job.Materials Is Nothing Then
            Reply(context, 400, "No materials file")
            Return
        End If
        job.Results = Compute(job.Materials)
        Dim fileToken = Guid.NewGuid().ToString("N")
        Jobs.Add(fileToken, job)
        Reply(context, 200, Json(New Upload With {.fileToken = fileToken, .securityToken = job.SecurityToken}), "application/json")
    End Sub

    Private Sub SendResults(context As HttpListenerContext)
        If Not Authorized(context) Then
            Reply(context, 401, "Unauthorized")
            Return
        End If
        Dim job As Job = Nothing
        If Not Jobs.TryGetValue(If(context.Request.QueryString("fileToken"), ""), job) OrElse job.SecurityToken <> context.Request.QueryString("securityToken") Then
            Reply(context, 410, "No such job")
        ElseIf job.Polls = 0 Then
            job.Polls += 1
            Reply(context, 404, "Not ready yet")
        Else
            job.Polls += 1
            Reply(context, 200, job.Results, "text/csv")
        End If
    End Sub

    ''' <summary>
    ''' One result line a material line: absolute CO2 = quantity x the factor of its quantity type (M3, M2 or
    ''' COUNT), by volume = the factor per m3; UNIDENTIFIED for a material without factors.
    ''' </summary>
    Private Function Compute(materials As String) As String
        Dim lines = ReadCsv(materials)
        Dim column = Function(name As String) Array.IndexOf(lines(0), name)
        Dim results As New List(Of String) From {"class,material,thickness,full name,EPD number,status,absolute,by volume,details"}
        For Each line In lines.Skip(1)
            Dim material = line(column("material"))
            Dim factors As String() = Nothing
            Dim status = "UNIDENTIFIED", absolute = "", byVolume = "", id = ""
            If material = "[NO MATERIAL]" Then
                status = "IGNORED"
            ElseIf _factors.TryGetValue(material, factors) Then
                Dim factor = factors(2 + Array.IndexOf({"M3", "M2", "COUNT"}, line(column("quantity type"))))
                status = "SUCCESS"
                absolute = (Number(line(column("quantity"))) * Number(factor)).ToString(CultureInfo.InvariantCulture)
                byVolume = factors(2)
                id = factors(1)
            End If
            results.Add(ToCsv({line(column("class")), material, line(column("thickness")), line(column("full name")), line(column("EPD number")), status, absolute, byVolume, id}))
        Next
        Return String.Join(vbCrLf, results) & vbCrLf
    End Function

    Private Shared Function Number(text As String) As Double
        Return Double.Parse(text, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ReadCsv(text As String) As List(Of String())
        Dim lines As New List(Of String())
        Using parser As New TextFieldParser(New StringReader(text)) With {.Delimiters = {","}, .HasFieldsEnclosedInQuotes = True}
            While Not parser.EndOfData
                lines.Add(parser.ReadFields())
            End While
        End Using
        Return lines
    End Function

    Private Shared Function ToCsv(fields As IEnumerable(Of String)) As String
        Return String.Join(",", fields.Select(Function(f) If(f.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0, f, """" & f.Replace("""", """""") & """")))
    End Function
End Class
