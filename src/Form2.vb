''' <summary>
''' Drives the NAIPS logon from page loads. Each load checks which step is waiting (WhoCallsBrowser2)
''' and what the page text contains.
''' </summary>
Public Class Form2
    ''' <summary>
    ''' Runs after every page load; the checks are separate Ifs, not ElseIf, so each one tests the
    ''' same page text, and a block that clears WhoCallsBrowser2 stops the later NAIPSHome checks
    ''' from matching.
    ''' </summary>
    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted

        ' Form3's handler also writes Rawstring, so it holds whichever page loaded last.
        Form1.Rawstring = Form1.Browser2.WebBrowser1.DocumentText

        ' The login form without an error message means credentials still need submitting.
        If Form1.WhoCallsBrowser2 = "NAIPSLogon" And InStr(1, Form1.Rawstring, "NAIPS Login") <> 0 And InStr(1, Form1.Rawstring, "Invalid User Name or Password") = 0 Then
            Form1.WhoCallsBrowser2 = ""
            ' With the increment near the end of this handler, a load handled here adds two to
            ' LogonAttempt.
            Form1.LogonAttempt = Form1.LogonAttempt + 1
            Form1.LogonToNIS()
        End If



        'account locked
        If Form1.WhoCallsBrowser2 = "NAIPSHome" And InStr(1, Form1.Rawstring, "NAIPS Login") <> 0 And InStr(1, Form1.Rawstring, "This account has been locked") <> 0 Then
            ' The locked check runs first and each failure block ends the program with End, so a
            ' page with both locked and invalid-password text is reported only as locked.
            Form1.Label1.Text = "NAIPS Logon locked."
            If Form1.Silent = True Then
                ' In silent mode the message is appended in ASCII to the log file in OutputPath,
                ' not shown; the leading newline starts each entry on its own line.
                My.Computer.FileSystem.WriteAllText(Form1.OutputPath & "\" & Form1.LogFileName, vbNewLine & "1- NIS Logon locked. Wait at least 15 minutes before trying again", True, System.Text.Encoding.ASCII)
            Else
                MsgBox("NIS logon locked. Wait at least 15 minutes before trying again", MsgBoxStyle.OkOnly, "Australia WX Manager")
            End If
            End
        End If

        'account failed
        If Form1.WhoCallsBrowser2 = "NAIPSHome" And InStr(1, Form1.Rawstring, "NAIPS Login") <> 0 And InStr(1, Form1.Rawstring, "Invalid User Name or Password") <> 0 Then
            Form1.Label1.Text = "NAIPS Logon unsuccessful."
            If Form1.Silent = True Then
                My.Computer.FileSystem.WriteAllText(Form1.OutputPath & "\" & Form1.LogFileName, vbNewLine & "3- NIS logon unsuccessful. Check logon credentials", True, System.Text.Encoding.ASCII)
            Else
                MsgBox("3- NIS logon unsuccessful. Check logon credentials", MsgBoxStyle.OkOnly, "Australia WX Manager")
            End If
            End
        End If


        'pswd expired
        If Form1.WhoCallsBrowser2 = "NAIPSHome" And InStr(1, Form1.Rawstring, "NAIPS Login") <> 0 And InStr(1, Form1.Rawstring, "Reset Account Password") <> 0 Then
            Form1.Label1.Text = "NAIPS Logon unsuccessful."
            If Form1.Silent = True Then
                My.Computer.FileSystem.WriteAllText(Form1.OutputPath & "\" & Form1.LogFileName, vbNewLine & "7- NIS logon unsuccessful. NAIPS password has expired", True, System.Text.Encoding.ASCII)
            Else
                MsgBox("7- NIS logon unsuccessful. NAIPS password has expired", MsgBoxStyle.OkOnly, "Australia WX Manager")
            End If
            End
        End If


        'look for successful logon
        If Form1.WhoCallsBrowser2 = "NAIPSHome" And InStr(1, Form1.Rawstring, "NAIPS Home Page") <> 0 Then

            Form1.Label1.Text = "NAIPS Logon succeeded."
            ' Clearing the step stops the attempt-limit check below from firing on this page.
            Form1.WhoCallsBrowser2 = ""
            Form1.BrowseAreaBriefing()
        End If


        Form1.Browser2.Refresh()
        ' Counts every load, whatever the step.
        Form1.LogonAttempt = Form1.LogonAttempt + 1
        ' Once the count passes 100, a login page still showing while the home page is awaited,
        ' with no specific error text, is reported as an unknown failure.
        If Form1.LogonAttempt > 100 And Form1.WhoCallsBrowser2 = "NAIPSHome" And InStr(1, Form1.Rawstring, "NAIPS Login") <> 0 And InStr(1, Form1.Rawstring, "NAIPS Home Page") = 0 Then
            Form1.WhoCallsBrowser2 = ""
            If Form1.Silent = True Then
                My.Computer.FileSystem.WriteAllText(Form1.OutputPath & "\" & Form1.LogFileName, vbNewLine & "8- Unexpected NAIPS response. Check that NAIPS logon credentials are entered correctly and that password has not expired", True, System.Text.Encoding.ASCII)
            Else
                MsgBox("8- Unexpected NAIPS response. Check that NAIPS logon credentials are entered correctly and that password has not expired", MsgBoxStyle.OkOnly, "Australia WX Manager")
            End If
            End
        End If
    End Sub
End Class
