''' <summary>
''' Stand-in for the NAIPS briefing web service, which can't be had here. It serves the logon page and
''' the area briefing on 127.0.0.1 at the port given as its first argument, with the users of users.txt
''' and the areas of areas.txt (or the file named as the second argument) beside it.
''' </summary>
Module NaipsServer

    Private ReadOnly Users As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Failures As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Sessions As New Dictionary(Of String, String)
    Private ReadOnly Areas As New Dictionary(Of String, List(Of String()))

    Sub Main(ByVal args As String())
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        For Each line As String In DataLines(Path.Combine(folder, "users.txt"))
            Dim fields As String() = line.Split(" "c)
            Users(fields(0)) = fields
        Next

        Dim area As List(Of String()) = Nothing
        For Each line As String In DataLines(If(args.Length > 1, args(1), Path.Combine(folder, "areas.txt")))
            If line.StartsWith("Y") Then
                area.Add(line.Split("|"c))
            Else
                area = New List(Of String()) From {line.Split("|"c)}
                Areas(area(0)(0)) = area
            End If
        Next

        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("NAIPS stand-in listening on http://127.0.0.1:" & args(0) & "/naips/Account/Logon")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Function DataLines(ByVal fileName As String) As IEnumerable(Of String)
        Return File.ReadAllLines(fileName).Where(Function(l) l.Trim() <> "" And Not l.StartsWith("#"))
    End Function

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim form As Specialized.NameValueCollection = HttpUtility.ParseQueryString(New StreamReader(request.InputStream).ReadToEnd())
        Dim posted As Boolean = request.HttpMethod = "POST"
        Dim user As String = Nothing
        If request.Cookies("NAIPSSESSION") IsNot Nothing Then Sessions.TryGetValue(request.Cookies("NAIPSSESSION").Value, user)

        Dim html As String
        Select Case request.Url.AbsolutePath.ToLowerInvariant()
            Case "/naips/account/logon"
                html = If(posted, Logon(form, context.Response), LogonPage(""))
            Case "/naips/briefing/area"
                If user Is Nothing Then
                    html = LogonPage("")
                ElseIf posted Then
                    html = Briefing(form)
                Else
                    html = Page("Area Briefing", "<form method=""post"" action=""/naips/Briefing/Area"">" &
                                String.Concat(Enumerable.Range(1, 5).Select(Function(i) "<input type=""text"" name=""BriefingArea" & i & """ value="""">")) &
                                "<input type=""checkbox"" name=""Notam""> NOTAM <input type=""submit"" value=""Submit""></form>")
                End If
            Case Else
                context.Response.StatusCode = 404
                html = Page("Not Found", request.Url.AbsolutePath)
        End Select

        Dim body As Byte() = Text.Encoding.UTF8.GetBytes(html)
        context.Response.ContentType = "text/html; charset=utf-8"
        context.Response.OutputStream.Write(body, 0, body.Length)
    End Sub

    Private Function Page(ByVal title As String, ByVal body As String) As String
        Return "<html><head><title>" & title & "</title></head><body><h1>" & title & "</h1>" & body & "</body></html>"
    End Function

    Private Function LogonPage(ByVal message As String) As String
        Return Page("NAIPS Login", "<p class=""error"">" & message & "</p><form method=""post"" action=""/naips/Account/Logon"">" &
                    "<input type=""text"" name=""UserName"" value=""""><input type=""password"" name=""Password"" value="""">" &
                    "<input type=""submit"" value=""Submit""></form>")
    End Function

    ''' <summary>Three wrong passwords in a row lock the account; a right one starts a session.</summary>
    Private Function Logon(ByVal form As Specialized.NameValueCollection, ByVal response As HttpListenerResponse) As String
        Dim name As String = If(form("UserName"), "")
        Dim fields As String() = Nothing
        If Not Users.TryGetValue(name, fields) Then Return LogonPage("Invalid User Name or Password")

        Dim failed As Integer = 0
        Failures.TryGetValue(name, failed)
        If failed < 3 And fields(1) <> form("Password") Then
            failed = failed + 1
            Failures(name) = failed
            If failed < 3 Then Return LogonPage("Invalid User Name or Password")
        End If
        If failed >= 3 Then Return LogonPage("This account has been locked")

        Failures(name) = 0
        If fields(2) = "yes" Then Return LogonPage("Your password has expired. Reset Account Password")

        Dim session As String = Guid.NewGuid().ToString("N")
        Sessions(session) = name
        response.SetCookie(New Cookie("NAIPSSESSION", session, "/"))
        Return Page("NAIPS Home Page", "<p>Logged on as " & WebUtility.HtmlEncode(name) & "</p><a href=""/naips/Briefing/Area"">Area Briefing</a>")
    End Function

    ''' <summary>
    ''' The briefing for the posted area codes (9NN0 is area NN): a header that ends with 20 dashes, then
    ''' each area's forecast, its NOTAMs when Notam is ticked, and its aerodromes' reports.
    ''' </summary>
    Private Function Briefing(ByVal form As Specialized.NameValueCollection) As String
        Dim codes As New List(Of String)
        For i As Integer = 1 To 5
            Dim code As String = If(form("BriefingArea" & i), "")
            If code = "" Then Continue For
            If code.Length <> 4 Or Not code.StartsWith("9") Or Not code.EndsWith("0") OrElse Not Areas.ContainsKey(code.Substring(1, 2)) Then
                Return Page("Area Briefing Results", "<p class=""error"">Invalid area code " & WebUtility.HtmlEncode(code) & "</p>")
            End If
            codes.Add(code.Substring(1, 2))
        Next

        Dim text As New Text.StringBuilder
        text.Append("AREA BRIEFING " & DateTime.UtcNow.ToString("ddHHmm") & "Z" & vbLf & "AREAS " & String.Join(" ", codes) & vbLf & New String("-"c, 20) & vbLf)
        For Each code As String In codes
            Dim area As List(Of String()) = Areas(code)
            text.Append(vbLf & "AREA " & code & " FORECAST" & vbLf & area(0)(1) & vbLf)
            If form("Notam") IsNot Nothing And area(0)(2) <> "" Then text.Append(vbLf & "AREA " & code & " NOTAM" & vbLf & area(0)(2) & vbLf)
            For Each aerodrome As String() In area.Skip(1)
                text.Append(vbLf & aerodrome(0).Substring(5) & " (" & aerodrome(0).Substring(0, 4) & ")" & vbLf)
                text.Append(String.Join(vbLf & vbLf, aerodrome.Skip(1).Select(Function(r) "    " & r)) & vbLf)
            Next
        Next
        Return Page("Area Briefing Results", "<pre class=""briefing"">" & text.ToString() & "</pre>")
    End Function

End Module
