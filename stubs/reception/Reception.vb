' Stand-in for the online reception service that dranoNor calls under APIUrl: an HTTP server on
' 127.0.0.1 that keeps all its state in memory and serves the routes that dranoNor calls. For
' tries and tests it also queues jobs as the patients' app would (POST /api/v1/jobs) and reads
' back the kept settings, receipts and payments.
' Start: Reception.exe port hospitalId hospitalPassword emrKey agreedCode[,agreedCode...]
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Module Reception
    Private hospitalId, hospitalPassword, emrKey As String
    Private agreedCodes As String()
    Private ReadOnly tokens As New HashSet(Of String)
    Private settings As New JObject
    Private ReadOnly treatments As New List(Of JObject)
    Private ReadOnly jobs As New List(Of JObject)
    Private ReadOnly receipts As New Dictionary(Of String, JObject)
    Private ReadOnly payments As New Dictionary(Of String, JObject)

    Sub Main(args As String())
        hospitalId = args(1)
        hospitalPassword = args(2)
        emrKey = args(3)
        agreedCodes = args(4).Split(","c)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("reception stand-in listening on http://127.0.0.1:" & args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Try
                    Serve(context)
                Catch ex As Exception
                    Console.WriteLine(context.Request.HttpMethod & " " & context.Request.Url.AbsolutePath & ": " & ex.Message)
                    context.Response.StatusCode = 500
                End Try
                context.Response.Close()
            Catch ex As Exception
                ' The client has gone.
            End Try
        Loop
    End Sub

    Private Sub Serve(context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim body As String = New StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd()
        ' "api/v1/treatments/D1" is the route "api/v1/treatments/{id}" with id "D1".
        Dim parts As String() = request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim id As String = If(parts.Length > 3, Uri.UnescapeDataString(parts(3)), Nothing)
        Dim route As String = request.HttpMethod & " " & String.Join("/", parts.Take(3)) & If(id Is Nothing, "", "/{id}")
        Dim response As HttpListenerResponse = context.Response

        If route = "POST api/v1/auth" Then
            Dim login As JObject = JObject.Parse(body)
            If request.Headers("DD-EMR-Key") = emrKey AndAlso CStr(login("hospitalId")) = hospitalId AndAlso CStr(login("hospitalPassword")) = hospitalPassword Then
                Dim token As String = Guid.NewGuid().ToString("N")
                tokens.Add(token)
                Reply(response, New JObject From {{"accessToken", token}})
            Else
                response.StatusCode = 401
            End If
            Return
        End If
        If route = "GET api/v1/agreements/{id}" Then
            If request.Headers("DD-EMR-Key") <> emrKey Then
                response.StatusCode = 401
            Else
                Reply(response, New JObject From {{"check", agreedCodes.Contains(id)}})
            End If
            Return
        End If
        Dim authorization As String = If(request.Headers("Authorization"), "")
        If Not authorization.StartsWith("bearer ", StringComparison.OrdinalIgnoreCase) OrElse Not tokens.Contains(authorization.Substring(7)) Then
            response.StatusCode = 401
            Return
        End If

        Select Case route
            Case "POST api/v1/settings"
                settings = JObject.Parse(body)
            Case "GET api/v1/settings"
                Reply(response, settings)
            Case "GET api/v1/treatments"
                Reply(response, New JObject From {{"totalCount", treatments.Count}, {"items", New JArray(treatments)}})
            Case "POST api/v1/treatments"
                ' dranoNor posts every doctor when the service has fewer, so a known key is replaced.
                Dim treatment As JObject = JObject.Parse(body)
                Dim i As Integer = IndexOf(treatments, "key", CStr(treatment("key")))
                If i >= 0 Then treatments(i) = treatment Else treatments.Add(treatment)
            Case "PUT api/v1/treatments/{id}"
                Dim i As Integer = IndexOf(treatments, "key", id)
                If i < 0 Then response.StatusCode = 404 Else treatments(i) = JObject.Parse(body)
            Case "DELETE api/v1/treatments/{id}"
                Dim i As Integer = IndexOf(treatments, "key", id)
                If i < 0 Then response.StatusCode = 404 Else treatments.RemoveAt(i)
            Case "GET api/v1/jobs"
                Reply(response, New JArray(jobs))
            Case "POST api/v1/jobs"
                Dim job As JObject = JObject.Parse(body)
                job("_id") = Guid.NewGuid().ToString("N")
                jobs.Add(job)
                Reply(response, job)
            Case "DELETE api/v1/jobs/{id}"
                Dim i As Integer = IndexOf(jobs, "_id", id)
                If i < 0 Then response.StatusCode = 404 Else jobs.RemoveAt(i)
            Case "PUT api/v1/receipts/{id}"
                receipts(id) = JObject.Parse(body)
            Case "GET api/v1/receipts/{id}"
                ReplyKept(response, receipts, id)
            Case "POST api/v2/payments"
                Dim ddTransactionId As String = Guid.NewGuid().ToString("N")
                payments(ddTransactionId) = JObject.Parse(body)
                Reply(response, New JObject From {{"ddTransactionId", ddTransactionId}})
            Case "PUT api/v2/payments/{id}"
                If payments.ContainsKey(id) Then payments(id).Merge(JObject.Parse(body)) Else response.StatusCode = 404
            Case "GET api/v2/payments/{id}"
                ReplyKept(response, payments, id)
            Case Else
                response.StatusCode = 404
        End Select
    End Sub

    Private Function IndexOf(items As List(Of JObject), field As String, value As String) As Integer
        Return items.FindIndex(Function(item) CStr(item(field)) = value)
    End Function

    Private Sub ReplyKept(response As HttpListenerResponse, kept As Dictionary(Of String, JObject), id As String)
        If kept.ContainsKey(id) Then Reply(response, kept(id)) Else response.StatusCode = 404
    End Sub

    Private Sub Reply(response As HttpListenerResponse, json As JToken)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(json.ToString())
        response.ContentType = "application/json; charset=utf-8"
        response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub
End Module
