' Stands in for the access-control server that DMPEntreClient calls, which is not available here.
' It answers the client's routes under /entre-api/v1 on 127.0.0.1:PORT from DATA_FILE, read afresh
' for each request, and checks the Basic credentials against USER_NAME and PASSWORD:
'   mono EntreServer.exe PORT DATA_FILE USER_NAME PASSWORD
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Module EntreServer

    Const BASE_ROUTE = "/entre-api/v1"

    Sub Main(args As String())
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Entre server stand-in listening on 127.0.0.1:" & args(0))
        Dim sCredentials As String = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(args(2) & ":" & args(3)))

        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Dim sBody As String = ""
            Try
                context.Response.StatusCode = Answer(context.Request, args(1), sCredentials, sBody)
                Dim bBody As Byte() = Encoding.UTF8.GetBytes(sBody)
                context.Response.ContentType = "application/json"
                context.Response.OutputStream.Write(bBody, 0, bBody.Length)
                context.Response.Close()
            Catch ex As Exception
                ' A request the listener has already refused, such as a POST without a length.
                Console.WriteLine("Request not answered: " & ex.Message)
            End Try
        End While
    End Sub

    ''' <summary>Returns the status code of the answer and sets sBody to its JSON text.</summary>
    Private Function Answer(request As HttpListenerRequest, sDataFile As String, sCredentials As String, ByRef sBody As String) As Integer
        Dim sRoute As String = request.HttpMethod & " " & request.Url.AbsolutePath
        Dim sArray As String
        Select Case sRoute
            Case "POST " & BASE_ROUTE & "/login", "POST " & BASE_ROUTE & "/logout"
                sArray = Nothing
            Case "GET " & BASE_ROUTE & "/personnel"
                sArray = "personnel"
            Case "GET " & BASE_ROUTE & "/badges"
                sArray = "badges"
            Case "GET " & BASE_ROUTE & "/profiles"
                sArray = "profiles"
            Case "GET " & BASE_ROUTE & "/badges/badgeFormats"
                sArray = "badgeFormats"
            Case Else
                Return 404
        End Select

        If request.Headers("Authorization") <> sCredentials Then
            Return 401
        End If
        If sArray Is Nothing Then
            Return 200
        End If

        Try
            Dim jRecords As JArray = JObject.Parse(File.ReadAllText(sDataFile))(sArray)
            If sArray <> "badgeFormats" Then
                ' Pages count from 1.
                Dim iPageSize As Integer = request.QueryString("pageSize")
                Dim iPageNumber As Integer = request.QueryString("pageNumber")
                jRecords = New JArray(jRecords.Skip((iPageNumber - 1) * iPageSize).Take(iPageSize))
            End If
            sBody = jRecords.ToString()
            Return 200
        Catch ex As Exception
            Console.WriteLine("Data file unreadable: " & ex.Message)
            Return 500
        End Try
    End Function

End Module
