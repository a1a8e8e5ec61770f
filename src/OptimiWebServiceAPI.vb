' Talks to a results web service over HTTP, using JSON for login and multipart form data for
' uploads. TryLogin posts credentials to ApiUrlLogin and fills a LoginResult. That result's token
' type and access token then authorise TryAddModel, which uploads a model file to ApiUrlBase, and
' TryGetResults, which polls a results URL and saves the returned file. ApiUrlBase and ApiUrlLogin
' are shared state and must be assigned before these calls. Handled failures end in a frmFail
' dialog over Broker.Frame, and successful logins store the credentials in an add-in settings node
' that TryGetSettings reads back.
Imports System.Text
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports Datacubist.Simplebim.Developer
Imports Datacubist.Simplebim.Editor.Desktop.Common
Imports Datacubist.Simplebim.Editor.Core.Common

Friend Class OptimiWebServiceAPI

    ''' <summary>
    ''' Login request body. DataContractJsonSerializer writes it as a JSON object with the keys
    ''' username and password.
    ''' </summary>
    <DataContract()> _
    Public Class Login
        <DataMember()> _
        Public username As String

        <DataMember()> _
        Public password As String

    End Class


    ''' <summary>
    ''' Shape of the login response. token_type and access_token are joined with a space to form the
    ''' Authorization header of later requests, for example "Bearer" and a token give "Bearer
    ''' &lt;token&gt;".
    ''' </summary>
    <DataContract()> _
    Public Class LoginResult
        <DataMember()> _
        Public username As String
        <DataMember()> _
        Public roles As String()
        <DataMember()> _
        Public token_type As String
        <DataMember()> _
        Public access_token As String
        <DataMember()> _
        Public expires_in As String
        <DataMember()> _
        Public refresh_token As String

    End Class

    ''' <summary>
    ''' Shared by all callers and Nothing until assigned. TryAddModel reads m_apiUrlBase directly as
    ''' its target URL.
    ''' </summary>
    Private Shared m_apiUrlBase As String
    Private Shared m_apiUrlLogin As String

    Public Shared Property ApiUrlBase As String
        Get
            Return m_apiUrlBase
        End Get
        Set(value As String)
            m_apiUrlBase = value
        End Set
    End Property

    Public Shared Property ApiUrlLogin As String
        Get
            Return m_apiUrlLogin
        End Get
        Set(value As String)
            m_apiUrlLogin = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the server answers 200 with a JSON body that deserialises to a
    ''' non-null LoginResult. In that case loginResult is filled and the credentials are saved. Any
    ''' other outcome shows a frmFail dialog and returns False. errorUrl starts as settings.errorUrl
    ''' and is replaced for status 402 and 403.
    ''' </summary>
    Public Shared Function TryLogin(ByRef loginResult As LoginResult, ByVal userName As String, ByVal password As String, ByVal settings As OneClickSettings) As Boolean
        Dim errorUrl As String = String.Empty

        errorUrl = settings.errorUrl
        Dim thisLogin = New Login()
        thisLogin.username = userName
        thisLogin.password = password

        Try
            Dim req As Net.HttpWebRequest = DirectCast(System.Net.HttpWebRequest.Create(ApiUrlLogin), System.Net.HttpWebRequest)
            req.ContentType = "application/json"
            req.Accept = "application/json"
            req.Method = "POST"
            req.KeepAlive = True
            req.Credentials = System.Net.CredentialCache.DefaultCredentials
            ' The timeout is in milliseconds, so 3600000 is one hour. The same value is used in
            ' the other requests below.
            req.Timeout = 3600000
            req.Headers.Add("APINoFiltering", "TRUE")

            Dim ms = New System.IO.MemoryStream()
            Dim ser = New DataContractJsonSerializer(GetType(Login))
            ser.WriteObject(ms, thisLogin)

            Dim reqStream As System.IO.Stream = req.GetRequestStream()
            ' GetBuffer returns the stream's whole internal array, which can be longer than the
            ' data written, so only ms.Length bytes are sent.
            reqStream.Write(ms.GetBuffer(), 0, CInt(ms.Length))
            reqStream.Close()

            Dim response As Net.WebResponse = Nothing
            Dim ok As Boolean = False
            Dim responseCode As Integer
            Dim errorResponseCodeText As String = String.Empty
            Try
                ' GetResponse raises WebException for status codes of 400 and above, so those
                ' arrive in the Catch below. The Else branch here sees only other accepted
                ' statuses.
                response = req.GetResponse()

                If Not (response Is Nothing) Then
                    If DirectCast(response, System.Net.HttpWebResponse).StatusCode = Net.HttpStatusCode.OK Then
                        Dim jsonFormatter = New DataContractJsonSerializer(GetType(LoginResult))
                        Dim responseStream As IO.Stream = response.GetResponseStream()
                        loginResult = DirectCast(jsonFormatter.ReadObject(responseStream), LoginResult)
                        response.Close()
                        If Not (loginResult Is Nothing) Then
                            ' Credentials are saved only after a non-null result, so a failed
                            ' attempt never overwrites the stored ones.
                            SaveSettings(thisLogin.username, thisLogin.password)
                            ok = True
                        Else
                            ok = False
                        End If
                    Else
                        responseCode = CInt(DirectCast(response, System.Net.HttpWebResponse).StatusCode)
                        Select Case responseCode
                            Case 402
                                errorUrl = settings.noLicenseUrl
                            Case 403
                                errorUrl = settings.failedLoginUrl
                        End Select

                        errorResponseCodeText = responseCode.ToString
                        response.Close()
                        ok = False
                    End If
                Else
                    ok = False
                End If
            Catch ex As Exception
                ' Error status codes raise a WebException. A non-blank server body is shown
                ' together with the code, e.g. "(403): <body>". Otherwise the exception
                ' message is shown. 402 and 403 pick their links as above.
                If TypeOf ex Is Net.WebException AndAlso TypeOf DirectCast(ex, Net.WebException).Response Is Net.HttpWebResponse Then
                    Dim response2 As Net.HttpWebResponse = DirectCast(DirectCast(ex, Net.WebException).Response, Net.HttpWebResponse)
                    responseCode = CInt(response2.StatusCode)
                    errorUrl = If(responseCode = 402, settings.noLicenseUrl, If(responseCode = 403, settings.failedLoginUrl, errorUrl))

                    Dim responseStream2 As IO.Stream = response2.GetResponseStream()
                    Dim reader2 As IO.StreamReader = New IO.StreamReader(responseStream2)
                    Dim responseValue2 As String = reader2.ReadToEnd()
                    response2.Close()

                    If Not String.IsNullOrWhiteSpace(responseValue2) Then
                        errorResponseCodeText = String.Format("({0}): {1}", responseCode, responseValue2)
                    Else
                        errorResponseCodeText = ex.Message
                    End If
                End If

                ok = False
                If Not (response Is Nothing) Then
                    response.Close()
                    response = Nothing
                End If
            Finally
                req = Nothing
                ser = Nothing
            End Try

            If ok Then
                Return True
            Else
                ' errorResponseCodeText stays empty when the exception carried no HTTP response.
                ' The dialog then gets only errorUrl and the configured message.
                Dim failedLogin = New frmFail(errorResponseCodeText, errorUrl, settings.errorMessageLogin, True)
                failedLogin.ShowDialog(Broker.Frame)
                Return False
            End If
        Catch ex As Exception
            Dim failedConnection = New frmFail(ex.Message, settings.failedLoginUrl, settings.errorMessageLogin, True)
            failedConnection.ShowDialog(Broker.Frame)

            Return False
        End Try
    End Function


    ''' <summary>
    ''' Sends a multipart/form-data POST to m_apiUrlBase. The body holds each entry of parameters as
    ''' a form field, plus the file at filepath under the form name uploadedFileKeyOnServer. On a
    ''' 200 response the body text goes to returnValue and True is returned; otherwise a frmFail
    ''' dialog is shown and False is returned. Exceptions raised while the request body is built or
    ''' written are not caught here.
    ''' </summary>
    Public Shared Function TryAddModel(ByVal parameters As System.Collections.Specialized.NameValueCollection, ByVal filepath As String, ByVal fileName As String, ByVal uploadedFileKeyOnServer As String, ByVal contentType As String, ByVal loginResult As LoginResult, ByVal settings As OneClickSettings, ByRef returnValue As String) As Boolean
        Dim url As String = m_apiUrlBase
        Dim responseCode As Integer = Integer.MinValue
        Dim errorStatus As String = String.Empty
        Dim errorUrl As String = String.Empty
        Dim ok As Boolean = False

        ' The boundary is the current tick count in hex, so each call gets a fresh marker.
        Dim fileFormDataBoundary = "---------------------------" & DateTime.Now.Ticks.ToString("x")
        ' Each separator starts with CRLF, so it also ends the previous part's value. As a result
        ' the body begins with a CRLF before the first boundary line.
        Dim boundaryBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(ControlChars.CrLf & "--" & fileFormDataBoundary & ControlChars.CrLf)


        Dim req As System.Net.HttpWebRequest = DirectCast(System.Net.HttpWebRequest.Create(url), System.Net.HttpWebRequest)
        req.ContentType = "multipart/form-data; boundary=" & fileFormDataBoundary
        req.Method = "POST"
        req.KeepAlive = True
        req.Credentials = System.Net.CredentialCache.DefaultCredentials
        req.Timeout = 3600000
        If Not (loginResult Is Nothing) Then
            req.Headers.Add("Authorization", loginResult.token_type & " " & loginResult.access_token)
        End If
        Dim key As String
        ' Every parameter is sent twice: as an HTTP header here and as a form field below. Keys
        ' and values must therefore also be valid header text, or Headers.Add throws.
        For Each key In parameters.Keys
            req.Headers.Add(key, parameters(key))
        Next
        Using requestStream As System.IO.Stream = req.GetRequestStream()
            Dim formDataTemplate = "Content-Disposition: form-data; name=""{0}""" & ControlChars.CrLf & ControlChars.CrLf & "{1}"
            For Each key In parameters.Keys
                requestStream.Write(boundaryBytes, 0, boundaryBytes.Length)
                Dim formItem = String.Format(formDataTemplate, key, parameters(key))

                Dim formItemBytes = System.Text.Encoding.UTF8.GetBytes(formItem)
                requestStream.Write(formItemBytes, 0, formItemBytes.Length)
            Next

            requestStream.Write(boundaryBytes, 0, boundaryBytes.Length)
            ' For example, key "file", fileName "m.ifc" and contentType "application/octet-stream"
            ' produce a part header naming the field file with that filename and content type. A
            ' blank line follows, then the raw file bytes.
            Dim fileHeader = String.Format("Content-Disposition: form-data; name=""{0}""; filename=""{1}""" & ControlChars.CrLf & "Content-Type: {2}" & ControlChars.CrLf & ControlChars.CrLf, uploadedFileKeyOnServer, fileName, contentType)
            Dim fileHeaderBytes = System.Text.Encoding.UTF8.GetBytes(fileHeader)
            requestStream.Write(fileHeaderBytes, 0, fileHeaderBytes.Length)

            Using fStream As New System.IO.FileStream(filepath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim buffer() As Byte = New Byte(4095) {}
                ' Copies the file in 4096-byte chunks until Read returns 0.
                Dim bytesRead As Integer = fStream.Read(buffer, 0, buffer.Length)
                Do While bytesRead <> 0
                    requestStream.Write(buffer, 0, bytesRead)
                    bytesRead = fStream.Read(buffer, 0, buffer.Length)
                Loop
            End Using
            ' The closing boundary adds "--" after the marker to end the multipart body.
            Dim bytetrailer As Byte() = System.Text.Encoding.ASCII.GetBytes(ControlChars.CrLf & "--" & fileFormDataBoundary & "--" & ControlChars.CrLf)
            requestStream.Write(bytetrailer, 0, bytetrailer.Length)
        End Using

        Dim response As Net.WebResponse = Nothing
        Try
            response = req.GetResponse()

            If DirectCast(response, System.Net.HttpWebResponse).StatusCode = Net.HttpStatusCode.OK Then
                Dim responseStream As IO.Stream = response.GetResponseStream()
                Dim responseStreamReader As IO.StreamReader = New IO.StreamReader(responseStream)
                returnValue = responseStreamReader.ReadToEnd()
                response.Close()
                ok = True
            Else
                responseCode = CInt(DirectCast(response, System.Net.HttpWebResponse).StatusCode)
                response.Close()
            End If
        Catch ex As Exception
            ' Only a WebException that carries an HTTP response sets errorStatus and errorUrl.
            ' Other exceptions leave errorStatus empty and responseCode at Integer.MinValue.
            If TypeOf ex Is Net.WebException AndAlso TypeOf DirectCast(ex, Net.WebException).Response Is Net.HttpWebResponse Then
                Dim response2 As Net.HttpWebResponse = DirectCast(DirectCast(ex, Net.WebException).Response, Net.HttpWebResponse)
                responseCode = CInt(response2.StatusCode)

                Dim responseStream2 As IO.Stream = response2.GetResponseStream()
                Dim reader2 As IO.StreamReader = New IO.StreamReader(responseStream2)
                Dim responseValue2 As String = reader2.ReadToEnd()
                response2.Close()

                If Not String.IsNullOrWhiteSpace(responseValue2) Then
                    errorStatus = String.Format("({0}): {1}", responseCode, responseValue2)
                Else
                    errorStatus = ex.Message
                End If

                errorUrl = settings.errorUrl
            End If

            If Not (response Is Nothing) Then
                response.Close()
                response = Nothing
            End If
        Finally
            req = Nothing
        End Try

        ' On failure the dialog shows the formatted server text or, when none was captured, the
        ' numeric responseCode. That code still reads Integer.MinValue if no status arrived. When
        ' a login result exists, its access token is appended to the link as bearerToken.
        If ok Then
            Return True
        ElseIf Not String.IsNullOrEmpty(errorStatus) Then
            If Not (loginResult Is Nothing) Then
                Dim failedProcessing = New frmFail(errorStatus, AddBearerToErrorURL(errorUrl, loginResult.access_token), settings.errorMessage, False)
                failedProcessing.ShowDialog(Broker.Frame)
                Return False
            Else
                Dim failedProcessing = New frmFail(errorStatus, errorUrl, settings.errorMessage, False)
                failedProcessing.ShowDialog(Broker.Frame)
                Return False
            End If
        Else
            If Not (loginResult Is Nothing) Then
                Dim failedProcessing = New frmFail(responseCode.ToString, AddBearerToErrorURL(settings.errorUrl, loginResult.access_token), settings.errorMessage, False)
                failedProcessing.ShowDialog(Broker.Frame)
                Return False
            Else
                Dim failedProcessing = New frmFail(responseCode.ToString, settings.errorUrl, settings.errorMessage, False)
                failedProcessing.ShowDialog(Broker.Frame)
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Polls settings.getUrl with fileToken and securityToken until the server returns 200, then
    ''' saves the response body to filepath. loginResult must not be Nothing, because its token is
    ''' read on every poll and in the failure dialog. responseCode returns the last non-OK status,
    ''' or Integer.MinValue when none was seen.
    ''' </summary>
    Public Shared Function TryGetResults(ByVal settings As OneClickSettings, ByVal fileToken As String, ByVal securityToken As String, ByVal filepath As String, ByVal loginResult As LoginResult, ByVal reportProgress As Boolean, ByRef responseCode As Integer) As Boolean
        ' The tokens are inserted without URL encoding, so they must already be valid in a query
        ' string.
        Dim resultsUriParameters As String = String.Format("?fileToken={0}&securityToken={1}", fileToken, securityToken)
        Dim resultsUrl As String = settings.getUrl & resultsUriParameters
        Dim success As Boolean = False
        Dim response As System.Net.HttpWebResponse = Nothing
        responseCode = Integer.MinValue
        Dim responseValue As String = String.Empty
        Dim errorMessage As String = String.Empty

        ' Waits one second before the first poll.
        Threading.Thread.Sleep(1000)

        Try
            Dim pollCounter As Integer = 0
            While True
                If (reportProgress) Then
                    Core.Application.Progress.Info = "Polling for the results"
                    Core.Application.Progress.Forward(1)
                End If

                Try
                    Dim req As System.Net.HttpWebRequest = TryCast(System.Net.WebRequest.Create(resultsUrl), System.Net.HttpWebRequest)
                    req.Method = "GET"
                    req.KeepAlive = True
                    req.Timeout = 3600000
                    req.Headers.Add("Authorization", loginResult.token_type & " " & loginResult.access_token)
                    response = TryCast(req.GetResponse(), System.Net.HttpWebResponse)
                Catch ex As Exception
                    If TypeOf ex Is Net.WebException AndAlso TypeOf DirectCast(ex, Net.WebException).Response Is Net.HttpWebResponse Then
                        response = TryCast(DirectCast(ex, Net.WebException).Response, Net.HttpWebResponse)
                    End If
                End Try

                If Not (response Is Nothing) Then
                    If response.StatusCode = Net.HttpStatusCode.OK Then
                        success = DownloadFile(response, filepath)
                        Exit While
                    Else
                        responseCode = CInt(response.StatusCode)
                        Dim responseStream As IO.Stream = response.GetResponseStream()
                        Dim responseStreamReader As IO.StreamReader = New IO.StreamReader(responseStream)
                        responseValue = responseStreamReader.ReadToEnd()
                        Dim exitLoop As Boolean = False
                        ' 404 and unlisted codes keep the loop polling. The other listed codes
                        ' stop it at once, leaving success False.
                        Select Case responseCode
                            Case 200 '     success.Sends the results file in response
                                errorMessage = "success.Sends the results file in response"
                                exitLoop = True
                            Case 400 '     Missing necessary parameters,
                                errorMessage = "Missing necessary parameters"
                                exitLoop = True
                            Case 401 '     Unauthorized,
                                errorMessage = "Unauthorized"
                                exitLoop = True
                            Case 403 '     Forbidden,
                                errorMessage = "Forbidden"
                                exitLoop = True
                            Case 404 '     "Not ready yet"
                                errorMessage = "response Not ready yet"
                            Case 500 '     calculation failed,
                                errorMessage = "response calculation failed"
                                exitLoop = True
                            Case 410 '     Not found,
                                errorMessage = "response Not found"
                                exitLoop = True
                            Case Else
                                errorMessage = "Unhandled response code"
                        End Select
                        If Not String.IsNullOrWhiteSpace(errorMessage) Then
                            Core.Application.ReportDebug(String.Format("{0}: {1}", responseCode, responseValue))
                        End If
                        ' A non-blank body replaces the fixed message, so status 403 with body
                        ' "denied" becomes "(403): denied".
                        If Not String.IsNullOrWhiteSpace(responseValue) Then
                            errorMessage = String.Format("({0}): {1}", responseCode, responseValue)
                        End If
                        If exitLoop Then
                            Exit While
                        End If
                    End If
                End If
                    If Not (response Is Nothing) Then
                        response.Close()
                    End If

                ' The counter rises after each poll that does not stop the loop. At most 61
                ' requests are made, with a two-second wait between them, before the loop gives up
                ' with success False.
                pollCounter += 1
                If pollCounter > 60 Then
                    success = False
                    Exit While
                End If

                Threading.Thread.Sleep(2000)
            End While
        Catch ex As Exception
            If Not (response Is Nothing) Then
                response.Close()
                response = Nothing
            End If
        Finally
            If Not (response Is Nothing) Then
                response.Close()
                response = Nothing
            End If
        End Try

        If (success) Then
            If (reportProgress) Then
                Core.Application.Progress.Info = "Rendering the results"

                'report100% if not already
                Dim remaining As Integer = 100 - Core.Application.Progress.CurrentPosition
                ' Advances the progress bar one step at a time from its current position up to
                ' 100. Nothing happens when the position is already 100 or more.
                For i = 0 To remaining - 1
                    Core.Application.Progress.Forward(1)
                Next
            End If
        Else
            ' errorMessage is empty when no poll produced an HTTP response, so the dialog then
            ' shows only the link and the configured message.
            Dim failedProcessing = New frmFail(errorMessage, AddBearerToErrorURL(settings.errorUrl, loginResult.access_token), settings.errorMessage, False)
            failedProcessing.ShowDialog(Broker.Frame)
        End If

        Return success
    End Function

    ''' <summary>
    ''' Appends with "&amp;", so url must already contain a query string. For example, "x?a=1" and
    ''' token "t" give "x?a=1&amp;bearerToken=t".
    ''' </summary>
    Private Shared Function AddBearerToErrorURL(ByVal url As String, ByVal bearer As String) As String
        Return String.Format("{0}&bearerToken={1}", url, bearer)
    End Function

    ''' <summary>
    ''' Copies the response body into a new or overwritten file at filePath and returns True.
    ''' Exceptions are reported through Core.Application.ReportError and give False. The response
    ''' and the output stream are closed on both paths.
    ''' </summary>
    Private Shared Function DownloadFile(ByVal response As Net.WebResponse, ByVal filePath As String) As Boolean
        Dim bytesRead As Integer = 0
        Dim input As IO.Stream = Nothing
        Dim output As IO.Stream = Nothing
        Try
            If Not (response Is Nothing) Then
                input = response.GetResponseStream()
                output = IO.File.Create(filePath)
                ' New Byte(1024) has 1025 elements, because Visual Basic takes the upper bound.
                ' The final read of 0 bytes writes nothing and ends the loop.
                Dim data As Byte() = New Byte(1024) {}
                Dim bytes As Integer
                Do
                    bytes = input.Read(data, 0, data.Length)
                    output.Write(data, 0, bytes)
                    bytesRead = bytesRead + bytes
                Loop While bytes > 0

                If Not (response Is Nothing) Then
                    response.Close()
                    response = Nothing
                End If
                If Not (output Is Nothing) Then
                    output.Close()
                    output = Nothing
                End If

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Core.Application.ReportError(ex.Message)
        Finally
            If Not (response Is Nothing) Then
                response.Close()
            End If
            If Not (output Is Nothing) Then
                output.Close()
            End If
        End Try
        Return False
    End Function

    Friend Shared Sub SaveSettings(ByVal userName As String, ByVal password As String)
        ' TryGetSettings looks up the node by this same GUID, so both must change together for
        ' saved values to be found.
        Dim settingsNode As Core.Settings.SettingsNode = Settings.GetOrAddAddonSettingsNode("SeltaDex®", New Guid("3A11B8A6-F440-4770-9D31-33795B8A69CD"))

        settingsNode.SetOrAddValue("Username", userName)
        ' Only the password is given an EncryptionType. The username is stored without one.
        settingsNode.SetOrAddValue("Password", password, CType(3, Core.Settings.EncryptionType))
    End Sub

    ''' <summary>
    ''' Leaves userName and password unchanged when no settings node exists. Otherwise each value is
    ''' read with String.Empty passed as its default.
    ''' </summary>
    Friend Shared Sub TryGetSettings(ByRef userName As String, ByRef password As String)
        Dim settingsNode As Core.Settings.SettingsNode = Nothing
        If Settings.TryGetAddonSettingsNode(New Guid("3A11B8A6-F440-4770-9D31-33795B8A69CD"), settingsNode) Then
            userName = settingsNode.GetStringValue("Username", String.Empty).Value
            password = settingsNode.GetStringValue("Password", String.Empty).Value
        End If
    End Sub

    Private Const _SETTINGFILENAME As String = "SeltaDexSettings.txt"
End Class
