''' <summary>The jobs, each through the built program run as its users start it, against the NAIPS stand-in.</summary>
Public Class ProgramTests
    Implements IClassFixture(Of NaipsStandIn)

    Private ReadOnly StandIn As NaipsStandIn
    Private ReadOnly Logon As String
    Private ReadOnly Briefing As String

    Public Sub New(ByVal standIn As NaipsStandIn)
        Me.StandIn = standIn
        Logon = standIn.Url & "Account/Logon"
        Briefing = standIn.Url & "Briefing/Area"
    End Sub

    <Fact>
    Public Sub BriefingRun_SavesEveryAreaRawAndWithoutSupersededTafs()
        ' The output folder, user, password, an empty fourth argument, both URLs and /S as
        ' seventh; Run gives the OUT folder under a new working folder.
        Dim output As String = StandIn.Run("OUT", "PILOT", "Secret1", "", Logon, Briefing, "/S")

        Dim raw As String = File.ReadAllText(Path.Combine(output, "AUSRawBriefing.txt"))
        Dim final As String = File.ReadAllText(Path.Combine(output, "AUSBriefing.txt"))
        ' Only area lines of areas.txt start with a digit, and their first two characters are the
        ' area code.
        For Each area As String In File.ReadLines(Path.Combine(StandIn.Folder, "areas.txt")).Where(Function(l) Char.IsDigit(l(0)))
            Assert.Contains("AREA " & area.Substring(0, 2) & " FORECAST", raw)
        Next
        Assert.Contains("AREA 30 NOTAM", raw)
        ' The raw file keeps the earlier YPPH TAF that the final file must drop, while the amended
        ' TAF stays in both.
        Assert.Contains("TAF YPPH 160430Z", raw)
        Assert.DoesNotContain("TAF YPPH 160430Z", final)
        Assert.Contains("TAF AMD YPPH 160512Z", final)
        Assert.EndsWith(vbCrLf & "0- Program terminated normally", File.ReadAllText(Path.Combine(output, "AustraliaWx.log")))
    End Sub

    <Fact>
    Public Sub LogonFailures_AreLoggedWithTheirCodes()
        Assert.StartsWith("3- ", StandIn.LastLogLine("PILOT", "wrong", Logon, Briefing))
        Assert.StartsWith("7- ", StandIn.LastLogLine("RETIRED", "Secret3", Logon, Briefing))
        Assert.StartsWith("3- ", StandIn.LastLogLine("STUDENT", "wrong", Logon, Briefing))
        Assert.StartsWith("3- ", StandIn.LastLogLine("STUDENT", "wrong", Logon, Briefing))
        Assert.StartsWith("1- ", StandIn.LastLogLine("STUDENT", "wrong", Logon, Briefing))
        ' A seventh argument other than /S keeps silent mode too.
        Assert.StartsWith("5- ", StandIn.LastLogLine("PILOT", "Secret1", "http://127.0.0.1:9/naips/Account/Logon", Briefing, "X"))
    End Sub

    <Fact>
    Public Sub BriefingFailures_AreLoggedWithTheirCodes()
        Assert.StartsWith("2- ", StandIn.LastLogLine("PILOT", "Secret1", Logon, "no url"))

        ' A stand-in that knows no area answers the first request with a results page that holds no briefing.
        Dim noAreas As String = StandIn.Start(Path.GetTempFileName())
        Assert.StartsWith("4- ", StandIn.LastLogLine("PILOT", "Secret1", noAreas & "Account/Logon", noAreas & "Briefing/Area"))
    End Sub

    <Fact>
    Public Sub FewerThanSixArguments_EndAtOnceWithoutALog()
        ' Only five arguments, one short of the six the program needs before it writes a log.
        Dim output As String = StandIn.Run("OUT", "PILOT", "Secret1", "", Logon)

        Assert.False(File.Exists(Path.Combine(output, "AustraliaWx.log")))
    End Sub

End Class
