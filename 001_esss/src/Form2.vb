''' <summary>
''' Registers the program's licence by driving an embedded web browser through a sequence of server
''' pages. Button1_Click checks the entered email, name and serial locally and, if they pass, loads
''' the login page. Every later step runs in WebBrowser1_DocumentCompleted, which reads the stage
''' field to tell which page just loaded, fills that page's form fields and submits it. When the
''' server reports success, a licence string built from the machine name and the user's details is
''' scrambled with SimpleCrypt and written to files under the common application data folder.
''' Exceptions are appended to an error log in that same folder.
''' </summary>
Public Class Form2
    Dim elm As HtmlElement
    ''' <summary>
    ''' Tracks which page the browser is expected to deliver next: 1 is the login page, 2 is the
    ''' details form and 3 is the final response. Each DocumentCompleted call moves it forward by
    ''' one, and several failure paths set it back to 1 before closing the form.
    ''' </summary>
    Dim stage As Byte = 1
    ''' <summary>
    ''' Sent to the server as the compname field and also built into the locally written licence
    ''' string.
    ''' </summary>
    Dim mahname As String = Environment.MachineName.ToString
    ''' <summary>
    ''' Root folder for the config files, the serial file and the error log, which all live in the
    ''' ES_Shutdown_Scheduler subfolder.
    ''' </summary>
    Dim path As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)

    ''' <summary>
    ''' Flips the high bit of each character. Codes below 128 gain 128 and codes above 128 lose 128,
    ''' so "A" (65) becomes Chr(193). Running it a second time restores 193 to 65, which means the
    ''' same function both scrambles and unscrambles text that contains no code-128 characters.
    ''' </summary>
    Function SimpleCrypt(ByVal Text As String) As String
        Dim i As Integer, Temp As String

        Temp = ""

        For i = 1 To Len(Text)
            If Asc(Mid(Text, i, 1)) < 128 Then
                Temp = CStr(Asc(Mid(Text, i, 1)) + 128)
            ElseIf Asc(Mid(Text, i, 1)) > 128 Then
                Temp = CStr(Asc(Mid(Text, i, 1)) - 128)
            End If
            ' Mid as a statement replaces the character in place, so Text is rewritten one
            ' position at a time.
            Mid(Text, i, 1) = Chr(CInt(Temp))
        Next i

        SimpleCrypt = Text

    End Function

    ''' <summary>
    ''' Lists every process that has the current process's name. It returns True only when one of
    ''' them started before this one, so a second copy of the program detects the first, while the
    ''' first copy always gets False.
    ''' </summary>
    Private Function AlreadyRunning() As Boolean
        Dim i As Integer

        Dim pCur As Process = System.Diagnostics.Process.GetCurrentProcess()
        Dim sProcessName As String = pCur.ProcessName
        Dim p() As Process = System.Diagnostics.Process.GetProcessesByName(sProcessName)

        If p.Length = 1 Then Return False

        For i = 0 To p.Length - 1
            If p(i).StartTime < pCur.StartTime Then
                Return True
            End If
        Next

        Return False

    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            'Check that email has an @ and the serial is 10 chars long (valid)
            If txtemail.Text.Contains("@") = True Then
                If txtname.Text.Length > 1 Then
                    If txtserial.Text.Length = 10 Then
                        If txtserial.Text.Chars(2) = txtemail.Text.Chars(1) Then

                            Dim pageaddress As String = "http://www.selbevan.example/programside/userlogin.php"
                            ' Only starts the page load. The result is handled in
                            ' WebBrowser1_DocumentCompleted, with stage still at 1.
                            WebBrowser1.Navigate(pageaddress)
                            Label7.Text = "Status: Working.."



                            ' Stops a second click from restarting navigation while the staged
                            ' page exchange is still running.
                            Button1.Enabled = False
                        Else
                            MessageBox.Show("Invalid Registration key", "Invalid Registration key", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            txtemail.Text = ""
                            txtname.Text = ""
                            txtserial.Text = ""
                        End If
                    Else
                        MessageBox.Show("Invalid Registration key", "Invalid Registration key", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        txtemail.Text = ""
                        txtname.Text = ""
                        txtserial.Text = ""
                    End If
                Else
                    MessageBox.Show("Name must contain atleast 2 letters", "Name must contain atleast 2 letters", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    txtname.Text = ""
                End If
            Else
                MessageBox.Show("Invalid Email", "Invalid Email", MessageBoxButtons.OK, MessageBoxIcon.Error)
                txtemail.Text = ""
            End If
        Catch ex As Exception
            ' The True argument appends to the log, so earlier errors are kept.
            My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\onerror\error.txt", vbCrLf & "Main App Interface (Registration 1) - " & ex.ToString, True)
            MsgBox("Exception Handled - Please contact me to fix this problem")
        End Try
    End Sub

    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        Try
            If stage = 1 Then
                ' The page text must contain "login page" before the form is filled. Any other
                ' result is treated as the server being unreachable.
                If WebBrowser1.DocumentText.Contains("login page") = True Then
                    Label7.Text = "Status: Working..."
                    ' Walks every element and fills the ones whose name matches a form field.
                    ' After that, the element named "submit" is clicked to post the form, which
                    ' fires DocumentCompleted again.
                    For i As Integer = 0 To WebBrowser1.Document.All.Count - 1
                        elm = WebBrowser1.Document.All(i)

                        If elm.Name = "serial" Then
                            elm.InnerText = txtserial.Text
                        End If
                        If elm.Name = "valid" Then
                            elm.InnerText = "VALIDATION_CODE_PLACEHOLDER"
                        End If
                    Next
            
                    WebBrowser1.Document.All("submit").InvokeMember("click")
                    ' Advanced only after the submit click, so the next DocumentCompleted event is
                    ' handled as the details form.
                    stage = 2
                Else
                    Label7.Text = "Status: N/A"
                    MessageBox.Show("Cannot contact server. Please make sure you are online. If this proplem persists while you are online please contact me using the contact tab on the main interface.", "Error connecting to server", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    stage = 1
                    Me.Close()
                End If
            ElseIf stage = 2 Then
                If WebBrowser1.DocumentText.Contains("") = True Then
                    ' Fills the details form with the serial, the email, the machine name and the
                    ' user's name, then submits it and advances to stage 3.
                    For i As Integer = 0 To WebBrowser1.Document.All.Count - 1
                        elm = WebBrowser1.Document.All(i)

                        If elm.Name = "serial" Then
                            elm.InnerText = txtserial.Text
                        End If
                        If elm.Name = "email" Then
                            elm.InnerText = txtemail.Text
                        End If
                        If elm.Name = "compname" Then
                            elm.InnerText = mahname
                        End If
                        If elm.Name = "name" Then
                            elm.InnerText = txtname.Text
                        End If
                    Next


                    WebBrowser1.Document.All("submit").InvokeMember("click")
                    stage = 3
                Else
                    If WebBrowser1.DocumentText.Contains("works") = True Then

                    Else
                        Label7.Text = "Status: N/A"
                        MessageBox.Show("Invalid Key or Offline. If you have registered and recieved your registration key and it is not working please contact me using the contact tab on the main interface.", "Invalid Key or Offline", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        stage = 1
                        Me.Close()
                    End If
                End If
            ElseIf stage = 3 Then
                ' The response text is checked for "serial key in use" before "registered".
                If WebBrowser1.DocumentText.Contains("serial key in use") = True Then
                    Label7.Text = "Status: N/A"
                    MessageBox.Show("Registration key has already been activated by the purchaser. Only one activation per licence is allowed. Please contact me for further details!", "Registration key active!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Me.Close()
                ElseIf WebBrowser1.DocumentText.Contains("registered") = True Then
                    Label7.Text = "Status: Working...."

                    Dim name As String = txtname.Text
                    Dim email As String = txtemail.Text

                    ' Joins the machine name, the email's third character, the name's first
                    ' character, fixed separators and Int of the machine name length times 1.3.
                    ' For example, a 10-character name gives 13 and a 7-character name gives
                    ' Int(9.1) = 9.
                    Dim licence As String = mahname & "Åj" & email.Chars(2) & "HM" & name.Chars(0) & "aLl" & Int(Val(mahname.Length) * 1.3)

                    licence = SimpleCrypt(licence)

                    ' The False argument overwrites any earlier content. The licence file holds
                    ' the scrambled string, user.ezi holds the name and email on two lines, and
                    ' licence.ezl holds the raw serial.
                    My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\config\licence.ezi", licence, False)
                    My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\config\user.ezi", txtname.Text & vbCrLf & txtemail.Text, False)

                    My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\licence.ezl", txtserial.Text, False)
                    Try
                        Dim fi As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(path & "\ES_Shutdown_Scheduler\config\licence.ezi")
                        ' The read-only flag is OR-ed in after all three files are written, so it
                        ' adds to any existing attributes instead of replacing them. A failure
                        ' here is logged separately and does not undo the registration.
                        fi.Attributes = fi.Attributes Or IO.FileAttributes.ReadOnly
                        Dim fin As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(path & "\ES_Shutdown_Scheduler\config\user.ezi")
                        fin.Attributes = fin.Attributes Or IO.FileAttributes.ReadOnly
                        Dim final As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(path & "\ES_Shutdown_Scheduler\licence.ezl")
                        final.Attributes = final.Attributes Or IO.FileAttributes.ReadOnly
                    Catch ex As Exception
                        My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\onerror\error.txt", vbCrLf & "Main App Interface (Registration read only) - " & ex.ToString, True)
                        MsgBox("Exception Handled - Please contact me to fix this problem")
                    End Try

                    MessageBox.Show("Registration key has been activated. Thankyou for using ES Shutdown Scheduler. Please Restart your computer to enjoy the full features of SelbeVan - Shutdown Scheduler", "Registration key activated!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Me.Close()
                    DialogResult = MessageBox.Show("Do you wish to restart your computer now? Some features will be disabled untill you restart your computer.", "Do you wish to restart your computer now?", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                    If (DialogResult = DialogResult.Yes) Then
                        ' Forces running applications closed and restarts immediately. End then
                        ' terminates this program whichever answer is given.
                        Shell("shutdown -f -r -t 0")
                        End
                    Else
                        End
                    End If
                    Form1.Focus()
                Else
                    Label7.Text = "Status: N/A"
                    MessageBox.Show("Cannot contact server. Please make sure you are online. If this proplem persists while you are online please contact me using the contact tab on the main interface.", "Error connecting to server", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Me.Close()
                End If

            End If
        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText(path & "\ES_Shutdown_Scheduler\onerror\error.txt", vbCrLf & "Main App Interface (Registration 2) - " & ex.ToString, True)
            MsgBox("Exception Handled - Please contact me to fix this problem")
        End Try
    End Sub

    Private Sub LinkLabel2_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        ' Opens Dialog4 through its default instance without blocking this form.
        Dialog4.Show()
    End Sub
End Class
