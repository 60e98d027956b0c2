''' <summary>
''' Continues the NAIPS briefing after logon by reacting to page loads in its own browser:
''' WhoCallsBrowser3 names the awaited page, and when the page text confirms it, the step is cleared
''' and the matching next action on Form1 runs.
''' </summary>
Public Class Form3
    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted

        Form1.Rawstring = Form1.Browser3.WebBrowser1.DocumentText

        If Form1.WhoCallsBrowser3 = "NAIPSAreaBriefing" And InStr(1, Form1.Rawstring, "Area Briefing") <> 0 Then
            Form1.WhoCallsBrowser3 = ""

            'next accesses the Area briefing page and sets the variables for the briefing
            Form1.AutoCompleteAreaBriefing()
        End If


        If Form1.WhoCallsBrowser3 = "NAIPSAreaBriefingResults" And InStr(1, Form1.Rawstring, "Area Briefing Results") <> 0 Then
            Form1.WhoCallsBrowser3 = ""
            Form1.SaveBriefing()
        End If
    End Sub
End Class
