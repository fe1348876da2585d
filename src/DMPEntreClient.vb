' Wraps one HttpClient for a JSON REST service under a fixed route prefix, sending Basic
' credentials with every call. The constructor stores host, port, credentials and page size, then
' builds the client once so its default headers apply to all later requests. Login and Logout post
' an empty body and return only the HTTP status. The Get methods build paged query strings and
' hand them to Request, which returns status and parsed body together in one JObject and turns
' failures into that same shape instead of throwing.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Public Class DMPEntreClient

    Public Const STATUS_CODE_OK = 200
    Public Const STATUS_CODE_BAD_REQUEST = 400
    Public Const STATUS_CODE_UNAUTHORIZED = 401
    Public Const STATUS_CODE_NOT_FOUND = 404
    Public Const STATUS_CODE_INTERNAL_SERVER_ERROR = 500
    Const BASE_ROUTE = "/entre-api"

#Region " Class Data "
    Private _sHostAddress As String
    Private _sHostPort As String
    Private _sUserName As String
    Private _sPassword As String
    Private _iPaginationSize As Int32

    Private _InnerClient As HttpClient
#End Region

#Region " Construction "
    Public Sub New(sHostAddress As String, sHostPort As String, sUserName As String, sPassWord As String, iPaginationSize As Int32)
        _sHostAddress = sHostAddress
        _sHostPort = sHostPort
        _sUserName = sUserName
        _sPassword = sPassWord
        _iPaginationSize = iPaginationSize

        BuildInnerClient()
    End Sub
#End Region

#Region " Methods "
    Private Sub BuildInnerClient()
        _InnerClient = New HttpClient

        _InnerClient.BaseAddress = New Uri(_sHostAddress & ":" & _sHostPort)
        _InnerClient.DefaultRequestHeaders.Accept.Clear()
        _InnerClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
        _InnerClient.DefaultRequestHeaders.Add("User-Agent", "XPressEntry")
        ' Basic auth sends Base64 of the UTF-8 bytes of "user:password", set once as a default
        ' header.
        Dim sAuth As String = _sUserName + ":" + _sPassword
        Dim bAuth As Byte() = System.Text.Encoding.UTF8.GetBytes(sAuth)
        _InnerClient.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Basic", System.Convert.ToBase64String(bAuth))


    End Sub

    ''' <summary>
    ''' Carries an HTTP status code as an Int32 property, with no message of its own.
    ''' </summary>
    Public Class ClientException
        Inherits Exception
        Property StatusCode() As Int32
        Public Sub New(iStatusCode As Int32)
            StatusCode = iStatusCode
        End Sub
    End Class

    Public Async Function Login() As Task(Of Int32)
        Return Await AuthRequest(BASE_ROUTE & "/v1/login")
    End Function

    Public Async Function Logout() As Task(Of Int32)
        Return Await AuthRequest(BASE_ROUTE & "/v1/logout")
    End Function

    Private Async Function AuthRequest(sRoute As String) As Task(Of Int32)
        ' A zero-length body gives the POST content without sending any data.
        Dim content As Net.Http.ByteArrayContent = New Net.Http.ByteArrayContent(New Byte() {})
        Dim Response As Net.Http.HttpResponseMessage = Await _InnerClient.PostAsync(sRoute, content)
        ' The HttpStatusCode enum widens to its number, so OK returns 200.
        Return Response.StatusCode
    End Function

    Public Async Function GetPersonnel(iPageNumber As Int32) As Task(Of JObject)
        Return Await Request(BASE_ROUTE & "/v1/personnel?pageSize=" & _iPaginationSize & "&pageNumber=" & iPageNumber)
    End Function

    Public Async Function GetBadges(iPageNumber As Int32) As Task(Of JObject)
        Return Await Request(BASE_ROUTE & "/v1/badges?pageSize=" & _iPaginationSize & "&pageNumber=" & iPageNumber)
    End Function
    Public Async Function GetBadgeFormats(iPageNumber As Int32) As Task(Of JObject)
        ' Takes neither page size nor page number, so every call fetches the same list; the unused
        ' parameter keeps the signature matching PageRequestDelegate.
        Return Await Request(BASE_ROUTE & "/v1/badges/badgeFormats")
    End Function


    Public Async Function GetUserCodeProfiles(iPageNumber As Int32) As Task(Of JObject)
        Return Await Request(BASE_ROUTE & "/v1/profiles?pageSize=" & _iPaginationSize & "&pageNumber=" & iPageNumber)
    End Function

    Private Async Function Request(sRoute As String) As Task(Of JObject)
        Dim responseText As String

        ' Nothing for Int32 is 0, which the catch block reads as "no response arrived".
        Dim iStatusCode As Int32 = Nothing
        Try
            Dim Response As Net.Http.HttpResponseMessage = Await _InnerClient.GetAsync(sRoute)
            iStatusCode = Response.StatusCode
            responseText = Await Response.Content.ReadAsStringAsync()

            Dim o As JContainer = JToken.Parse(responseText)
            ' Non-success statuses also land here, since GetAsync does not throw on them, e.g.
            ' {"statusCode":401,"response":{...}}.
            Return New JObject(New JProperty("statusCode", iStatusCode), New JProperty("response", o))
        Catch ex As Exception
            ' A throw from GetAsync leaves the status at 0, so a connection failure is reported as
            ' 404 with an empty object.
            If iStatusCode = Nothing Then
                ' connection failure
                Return New JObject(New JProperty("statusCode", STATUS_CODE_NOT_FOUND), New JProperty("response", New JObject))
            ElseIf iStatusCode <> Nothing AndAlso (responseText Is Nothing OrElse responseText = "") Then
                ' no content
                Return New JObject(New JProperty("statusCode", iStatusCode), New JProperty("response", New JObject))
            End If
            ' Reached when a body exists but is not valid JSON, or is a bare value that cannot be
            ' a JContainer; the raw text is returned as a string.
            Return New JObject(New JProperty("statusCode", STATUS_CODE_INTERNAL_SERVER_ERROR), New JProperty("response", responseText))
        End Try

    End Function
    ''' <summary>
    ''' Matches the paged Get methods so a caller can walk any resource page by page.
    ''' </summary>
    Public Delegate Function PageRequestDelegate(iPageNumber As Int32) As Task(Of JObject)

#End Region

End Class
