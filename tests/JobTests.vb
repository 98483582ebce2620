Imports ELROREX.SpedV.Notificator

''' <summary>One test a job of the notificator, each through the running program.
''' A test that changes the server's task, drive state or link puts it back.</summary>
Public Class JobTests
    Implements IClassFixture(Of RunningProgram)

    ''' <summary>
    ''' xUnit makes one RunningProgram for the class and passes that same instance to every test, so
    ''' each test starts from whatever state the tests before it left.
    ''' </summary>
    Private ReadOnly program As RunningProgram

    Public Sub New(program As RunningProgram)
        Me.program = program
    End Sub

    ''' <summary>
    ''' The ?. gives Nothing while no msgboxTitle control exists, so an Eventually comparing it
    ''' keeps polling instead of throwing.
    ''' </summary>
    Private Function Title() As String
        Return program.LcdControl("msgboxTitle")?.Text
    End Function

    Private Function MessageBoxOpen() As Boolean
        ' Reads msgboxOpen from program.Lcd through RunningProgram.Hidden, looked up on the type
        ' G15.
        Return RunningProgram.Hidden(GetType(G15), "msgboxOpen", program.Lcd)
    End Function

    <Fact>
    Public Sub StartPutsUpTheTrayIconChecksForUpdatesLogsInAndShowsUserAndTask()
        Assert.Equal("SpedV Notificator", program.Tray.Text)
        Assert.Equal(5, program.Tray.ContextMenu.MenuItems.Count)
        Assert.Contains("Max Mustermann", program.StartTexts)
        Assert.Contains("Berlin (Baumarkt)", program.StartTexts)
        ' 12.5 & " t" turns the number into text with the test's current culture, so under a
        ' culture with a decimal comma the expected text is "12,5 t".
        Assert.Contains(12.5 & " t", program.StartTexts)
    End Sub

    <Fact>
    Public Sub FirstStartAsksForTheApiKeyAndSavesIt()
        ' GetTempFileName creates a unique empty file, so adding ".home" gives a directory name
        ' that no other run shares, and the program starts with no settings.
        Dim home = Directory.CreateDirectory(Path.GetTempFileName() & ".home").FullName
        Dim settings = Path.Combine(home, "SpedV", "Settings.json")
        Using app = Notificator.Start(home)
            Notificator.AnswerKeyPrompt("demo-key")
            ' The expected text, with a space after the colon, is the indented form that
            ' JObject.ToString writes. Eventually polls because the program writes the file after
            ' the prompt is answered.
            RunningProgram.Eventually(Function() File.Exists(settings) AndAlso File.ReadAllText(settings).Contains("""notificator.apikey"": ""demo-key"""))
            app.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub AnEmptyApiKeyClosesTheNotificator()
        Using app = Notificator.Start(Directory.CreateDirectory(Path.GetTempFileName() & ".home").FullName)
            Notificator.AnswerKeyPrompt("")
            ' WaitForExit(15000) returns True only if the process ended within 15 s, so a
            ' notificator that keeps running after the empty key fails the test.
            Assert.True(app.WaitForExit(15000))
        End Using
    End Sub

    <Fact>
    Public Sub AnInvalidApiKeyAsksAgainAndTheDataIsFetchedOnceAfterTheLogin()
        Dim home = Directory.CreateDirectory(Path.GetTempFileName() & ".home").FullName
        Directory.CreateDirectory(Path.Combine(home, "SpedV"))
        File.WriteAllText(Path.Combine(home, "SpedV", "Settings.json"), "{""server.ip"": ""127.0.0.1"", ""server.apiport"": 45350, ""notificator.apikey"": ""wrong-key""}")
        ' This is the number of request lines already logged. It is passed to Requests below, so
        ' the checks look only at the lines after it.
        Dim since = program.Requests().Length
        Using app = Notificator.Start(home)
            Notificator.AnswerKeyPrompt("demo-key")
            ' Waiting for convinfo, the last request of a fetch, ensures that one whole fetch was
            ' sent. The checked literal has cmd before id because Request sets id after cmd, and
            ' the server logs each line it reads after "<- ".
            RunningProgram.Eventually(Function() program.Requests(since).Any(Function(line) line.Contains("""convinfo""")))
            app.Kill()
        End Using
        ' A connection numbers its requests: login 1, then acttask 2, whoami 3, convinfo 4. A second
        ' fetch of the user data on it would send acttask as 3.
        Assert.DoesNotContain("<- {""cmd"":""acttask"",""id"":3}", program.Requests(since))
    End Sub

    <Fact>
    Public Sub ReconnectingLogsInAgainAndShowsTheUserData()
        Dim before = program.Logins()
        program.ClickMenu("Verbindung wiederherstellen")
        ' Both conditions must hold. A new login alone is not enough; coll_time being set shows
        ' that the user data was drawn after it.
        RunningProgram.Eventually(Function() program.Logins() > before AndAlso program.Lcd.coll_time IsNot Nothing)
    End Sub

    <Fact>
    Public Sub NotificationsMenuTurnsBalloonsOffAndOnAndSavesIt()
        Dim settings = Path.Combine(program.SpedVFolder, "Settings.json")
        program.ClickMenu("Windows-Benachrichtigungen")
        Assert.False(program.Tray.ContextMenu.MenuItems(0).Checked)
        Assert.Contains("""notificator.windows"": false", File.ReadAllText(settings))
        ' The second click returns the setting to true, its value when the test began, so later
        ' tests run with balloons on.
        program.ClickMenu("Windows-Benachrichtigungen")
        Assert.True(program.Tray.ContextMenu.MenuItems(0).Checked)
        Assert.Contains("""notificator.windows"": true", File.ReadAllText(settings))
    End Sub

    <Fact>
    Public Sub SpedVStartenStartsTheMainProgram()
        Dim log = Path.Combine(program.SpedVFolder, "started.log")
        ' Deleting an old log first means only this click can make the file appear. File.Delete
        ' does not throw when the file is missing.
        File.Delete(log)
        program.ClickMenu("SpedV starten")
        RunningProgram.Eventually(Function() File.Exists(log))
    End Sub

    <Fact>
    Public Sub ServerEventsOpenMessages()
        program.Send("ferry Calais;Dover;120;EUR;Fährlinie")
        RunningProgram.Eventually(Function() Title() = "Calais -> Dover")
        program.Send("deduct T-18")
        RunningProgram.Eventually(Function() Title() = "Neue Abrechnung (T-18)")
        ' The text runs over two labels, and the second ends in a space, as the kick text below
        ' does; TrimEnd removes it.
        Assert.Equal("8000 kg Maschinen von Köln nach München, gefahren von Erika Muster", program.LcdControl("msgboxText1").Text & program.LcdControl("msgboxText2").Text.TrimEnd())
        program.Send("tour T-17")
        RunningProgram.Eventually(Function() Title() = "Tour abgerechnet")
        program.Send("kick Wartung")
        RunningProgram.Eventually(Function() Title() = "Vom Server gekickt")
        Assert.Equal("Wartung ", program.LcdControl("msgboxText1").Text)
    End Sub

    <Fact>
    Public Sub ConvoyInfoChangesUpdateLiveDataWarnOfDamageAndFailureRemovesTheTask()
        Try
            ' Velocity and Distance are sent first, then Velocity alone. 77 km still being shown
            ' proves that a part that is not sent keeps its value.
            program.Send("conv {""Velocity"": ""93 km/h"", ""Distance"": ""77 km""}")
            RunningProgram.Eventually(Function() RunningProgram.Texts(program.Lcd.coll_live).Contains("93 km/h"))
            program.Send("conv {""Velocity"": ""94 km/h""}")
            RunningProgram.Eventually(Function() RunningProgram.Texts(program.Lcd.coll_live).Contains("94 km/h"))
            Assert.Contains("77 km", RunningProgram.Texts(program.Lcd.coll_live))

            program.Send("conv {""Damage"": 40.5}")
            RunningProgram.Eventually(Function() Title() = "Anhängerschaden!")
            program.Send("conv {""DrivState"": ""Failure""}")
            ' Finally sets Approaching and task T-17 back for the other tests. It does not wait
            ' for them to show.
            RunningProgram.Eventually(Function() program.Lcd.coll_task Is Nothing)
        Finally
            program.Send("conv {""DrivState"": ""Approaching""}")
            program.Send("task T-17")
        End Try
    End Sub

    <Fact>
    Public Sub TaskChangesRedrawOrRemoveTheTask()
        Try
            program.Send("task T-18")
            RunningProgram.Eventually(Function() RunningProgram.Texts(program.Lcd.coll_task).Contains("Maschinen"))
            ' "task" with no ID sets the server's task to an empty name. No task has that name, so
            ' TaskChanged carries null.
            program.Send("task")
            RunningProgram.Eventually(Function() program.Lcd.coll_task Is Nothing)
        Finally
            program.Send("task T-17")
        End Try
    End Sub

    <Fact>
    Public Sub LostConnectionShowsOnTheSplashUntilReconnected()
        Try
            ' Clear leaves no view, so the splash is drawn again even where it was the view before.
            program.Ui(Sub()
                           program.Lcd.DrawSpedV("Melde an ...")
                           program.Lcd.Clear()
                           program.Lcd.DrawSpedV("Rufe Daten ab ...")
                       End Sub)
            ' Hidden gives the LCDApp held in G15's _App. The splash status marquee must be among
            ' its controls, that is, actually drawn, before the link is dropped.
            Assert.Contains(program.LcdControl("marq_splash_stat"), CType(RunningProgram.Hidden(GetType(G15), "_App", program.Lcd), LCDApp).Controls)

            ' drop makes the server close every link. The client first shows the loss, then, after
            ' its 3 s wait, the reconnect text.
            program.Send("drop")
            RunningProgram.Eventually(Function() program.LcdControl("marq_splash_stat")?.Text = "Verbindung unterbrochen.")
            RunningProgram.Eventually(Function() program.LcdControl("marq_splash_stat").Text = "Verbindung wird wiederhergestellt...")
        Finally
            program.ClickMenu("Verbindung wiederherstellen")
            RunningProgram.Eventually(Function() program.Lcd.coll_time IsNot Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub LcdClockMessageBoxKeysAndBusView()
        Dim time = program.Lcd.lbl_time.Text
        RunningProgram.Eventually(Function() program.Lcd.lbl_time.Text <> time, 3)

        program.Send("ferry A;B;1;EUR;" & String.Join(" ", Enumerable.Repeat("Wort", 20)))
        RunningProgram.Eventually(Function() Title() = "A -> B")
        Dim firstOpened = Date.Now
        ' Twenty words wrap over three labels. The first holds the fixed text and 2 words, the
        ' second 7 and the third 11: 2 + 7 + 11 = 20, and each line ends in a space.
        Assert.Equal({"Fähre benutzt. - 1 EUR - Wort Wort ", "Wort Wort Wort Wort Wort Wort Wort ", "Wort Wort Wort Wort Wort Wort Wort Wort Wort Wort Wort "},
                     {program.LcdControl("msgboxText1").Text, program.LcdControl("msgboxText2").Text, program.LcdControl("msgboxText3").Text})
        program.PressKey("Back")
        Assert.False(MessageBoxOpen())
        ' A box opened after that keeps its own 30 s: the first box's timer does not close it.
        Threading.Thread.Sleep(3000)
        program.Send("ferry C;D;1;EUR;Fähre")
        RunningProgram.Eventually(Function() Title() = "C -> D")
        ' Worked times: the first box opened at 0 s, the second about 3 s later, and the check
        ' runs at 31 s. A timer from the first box would have closed it by then, while the second
        ' box's own 30 s run to about 33 s.
        Threading.Thread.Sleep(firstOpened.AddSeconds(31) - Date.Now)
        Assert.True(MessageBoxOpen())
        RunningProgram.Eventually(Function() Not MessageBoxOpen(), 5)

        ' Down switches to the live view. The conv event makes it redraw, and its texts must then
        ' include Scania R 500. A second Down in Finally undoes the switch.
        program.PressKey("Down")
        Try
            program.Send("conv {""Velocity"": ""50 km/h""}")
            RunningProgram.Eventually(Function() RunningProgram.Texts(program.Lcd.coll_live).Contains("Scania R 500"))
        Finally
            program.PressKey("Down")
        End Try

        Try
            program.Send("task")
            RunningProgram.Eventually(Function() program.Lcd.coll_task Is Nothing)
            program.Send("conv {""DrivState"": ""OMSI"", ""OMSI_Line"": ""42"", ""OMSI_Circ"": ""3"", ""OMSI_Dest"": ""Hbf"", ""OMSI_Delay"": ""+2"", ""OMSI_Next"": ""Rathaus""}")
            ' OMSI_Line 42 and OMSI_Circ 3 show as "42/3" twice, with OMSI_Dest, OMSI_Delay and
            ' OMSI_Next in this order.
            RunningProgram.Eventually(Function() RunningProgram.Texts(program.Lcd.coll_task).SequenceEqual({"42/3", "Hbf", "42/3", "+2", "Rathaus"}))
        Finally
            program.Send("conv {""DrivState"": ""Approaching""}")
            program.Send("task T-17")
        End Try
    End Sub
End Class

''' <summary>The notificator's exe in a process of its own, with the home folder given.</summary>
Public Module Notificator
    Public Function Start(home As String) As Process
        ' UseShellExecute must be False for EnvironmentVariables to apply. HOME points the program
        ' at the given folder, where the tests look for SpedV/Settings.json.
        Dim info As New ProcessStartInfo("mono", "ELROREXSpedVNotificator.exe") With {.WorkingDirectory = RunningProgram.Bin, .UseShellExecute = False}
        info.EnvironmentVariables("HOME") = home
        Return Process.Start(info)
    End Function

    Public Sub AnswerKeyPrompt(key As String)
        ' search --sync waits until a window whose whole name matches the anchored pattern exists,
        ' then prints its id. Trim drops the newline that follows the id.
        Dim prompt = Xdotool("search --sync --name ^ELROREX.SpedV.Notificator$").Trim()
        Xdotool("windowfocus --sync " & prompt)
        ' An empty key types nothing, so Return submits an empty prompt. --delay 20 puts 20 ms
        ' between keystrokes.
        If key <> "" Then Xdotool("type --delay 20 " & key)
        Xdotool("key Return")
    End Sub

    Private Function Xdotool(arguments As String) As String
        Dim run = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The output is read to its end before WaitForExit, so a full pipe can't keep xdotool from
        ' exiting.
        Dim output = run.StandardOutput.ReadToEnd()
        run.WaitForExit()
        Return output
    End Function
End Module
