''' <summary>
''' Asks on load whether the keyboard has missing keys, and only after a second Yes emails the
''' current user and machine names to a fixed address; every path then exits the application, so the
''' form is never shown for use.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Answer As Integer = MsgBox("Before we continue, please answer this question. Are there any keys missing from the keyboard on this machine?", vbSystemModal + vbQuestion + vbYesNo, "Hillcrest School")
        If Answer = vbYes Then
            ' Answer is reused for the confirmation, so a No at either prompt skips the email.
            Answer = MsgBox("Are you sure, there are definitely key missing on the machine you are using? Clicking yes will send an e-mail with this information, including your username.", vbYesNo + vbQuestion + vbSystemModal, "Hillcrest School")
            If Answer = vbYes Then
                Dim ServiceAlertMail As New Net.Mail.MailMessage
                With ServiceAlertMail
                    .From = New Net.Mail.MailAddress("DAMAGE_ALERT@HILLCREST-SCHOOL.EXAMPLE")
                    .To.Add("LaptopAlerts@hillcrest-school.example")
                    ' The machine name is joined directly after "Alert" with no separator.
                    .Subject = "Laptop Damage Alert" & System.Environment.MachineName
                    .Body = "User " & System.Environment.UserName & " has reported that Machine " & System.Environment.MachineName & " is damaged"
                End With
                ' With no arguments the client reads its host and port from the application's mail
                ' settings configuration.
                Dim SMTP As New Net.Mail.SmtpClient()
                ' Send blocks until the server accepts the message, so the exit below waits for
                ' it; an unreachable or refusing server still lets the program close quietly.
                Try
                    SMTP.Send(ServiceAlertMail)
                Catch ex As Net.Mail.SmtpException
                End Try
            End If
        End If
        ' Reached after either No answer, a sent email, or a caught send failure.
        Application.Exit()

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
End Class
