Imports Microsoft.Win32
Imports WindowsApplication1

''' <summary>The public parts of Form1 that the jobs rest on, called in this process.</summary>
Public Class Form1Tests
    Implements IClassFixture(Of NaipsStandIn)

    Private ReadOnly StandIn As NaipsStandIn

    Public Sub New(ByVal standIn As NaipsStandIn)
        Me.StandIn = standIn
    End Sub

    <Fact>
    Public Sub RemoveSupersededTAF_METAR_KeepsTheFirstTafOfEachAerodrome()
        Dim form As New Form1
        Dim kept As String = "AUSTRALIA WX AREA BRIEFING" & vbCrLf & "AREAS 30" & vbLf & New String("-"c, 20) & vbLf & vbLf &
            "PERTH (YPPH)" & vbLf & "    TAF AMD YPPH 160512Z 1606/1712 23015KT 9999 SCT025" & vbLf & vbLf
        Dim superseded As String = "    TAF YPPH 160430Z 1606/1712 24010KT 9999 FEW030" & vbLf & vbLf
        Dim rest As String = "    METAR YPPH 160530Z 23014KT 9999 SCT025 24/14 Q1016" & vbLf & vbLf &
            "JANDAKOT (YPJT)" & vbLf & "    TAF YPJT 160400Z 1606/1618 23012KT 9999 FEW030" & vbLf & vbLf &
            "    METAR YPJT 160430Z 23010KT CAVOK 23/13 Q1016" & vbLf
        ' YPPH has two TAFs; the first, an amendment, is kept, and the later one in the text is
        ' the one expected to go, together with its blank line.
        form.WxText = kept & superseded & rest

        form.RemoveSupersededTAF_METAR()

        ' Only trailing line ends are left out of the comparison, so every other character of kept
        ' and rest must come back unchanged and in order.
        Assert.Equal((kept & rest).TrimEnd(), form.WxFinalText.TrimEnd())

        ' A batch with no aerodrome section ends, and is kept whole.
        form.WxText = "AREA 99 NOTAM" & vbLf & "C410/26 RWY 12 (EAST) CLOSED" & vbLf
        ' Run on another thread so that a call that never returns fails the test after ten seconds
        ' instead of hanging the run.
        Assert.True(Task.Run(AddressOf form.RemoveSupersededTAF_METAR).Wait(10000))
        Assert.Equal(form.WxText.TrimEnd(), form.WxFinalText.TrimEnd())
    End Sub

    <Fact>
    Public Sub GetParametersFromRegistry_ReadsTheSettingsKeyThatTheStorageRootSelects()
        Registry.SetValue("HKEY_CURRENT_USER\Software\JALTERIX\PocketFMS\AUSWXSettings", "ASAUsername", "PILOT")
        Registry.SetValue("HKEY_CURRENT_USER\Software\JALTERIX\PocketFMS\AUSWXSettings", "ASAPassword", "Secret1")
        Registry.SetValue("HKEY_CURRENT_USER\Software\WADMEMSTICK\PocketFMS\AUSWXSettings", "ASAUsername", "STICK")
        Registry.SetValue("HKEY_CURRENT_USER\Software\WADMEMSTICK\PocketFMS\AUSWXSettings", "ASAPassword", "Secret9")

        For Each setting As String() In {New String() {"/home/pilot/", "PILOT", "Secret1"}, New String() {"/media/PocketFMSOnU3/", "STICK", "Secret9"}}
            ' The storage root picks the settings key: "/home/pilot/" is expected to read JALTERIX
            ' and "/media/PocketFMSOnU3/" WADMEMSTICK, and OutputPath is the root followed by
            ' PocketFMS\WXTemp.
            Registry.SetValue("HKEY_CURRENT_USER\Software\PocketFMS", "PocketFMSUserStorageRoot", setting(0))
            Dim form As New Form1

            form.GetParametersFromRegistry()

            Assert.Equal(setting(0) & "PocketFMS\WXTemp", form.OutputPath)
            Assert.Equal(setting(1), form.NISUsername)
            Assert.Equal(setting(2), form.NISPassword)
            ' No aircraft value is written to the registry, so "ABC" is what the form is expected
            ' to give without one.
            Assert.Equal("ABC", form.AircraftID)
        Next
        ' Removes every key the test wrote, so that another run starts without them.
        For Each key As String In {"Software\PocketFMS", "Software\JALTERIX", "Software\WADMEMSTICK"}
            Registry.CurrentUser.DeleteSubKeyTree(key)
        Next
    End Sub

    <Fact>
    Public Sub URLAvailable_IsTrueOnlyWhenTheUrlAnswers()
        Dim form As New Form1

        Assert.True(form.URLAvailable(StandIn.Url & "Account/Logon"))
        Assert.False(form.URLAvailable(StandIn.Url & "Nowhere"))
        ' A loopback port on which the test expects nothing to listen, so the connection itself
        ' fails.
        Assert.False(form.URLAvailable("http://127.0.0.1:9/naips/Account/Logon"))
    End Sub

End Class
