Imports System.IO
Imports netDumbster.smtp
Imports Xunit

' Each test starts the built program as its users do (mono, on the display that xvfb-run gives),
' with its mail server pointed at a loopback SMTP server of the test's own, and answers its
' questions with xdotool.
Public Class ProgramTests
    Implements IDisposable

    Private ReadOnly Program As String = Path.Combine(AppContext.BaseDirectory, "WindowsApplication1.exe")
    Private ReadOnly Server As SimpleSmtpServer = Configuration.Configure().WithAddress(Net.IPAddress.Loopback).WithRandomPort().Build()

    <Fact>
    Public Sub NoClosesTheProgram()
        Assert.Equal(0, Answer("No"))
        Assert.Equal(0, Server.ReceivedEmailCount)
    End Sub

    <Fact>
    Public Sub YesThenYesMailsTheAlertToLaptopAlerts()
        Assert.Equal(0, Answer("Yes", "Yes"))
        Dim Alert As SmtpMessage = Assert.Single(Server.ReceivedEmail)
        Assert.Equal("DAMAGE_ALERT@HILLCREST-SCHOOL.EXAMPLE", Alert.FromAddress.Address)
        Assert.Equal("LaptopAlerts@hillcrest-school.example", Assert.Single(Alert.ToAddresses).Address)
        Assert.Equal("Laptop Damage Alert" & Environment.MachineName, Alert.Subject)
        Assert.Equal("User " & Environment.UserName & " has reported that Machine " & Environment.MachineName & " is damaged", Alert.MessageParts(0).BodyData.Trim)
    End Sub

    <Fact>
    Public Sub YesThenYesClosesQuietlyWhenTheMailServerIsDown()
        Server.Stop()
        Assert.Equal(0, Answer("Yes", "Yes"))
    End Sub

    <Fact>
    Public Sub YesThenNoSendsNothing()
        Assert.Equal(0, Answer("Yes", "No"))
        Assert.Equal(0, Server.ReceivedEmailCount)
    End Sub

    ' Writes the program's whole config, starts it, clicks the buttons in turn, and returns its exit
    ' code once it ends by itself, having printed nothing.
    Private Function Answer(ParamArray Buttons() As String) As Integer
        File.WriteAllText(Program & ".config", "<configuration><system.net><mailSettings><smtp><network host=""127.0.0.1"" port=""" & Server.Configuration.Port & """ /></smtp></mailSettings></system.net></configuration>")
        Dim App As Process = Process.Start(New ProcessStartInfo("mono", """" & Program & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim Printed As Task(Of String) = App.StandardOutput.ReadToEndAsync
        Try
            Xdotool("search --sync --onlyvisible --name ""^Hillcrest School$""")
            For Each Button As String In Buttons
                ' Waits until the question that was answered is gone, so that the next button
                ' found belongs to the next question.
                Dim Visible As String = "--onlyvisible --name ""^" & Button & "$"""
                Dim Window As String = Xdotool("search --sync " & Visible).Trim
                Xdotool("mousemove --window " & Window & " 10 10 click 1")
                Do While Xdotool("search " & Visible).Split(ChrW(10)).Contains(Window)
                Loop
            Next
            Assert.True(App.WaitForExit(30000), "the program did not end by itself")
            Assert.Equal("", Printed.Result)
            Return App.ExitCode
        Finally
            If Not App.HasExited Then App.Kill()
        End Try
    End Function

    Private Function Xdotool(Arguments As String) As String
        Dim Run As Process = Process.Start(New ProcessStartInfo("xdotool", Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim Output As String = Run.StandardOutput.ReadToEnd
        Run.WaitForExit()
        Return Output
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class
