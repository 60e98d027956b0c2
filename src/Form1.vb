''' <summary>
''' Runs an unattended briefing download through hidden browser forms: command-line arguments supply
''' the output folder, credentials and two URLs, the logon form is filled and submitted, and then
''' area request pages are filled from WXAreas, up to five codes per request. After each result
''' page, SaveBriefing cuts the briefing text out of Rawstring, which must already hold that page's
''' HTML because nothing here assigns it, and appends it to a raw file and a filtered copy to a
''' second file. LogonToNIS needs the logon page loaded in Browser2, and AutoCompleteAreaBriefing
''' needs the page requested by BrowseAreaBriefing loaded in Browser3. SaveBriefing then starts the
''' next request until every area code has been sent. All state lives in public fields of the form,
''' and failures caught in the Subs end the process, most after appending a coded line to the log.
''' </summary>
Public Class Form1

    Public Browser2 As Form2
    Public Browser3 As Form3

    Public Silent As Boolean
    Public AircraftID As String
    Public AreaCounter As Integer
    Public BriefingURL As String
    Public iCounter As Integer
    Public LogFileName As String
    Public LogonAttempt As Integer
    Public LogonURL As String
    Public NISUsername As String
    Public NISPassword As String
    Public OutputPath As String
    Public parseStart As Integer
    Public parseEnd As Integer
    Public PFMSFoldername As String
    Public Rawstring As String
    Public RequestCounter As Integer
    Public RequestsRequired As Integer
    ''' <summary>
    ''' Stage names are assigned before each navigation or submit; nothing in this class reads these
    ''' two fields.
    ''' </summary>
    Public WhoCallsBrowser2 As String
    Public WhoCallsBrowser3 As String
    Public WxDocname As String
    Public WxFinalText As String
    Public WxRawDocname As String
    Public WxText As String

    ''' <summary>
    ''' Thirty-four codes, consumed five per request in list order, which makes seven requests with
    ''' four codes in the last.
    ''' </summary>
    Private WXAreas() As String = {"20", "21", "22", "24", "30", "32", "40", "41", "43", "44",
                                   "45", "50", "51", "52", "53", "60", "61", "62", "63", "64",
                                   "65", "66", "68", "69", "70", "80", "83", "84", "85", "86",
                                   "87", "88", "98", "99"}


    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Text = "Australia Wx Manager v3.4"
        Label1.Text = ""

        ' Only a default; GetParametersFromCommandLine sets Silent to False when exactly six
        ' arguments are given.
        Silent = True
        LogFileName = "AustraliaWx.log"
        WxRawDocname = "AUSRawBriefing.txt"
        WxDocname = "AUSBriefing.txt"
        OutputPath = ""
        NISUsername = ""
        NISPassword = ""
        AircraftID = ""
        ' These defaults are always replaced, because execution only continues past the argument
        ' check after GetParametersFromCommandLine has read arguments 4 and 5.
        LogonURL = "https://www.airservicesaustralia.com/naips/Account/Logon"
        BriefingURL = "https://www.airservicesaustralia.com/naips/Briefing/Area"
        AreaCounter = 0
        RequestCounter = 0

        ' ###   If LogFile already exists then delete it.   ###        
        If My.Computer.FileSystem.FileExists(OutputPath & "\" & LogFileName) = True Then
            Kill(OutputPath & "\" & LogFileName)
        End If

        '    Read command-line args and save to global vars
        If My.Application.CommandLineArgs.Count > 5 Then
            ' More than five arguments means at least the six positional ones that
            ' GetParametersFromCommandLine reads by index.
            GetParametersFromCommandLine()

            ' Create temp WX folder if it doesn't exist, and begin LogFile
            My.Computer.FileSystem.CreateDirectory(OutputPath)
            ' Passing False for append starts the log fresh with a marker line; every later log
            ' write passes True and adds a line beginning with a numeric code, where 0 means a
            ' normal finish.
            My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, "AUSTRALIAWXLOG", False, System.Text.Encoding.ASCII)

        Else
            If Silent = False Then
                Err.Number = 10
                MsgBox("Program requires at least 6 command-line arguments", MsgBoxStyle.OkOnly, "Australia WX Manager")

            Else
                Err.Number = 10
            End If

            End

        End If
        '    End of code to read command-line args and save to global vars

        Try
            ' Both output files are deleted so that the appending writes in SaveBriefing start
            ' from empty files on every run.
            If My.Computer.FileSystem.FileExists(OutputPath & "\" & WxRawDocname) = True Then
                Kill(OutputPath & "\" & WxRawDocname)
            End If

            If My.Computer.FileSystem.FileExists(OutputPath & "\" & WxDocname) = True Then
                Kill(OutputPath & "\" & WxDocname)
            End If

            Label1.Text = "Logging on to NIS ..."

            ' Logon to NAIPS - code inside Sub WebBrowser1.DocumentCompleted handles the Logon
            WhoCallsBrowser2 = "NAIPSLogon"
            LogonAttempt = 1

            ' The logon URL is requested once directly before the hidden browser loads it, so an
            ' unreachable site is logged with code 5 instead of leaving the browser waiting.
            If URLAvailable(LogonURL) = True Then
                Browser2 = New Form2

                Browser2.WebBrowser1.Url = New Uri(LogonURL)
                ' The browser form is created only to host the page and stays hidden; the rest of
                ' the run is driven from its page loads.
                Browser2.Hide()

            Else
                If Silent = False Then
                    My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, ControlChars.CrLf & "5- NIS logon temporarily unavailable. Try again later", True, System.Text.Encoding.ASCII)
                    MsgBox("NIS logon temporarily unavailable. Try again later", MsgBoxStyle.OkOnly, "Australia WX Manager")

                Else
                    My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, ControlChars.CrLf & "5- NIS logon temporarily unavailable. Try again later", True, System.Text.Encoding.ASCII)

                End If

                End

            End If

        Catch ex As Exception
            If Silent = False Then
                My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, ControlChars.CrLf & "2- Unable to access Wx at this time", True, System.Text.Encoding.ASCII)
                MsgBox("Unable to access Wx at this time", MsgBoxStyle.OkOnly, "Australia WX Manager")

            Else
                My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, ControlChars.CrLf & "2- Unable to access Wx at this time", True, System.Text.Encoding.ASCII)

            End If

            End

        End Try

    End Sub

    Public Sub GetParametersFromCommandLine()
        Try
            ' Positional arguments are output folder, username, password, aircraft id, logon URL
            ' and briefing URL; the password is the only text argument kept exactly as passed
            ' rather than uppercased.
            OutputPath = UCase(My.Application.CommandLineArgs.Item(0))
            NISUsername = UCase(My.Application.CommandLineArgs.Item(1))
            NISPassword = My.Application.CommandLineArgs.Item(2)
            AircraftID = UCase(My.Application.CommandLineArgs.Item(3))

            If AircraftID = "" Then AircraftID = "ABC"

            LogonURL = My.Application.CommandLineArgs.Item(4)
            BriefingURL = My.Application.CommandLineArgs.Item(5)

            ' With a seventh argument Silent keeps the True value set in Load; with exactly six it
            ' becomes False and errors are also shown in message boxes.
            If My.Application.CommandLineArgs.Count > 6 Then
                If My.Application.CommandLineArgs.Item(6) = "/S" Then
                    Silent = True
                End If

            Else
                Silent = False

            End If

        Catch ex As Exception
            If Silent = False Then
                Err.Number = 11
                MsgBox("Error reading command-line arguments", MsgBoxStyle.OkOnly, "Australia WX Manager")

            Else
                Err.Number = 11

            End If

            End

        End Try

    End Sub

    Public Sub GetParametersFromRegistry()
        Try
            ' Appends a fixed folder suffix to the storage root read from the registry; the output
            ' folder is then a WXTemp subfolder of the result.
            PFMSFoldername = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\PocketFMS", "PocketFMSUserStorageRoot", Nothing) & "PocketFMS"
            Dim Position As Integer = 0
            ' InStr returns 0 when the marker is absent, so the first key path is used only when
            ' the uppercased folder name contains the marker.
            Position = InStr(1, UCase(PFMSFoldername), "POCKETFMSONU3", CompareMethod.Binary)

            Dim RegPath As String

            If Position > 0 Then
                RegPath = "HKEY_CURRENT_USER\Software\WADMEMSTICK\PocketFMS\AUSWXSettings"
            Else
                RegPath = "HKEY_CURRENT_USER\Software\JALTERIX\PocketFMS\AUSWXSettings"
            End If

            OutputPath = PFMSFoldername & "\WXTemp"
            NISUsername = My.Computer.Registry.GetValue(RegPath, "ASAUsername", Nothing)
            NISPassword = My.Computer.Registry.GetValue(RegPath, "ASAPassword", Nothing)
            If AircraftID = "" Then AircraftID = "ABC"

        Catch ex As Exception
            MsgBox("To obtain an Australian WX briefing, you must first enter your NIS login credentials in File>Properties>WX", MsgBoxStyle.OkOnly, "Australia WX Manager")
            End

        End Try

    End Sub

    Public Sub LogonToNIS()
        Try
            Dim col As HtmlElementCollection
            Dim ElementTag As String

            ' Three separate passes over the input elements: one fills the username field, one
            ' fills the password field, and one clicks Submit.
            col = Browser2.WebBrowser1.Document.GetElementsByTagName("Input")
            For Each ele As HtmlElement In col
                ElementTag = ele.GetAttribute("name")
                If ElementTag = "UserName" Then
                    ele.SetAttribute("Value", NISUsername)
                End If
            Next

            col = Browser2.WebBrowser1.Document.GetElementsByTagName("Input")
            For Each ele As HtmlElement In col
                ElementTag = ele.GetAttribute("name")
                If ElementTag = "Password" Then
                    ele.SetAttribute("Value", NISPassword)
                End If
            Next

            ' The stage name is changed before the click, so it already names the submitted page
            ' when that page's load completes.
            WhoCallsBrowser2 = "NAIPSHome"

            col = Me.Browser2.WebBrowser1.Document.GetElementsByTagName("Input")
            For Each ele As HtmlElement In col
                If (ele.GetAttribute("value")).Equals("Submit") Then
                    ele.InvokeMember("click")
                End If
            Next

        Catch ex As Exception
            If Silent = False Then
                My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, ControlChars.CrLf & "3- NIS logon unsuccessful. Check logon credentials", True, System.Text.Encoding.ASCII)
                MsgBox("NIS logon unsuccessful. Check logon credentials", MsgBoxStyle.OkOnly, "Australia WX Manager")

            Else
                My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, ControlChars.CrLf & "3- NIS logon unsuccessful. Check credentials in File>Properties>WX", True, System.Text.Encoding.ASCII)

            End If

            End

        End Try

    End Sub

    Public Sub BrowseAreaBriefing()
        ' Incremented before the page is requested so that AutoCompleteAreaBriefing and
        ' SaveBriefing see a 1-based request number, 1 for the first request.
        RequestCounter = RequestCounter + 1
        WhoCallsBrowser3 = "NAIPSAreaBriefing"

        Try
            ' A new hidden browser form is created for every request.
            Browser3 = New Form3

            Browser3.WebBrowser1.Url = New Uri(BriefingURL)
            Browser3.WebBrowser1.Refresh()
            Browser3.Hide()

        Catch ex As Exception
            If Silent = False Then
                My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, ControlChars.CrLf & "2- Unable to access Wx at this time", True, System.Text.Encoding.ASCII)
                MsgBox("Unable to access WX at this time.", MsgBoxStyle.OkOnly, "Australian WX Manager")

            Else
                My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, ControlChars.CrLf & "2- Unable to access Wx at this time", True, System.Text.Encoding.ASCII)

            End If

            End

        End Try

    End Sub

    Public Sub AutoCompleteAreaBriefing()
        Try
            Dim col As HtmlElementCollection
            Dim ElementTag As String
            ' iCounter counts codes placed in this form only, while AreaCounter keeps the total
            ' across all requests.
            iCounter = 0

            col = Browser3.WebBrowser1.Document.GetElementsByTagName("input")
            For Each ele As HtmlElement In col
                ElementTag = ele.GetAttribute("name")
                ' Fills up to five fields whose names start with BriefingArea, taking the code at
                ' index (RequestCounter-1)*5+iCounter; for request 2 the first field gets index 5,
                ' "45", written as "9450". In request 7 indexes 30 to 33 are used, and AreaCounter
                ' reaching 34 stops a fifth field so index 34 is never read.
                If Strings.Left(ElementTag, 12) = "BriefingArea" And iCounter < 5 And AreaCounter < WXAreas.Length Then
                    ele.SetAttribute("Value", "9" + WXAreas((RequestCounter - 1) * 5 + iCounter) + "0")
                    iCounter = iCounter + 1
                    AreaCounter = AreaCounter + 1
                End If
            Next

            col = Browser3.WebBrowser1.Document.GetElementsByTagName("Input")
            For Each ele As HtmlElement In col
                ElementTag = ele.GetAttribute("name")
                ' Clicks the input named Notam before the form is submitted.
                If ElementTag = "Notam" Then
                    ele.InvokeMember("click")
                End If
            Next

            WhoCallsBrowser3 = "NAIPSAreaBriefingResults"

            col = Browser3.WebBrowser1.Document.GetElementsByTagName("Input")
            For Each ele As HtmlElement In col
                If (ele.GetAttribute("value")).Equals("Submit") Then
                    ele.InvokeMember("click")
                End If
            Next

            ' Seven is the request count that the 34 codes in WXAreas give at five per request.
            Label1.Text = "Briefing request " & RequestCounter & " of 7 sent..."

        Catch ex As Exception
            If Silent = False Then
                My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, ControlChars.CrLf & "2- Unable to access Wx at this time", True, System.Text.Encoding.ASCII)
                MsgBox("Unable to access WX at this time", MsgBoxStyle.OkOnly, "Australian WX Manager")

            Else
                My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, ControlChars.CrLf & "2- Unable to access Wx at this time", True, System.Text.Encoding.ASCII)

            End If

            End

        End Try

    End Sub

    Public Sub SaveBriefing()
        Try
            My.Computer.FileSystem.CreateDirectory(OutputPath)

            If RequestCounter = 1 Then
                ' first file extracted
                WxText = "AUSTRALIA WX AREA BRIEFING" & ControlChars.CrLf
            Else
                ' all subsequent files extracted
                WxText = ""
            End If

            ' The opening tag is 22 characters long, so adding 22 to its 1-based position points
            ' at the first briefing character; a tag at 100 gives parseStart 122. parseEnd is the
            ' last character before the closing pre tag.
            parseStart = InStr(1, Rawstring, "<pre class=" & ControlChars.Quote & "briefing" & ControlChars.Quote & ">", CompareMethod.Binary) + 22
            parseEnd = InStr(parseStart, Rawstring, "</pre>", CompareMethod.Binary) - 1

            If RequestCounter <> 1 Then
                ' For later requests, the text up to the first run of six dashes plus 15 more
                ' characters is dropped, so only the first request keeps that leading part of the
                ' page.
                parseStart = InStr(parseStart, Rawstring, "------", CompareMethod.Binary) + 21
            End If

            ' Mid with length parseEnd-parseStart+1 takes everything from parseStart through
            ' parseEnd inclusive.
            WxText = WxText + Mid(Rawstring, parseStart, parseEnd - parseStart + 1)

            ' The raw file receives the unfiltered extract; appending with True accumulates all
            ' requests, each followed by a blank line.
            My.Computer.FileSystem.WriteAllText(OutputPath & "\" & WxRawDocname, WxText & ControlChars.CrLf & ControlChars.CrLf, True, System.Text.Encoding.ASCII)

            ' ###   New Code - remove superseded TAF and METAR   ###        
            RemoveSupersededTAF_METAR()

            ' WxFinalText comes from RemoveSupersededTAF_METAR, which rebuilds it from WxText, so
            ' this call must come after WxText is complete.
            My.Computer.FileSystem.WriteAllText(OutputPath & "\" & WxDocname, WxFinalText & ControlChars.CrLf & ControlChars.CrLf, True, System.Text.Encoding.ASCII)
            ' ###   End of new Code - remove superseded TAF and METAR 

            If AreaCounter < WXAreas.Length Then
                ' Each saved result triggers the next request, so the run continues until all 34
                ' codes have been sent, and then the log gets code 0 and the process ends.
                BrowseAreaBriefing()

            Else
                My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, ControlChars.CrLf & "0- Program terminated normally", True, System.Text.Encoding.ASCII)
                End

            End If

        Catch ex As Exception
            If Silent = False Then
                My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, ControlChars.CrLf & "4- Unable to save briefing", True, System.Text.Encoding.ASCII)
                MsgBox("Unable to save briefing", MsgBoxStyle.OkOnly, "Australian WX Manager")

            Else
                My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, ControlChars.CrLf & "4- Unable to save briefing", True, System.Text.Encoding.ASCII)

            End If

            End

        End Try

    End Sub

    Public Sub RemoveSupersededTAF_METAR()
        ' This code enables all requested TAFs & METARs (regardless of Status) to be saved to the PFMS format
        ' file, which is usually active (Y) but is occasionally cancelled (N) followed by a new Active file.

        Try
            ' Positions here are 1-based, as InStr and Mid use them, so endPosition is also the
            ' last character of WxText.
            Dim endPosition As Integer = WxText.Length
            Dim Position1 As Integer = 1    ' start position in doc file for current report
            Dim Position2 As Integer        ' end position in doc file for current report
            Dim StartPosition As Integer = 1
            Dim CopyStartPosition As Integer = 1
            Dim TempString As String = ""
            Dim Position3 As Integer    ' end position of Status bracket
            Dim Exitwhile As Boolean = False

            WxFinalText = ""

            While Exitwhile = False
                ' Each step finds the next " (" and takes the bracket contents up to the following
                ' ")"; the search resumes after the bracket, so the loop always moves forward.
                Position1 = InStr(Position1, WxText, " (", CompareMethod.Binary) + 2
                If Position1 = 2 Then
                    ' No such bracket: the TAF search below starts at the end and finds none.
                    Position3 = endPosition
                    Exit While
                End If
                Position3 = InStr(Position1, WxText, ")", CompareMethod.Binary)
                TempString = Mid(WxText, Position1, Position3 - Position1)

                ' The scan stops at a bracket of exactly four characters beginning with Y and
                ' followed directly by a line feed; for text "(Y123)" then a line feed, TempString
                ' is "Y123" and Position3 stays on the ")".
                If TempString.Length = 4 And Strings.Left(TempString, 1) = "Y" And Mid(WxText, Position3 + 1, 1) = Chr(10) Then
                    ' exit while loop when end of new TAF or METAR reached (usually Active file - not cancelled with subsq. new Active file)
                    Exitwhile = True
                End If

            End While

            ' TAF reports are searched for only after the bracket where the first scan stopped; 0
            ' means no TAF and the outer loop is skipped.
            Position1 = InStr(Position3, WxText, "TAF", CompareMethod.Binary)

            While Position1 <> 0
                Dim nTAFs As Integer = 0
                Dim takeTAFcovered1 As Boolean = False
                ' Each pass starts from the StartPosition left by the previous pass, so it
                ' searches further into the text.
                Dim CopyArea1 As Integer = StartPosition

                While takeTAFcovered1 = False
                    CopyArea1 = InStr(CopyArea1, WxText, " (", CompareMethod.Binary) + 2

                    ' Exit startup loop when start of new TAF or METAR reached (ie. start of document)
                    If CopyArea1 = 2 Then
                        StartPosition = endPosition
                        takeTAFcovered1 = True
                    End If

                    ' Exit startup loop when end of Superseded file reached (usually cancelled with subsq. new Active file)
                    If takeTAFcovered1 = False And InStr(CopyArea1, WxText, ")", _
                        CompareMethod.Binary) - CopyArea1 = 4 And InStr(1, Mid(WxText, CopyArea1, _
                        InStr(CopyArea1, WxText, ")", CompareMethod.Binary) - CopyArea1), _
                        " ", CompareMethod.Binary) = 0 And InStr(CopyArea1, WxText, Chr(10), CompareMethod.Binary) - _
                        InStr(CopyArea1, WxText, ")", CompareMethod.Binary) = 1 And Mid(WxText, CopyArea1, 1) = "Y" Then

                        StartPosition = CopyArea1
                        takeTAFcovered1 = True
                    End If

                End While

                ' Runs while a TAF position is non-zero and not past StartPosition, so only TAFs
                ' before the bracket found above are counted in this pass; nTAFs is reset on every
                ' outer pass.
                While Not (Position1 > StartPosition Or Position1 = 0)
                    nTAFs = nTAFs + 1

                    If nTAFs > 1 Then
                        ' Skip copy if first TAF (corresponds to last file extracted)
                        ' Copies from CopyStartPosition up to and including this TAF's position.
                        ' The next copy resumes after the following blank line, and the +2 steps
                        ' over both line feeds.
                        WxFinalText = WxFinalText + Mid(WxText, CopyStartPosition, Position1 - CopyStartPosition + 1)
                        CopyStartPosition = InStr(Position1, WxText, Chr(10) + Chr(10), CompareMethod.Binary) + 2
                    End If

                    ' After the first hit, only a line feed followed by four spaces and TAF plus a
                    ' space counts as the next report.
                    Position1 = InStr(Position1 + 1, WxText, Chr(10) + "    TAF ", CompareMethod.Binary)

                End While

                If StartPosition <> endPosition And Position1 <> 0 Then
                    Position2 = StartPosition
                    Position3 = InStr(Position2, WxText, ")", CompareMethod.Binary)
                    TempString = Mid(WxText, Position2, Position3 - Position2)

                End If

            End While

            ' Appends everything from CopyStartPosition to the end; if nothing was copied,
            ' CopyStartPosition is still 1 and the whole of WxText is used.
            WxFinalText = WxFinalText + Mid(WxText, CopyStartPosition, endPosition - CopyStartPosition + 1)


        Catch ex As Exception
            If Silent = False Then
                My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, ControlChars.CrLf & "6- Error removing superseded TAF", True, System.Text.Encoding.ASCII)
                MsgBox("Error removing superseded TAF", MsgBoxStyle.OkOnly, "Australian WX Manager")

            Else
                My.Computer.FileSystem.WriteAllText(OutputPath & "\" & LogFileName, ControlChars.CrLf & "6- Error removing superseded TAF", True, System.Text.Encoding.ASCII)

            End If

            End

        End Try

    End Sub

    Public Function URLAvailable(ByVal URL As String) As Boolean
        ' Checks if a website exists - uses Internet Info from PC to run this function
        Dim WebReq As System.Net.WebRequest
        ' Any failure while creating the request or getting a response, such as a malformed URL,
        ' no connection or an HTTP error status raised as an exception, makes the function return
        ' False.
        Dim WebResp As System.Net.WebResponse

        Try
            WebReq = System.Net.WebRequest.Create(URL)
            WebResp = WebReq.GetResponse()
            ' The response is closed at once because only reachability is needed and its body is
            ' never read.
            WebResp.Close()

        Catch
            Return False
        End Try

        Return True

    End Function

End Class
