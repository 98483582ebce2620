Imports ELROREX.SpedV.API.Objects.Live
Imports System.Media
Imports ELROREX.SpedV.API.Helpers
Imports ELROREX.SpedV.API.Enums
Imports ELROREX.SpedV.API.ServerCommunication
Imports ELROREX.SpedV.API.ServerCommunication.Answers
Imports ELROREX.SpedV.API.ServerCommunication.Helper

''' <summary>
''' Runs a tray notifier with no main form. On start it checks for an update and, if one exists,
''' starts a freshly downloaded Launcher.exe and ends. Otherwise it loads JSON settings, creates the
''' tray icon and, only when a certain process is running, g15Display plus a clock thread, then
''' connects with the stored API key and enters a message loop. ConnecttoServer replaces conn and
''' leads into ShowUserData, which fills actTask, whoami and cim. The WithEvents handlers on conn
''' then show balloon tips and redraw the display, and a missing or rejected key leads back through
''' SetAPIKey into ConnecttoServer.
''' </summary>
Module StartUp
    ''' <summary>
    ''' Starts as an empty JSON object, so every lookup returns its default until LoadSettings
    ''' replaces it; a failed load leaves this empty instance in place.
    ''' </summary>
    Public Settings As New JSONKeyValue("{}")
    '-------------------------

    Private WithEvents g15Display As G15
    ''' <summary>
    ''' Reassigned on every ConnecttoServer call; because the field is WithEvents, the Handles
    ''' subscriptions below move to each new instance automatically.
    ''' </summary>
    Private WithEvents conn As APIConnection
    ''' <summary>
    ''' Convoy state updated in place by RefreshData, both from the full fetch in ShowUserData and
    ''' from the partial changes pushed to Conn_ConvoyInfoChanged.
    ''' </summary>
    Private cim As New ConvoyInfoManager
    Private actTask As ActTaskAnswer
    Private whoami As Answer(Of API.Objects.Users.User)
    Private ni As System.Windows.Forms.NotifyIcon

    '-------------------------

    Private timethread As New Threading.Thread(AddressOf Thread_time)

    ''' <summary>
    ''' Rewrites the display clock once per second in an endless loop; Main starts this thread only
    ''' after creating g15Display, so the display exists here.
    ''' </summary>
    Private Sub Thread_time()
        While True
            If Not g15Display.lbl_time Is Nothing Then
                g15Display.lbl_time.Text = Now.ToShortDateString & " " & Now.ToLongTimeString
            End If

            Threading.Thread.Sleep(1000)
        End While
    End Sub

    ''' <summary>
    ''' Disposes the previous icon before building a new one so two icons never show; rebuilding is
    ''' also how the menu's checked state is refreshed after a toggle.
    ''' </summary>
    Public Sub CreateNI()
        If Not ni Is Nothing Then
            ni.Visible = False
            ni.Dispose()
        End If

        ni = New System.Windows.Forms.NotifyIcon
        ni.Icon = My.Resources.SpedV_Trans
        ni.Text = "SpedV Notificator"

        Dim cm As New System.Windows.Forms.ContextMenu
        Dim MenuItemsettings As New System.Windows.Forms.MenuItem("Windows-Benachrichtigungen", AddressOf changeNotificationSettings)

        ' Defaults to True when the key is absent, the same default that openNotification and
        ' changeNotificationSettings use.
        MenuItemsettings.Checked = Settings.GetValue(Of Boolean)("notificator.windows", True)
        ni.ContextMenu = cm
        cm.MenuItems.Add(MenuItemsettings)
        cm.MenuItems.Add(New System.Windows.Forms.MenuItem("SpedV starten", AddressOf openSpedV))
        cm.MenuItems.Add(New System.Windows.Forms.MenuItem("Verbindung wiederherstellen", Sub() ConnecttoServer()))
        cm.MenuItems.Add(New System.Windows.Forms.MenuItem("API-Key festlegen", Sub() SetAPIKey()))
        cm.MenuItems.Add(New System.Windows.Forms.MenuItem("Notificator beenden", AddressOf Close))

        AddHandler ni.DoubleClick, AddressOf openSpedV
        AddHandler ni.BalloonTipClicked, AddressOf openSpedV
        ni.Visible = True
    End Sub

    ''' <summary>
    ''' Flips the stored flag, saves it and rebuilds the menu; for example, a missing key reads as
    ''' True, so the first click stores False.
    ''' </summary>
    Private Sub changeNotificationSettings(sender As Object, e As EventArgs)
        Settings.SetValue(Of Boolean)("notificator.windows", Not Settings.GetValue(Of Boolean)("notificator.windows", True))
        SaveSettings()
        CreateNI()
    End Sub

    ''' <summary>
    ''' If a matching process is found, its window is activated and the method returns; the
    ''' executable in the Documents folder is started only when none is running.
    ''' </summary>
    Private Sub openSpedV(sender As Object, e As EventArgs)
        For Each p As Process In Process.GetProcessesByName("ELROREX SpedV")
            AppActivate(p.Id)
            Exit Sub
        Next

        Process.Start(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "ELROREX SpedV.exe"))
    End Sub

    ''' <summary>
    ''' The balloon tip depends on the setting, but the display message box is drawn whenever the
    ''' display exists.
    ''' </summary>
    Public Sub openNotification(title As String, text As String)
        If Settings.GetValue(Of Boolean)("notificator.windows", True) Then
            ni.ShowBalloonTip(5000, title, text, ToolTipIcon.Info)
        End If

        If Not g15Display Is Nothing Then g15Display.DrawMsgBox(title, text)

    End Sub

    ''' <summary>
    ''' Called from Main, from ConnecttoServer on an invalid key and from the display's Configure
    ''' event. The prompt is prefilled with the current key; cancelling the InputBox returns an
    ''' empty string, so an empty key ends the program through Close.
    ''' </summary>
    Private Sub SetAPIKey() Handles g15Display.Configure
        If Not g15Display Is Nothing Then g15Display.DrawSpedV("Konfiguration ...")

        Settings.SetValue(Of String)("notificator.apikey", InputBox("Bitte geben Sie den API-Key ein.", "ELROREX SpedV Notificator", Settings.GetValue(Of String)("notificator.apikey", "")))
        SaveSettings()


        If Settings.GetValue(Of String)("notificator.apikey", "") = "" Then
            Close()
        End If

        ConnecttoServer()
    End Sub

    ''' <summary>
    ''' Hides the icon first so it does not linger after the process ends; any failure in
    ''' ExitConnection, including conn still being Nothing, is swallowed so End is always reached.
    ''' </summary>
    Private Sub Close()
        ni.Visible = False
        Try
            conn.ExitConnection()
        Catch
        End Try

        End
    End Sub


    ''' <summary>
    ''' Settings must be loaded before CreateNI reads the notification flag and before the key
    ''' check; Application.Run keeps the process alive without a form so the icon and events keep
    ''' working.
    ''' </summary>
    Sub Main()

        'AutoUpdate
        If Not AppDomain.CurrentDomain.BaseDirectory.Contains("Debug") Then
            ' Skipped when running from a Debug folder. The presence of alpha.ini selects the
            ' alpha channel; in either channel an available update replaces Launcher.exe, starts
            ' it with the channel address as its argument and ends this process.
            If My.Computer.FileSystem.FileExists(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "alpha.ini")) Then
                'Alpha Client
                If (Checking.UpdateAvailable(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV"), "https://updates.example/Updates/SpedV/Alpha/")) Then
                    If My.Computer.FileSystem.FileExists(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "Launcher.exe")) Then My.Computer.FileSystem.DeleteFile(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "Launcher.exe"))
                    My.Computer.Network.DownloadFile("https://updates.example/Updates/SpedV/Alpha/Launcher.exe", IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "Launcher.exe"))
                    Process.Start(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "Launcher.exe"), "https://updates.example/Updates/SpedV/Alpha/")
                    End
                End If
            Else
                'normaler Client
                If (Checking.UpdateAvailable(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV"), "https://updates.example/Updates/SpedV/Client/")) Then
                    If My.Computer.FileSystem.FileExists(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "Launcher.exe")) Then My.Computer.FileSystem.DeleteFile(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "Launcher.exe"))
                    My.Computer.Network.DownloadFile("https://updates.example/Updates/SpedV/Client/Launcher.exe", IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "Launcher.exe"))
                    Process.Start(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "Launcher.exe"), "https://updates.example/Updates/SpedV/Client/")
                    End
                End If
            End If
        End If

        LoadSettings()

        ' The display and clock thread exist only if this process is found, which is why every
        ' other use of g15Display checks for Nothing.
        If Process.GetProcessesByName("LCore").Count > 0 Then
            g15Display = New G15("ELROREX SpedV Notificator")
            timethread.Start()
        End If

        CreateNI()

        If Settings.GetValue(Of String)("notificator.apikey", "") = "" Then
            SetAPIKey()
        Else
            ConnecttoServer()
        End If

        Application.Run()
    End Sub


    ''' <summary>
    ''' Damage is rounded to one decimal before and after the update, and the message box appears
    ''' only when the rounded values differ by more than 0.1, e.g. 12.3 to 12.5 gives 0.2; Math.Abs
    ''' makes a decrease trigger it as well.
    ''' </summary>
    Private Sub Conn_ConvoyInfoChanged(changed As List(Of ConvoyInfoPart)) Handles conn.OwnConvoyInfoChanged
        Dim damagebefore As Double
        damagebefore = Math.Round(cim.Damage, 1)

        cim.RefreshData(changed)
        ' In the Failure and OMSI drive states only the task view is redrawn, with no task passed,
        ' and the damage check and live data are skipped.
        If cim.DrivState = ConvoyInfoDriveState.Failure Or cim.DrivState = ConvoyInfoDriveState.OMSI Then
            If Not g15Display Is Nothing Then
                g15Display.DrawTask(Nothing, cim)
            End If
        Else
            If Math.Abs((damagebefore - Math.Round(cim.Damage, 1))) > 0.1 And Not g15Display Is Nothing Then
                g15Display.DrawMsgBox("Anhängerschaden!", "Erhöhung des Anhängerschadens auf " & cim.Damage)
            End If

            If Not g15Display Is Nothing Then g15Display.DrawLiveData(cim)
        End If
    End Sub

    Private Sub Conn_FerryUsed(from As String, too As String, value As Integer, currency As String, company As String) Handles conn.FerryUsed
        openNotification(from & " -> " & too, "Fähre benutzt. - " & value & " " & currency & " - " & company)
    End Sub

    Private Sub Conn_NewDeduct(task As API.Objects.Speditions.Task) Handles conn.NewDeduct
        openNotification("Neue Abrechnung (" + task.VisibleID + ")", task.Freightweight & " kg " & task.Freight.Name & " von " & task.StartCity.Name & " nach " & task.DestCity.Name & ", gefahren von " & task.User.FormatName)
    End Sub

    Private Sub Conn_NewPM(pm As API.Objects.Users.PrivateMessage) Handles conn.NewPrivateMessage
    End Sub

    Private Sub Conn_OwnTourDeducted(usr As API.Objects.Users.User, task As API.Objects.Speditions.Task) Handles conn.OwnTourDeducted
        openNotification("Tour abgerechnet", task.Freightweight & " kg " & task.Freight.Name & " von " & task.StartCity.Name & " nach " & task.DestCity.Name)
    End Sub

    ''' <summary>
    ''' Only the lost and reconnecting states change the display; all other states leave it as it
    ''' is.
    ''' </summary>
    Private Sub Conn_connectionStatusChanged(newState As AbstractClient.ConnectionState) Handles conn.ConnectionStatusChanged
        Select Case newState
            Case AbstractClient.ConnectionState.Connection_Lost
                If Not g15Display Is Nothing Then g15Display.DrawSpedV("Verbindung unterbrochen.")
            Case AbstractClient.ConnectionState.Reconnect
                If Not g15Display Is Nothing Then g15Display.DrawSpedV("Verbindung wird wiederhergestellt...")
        End Select
    End Sub

    ''' <summary>
    ''' The folder is created first because the file is written inside it; False overwrites instead
    ''' of appending, and a failed write is swallowed, leaving the change only in memory.
    ''' </summary>
    Public Sub SaveSettings()
        If Not My.Computer.FileSystem.DirectoryExists(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV")) Then
            My.Computer.FileSystem.CreateDirectory(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV"))
        End If

        Try
            My.Computer.FileSystem.WriteAllText(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "Settings.json"), Settings.ToJson, False)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A missing or unreadable file keeps the current Settings object, so all lookups fall back to
    ''' defaults.
    ''' </summary>
    Public Sub LoadSettings()
        Try
            Settings = New JSONKeyValue(My.Computer.FileSystem.ReadAllText(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "Settings.json")))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Repeats the startup update check with the channel chosen the same way, so a kick can lead
    ''' straight into the launcher and process exit.
    ''' </summary>
    Private Sub Conn_KickedFromServer(reason As String) Handles conn.KickedFromServer
        openNotification("Vom Server gekickt", reason)
        If Not AppDomain.CurrentDomain.BaseDirectory.Contains("Debug") Then
            'Alpha Client oder normaler Client, wie beim Start
            Dim channel As String = If(My.Computer.FileSystem.FileExists(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "alpha.ini")), "Alpha", "Client")
            If (Checking.UpdateAvailable(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV"), "https://updates.example/Updates/SpedV/" & channel & "/")) Then
                If My.Computer.FileSystem.FileExists(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "Launcher.exe")) Then My.Computer.FileSystem.DeleteFile(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "Launcher.exe"))
                My.Computer.Network.DownloadFile("https://updates.example/Updates/SpedV/" & channel & "/Launcher.exe", IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "Launcher.exe"))
                Process.Start(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV", "Launcher.exe"), "https://updates.example/Updates/SpedV/" & channel & "/")
                End
            End If
        End If
    End Sub

    ''' <summary>
    ''' An Async Sub, so callers continue without waiting. The certificate is optional: if the pfx
    ''' next to the executable cannot be loaded, Nothing is passed. The old connection is closed
    ''' before the new one is assigned, and server host and port fall back to defaults when unset.
    ''' </summary>
    Public Async Sub ConnecttoServer()

        If Not g15Display Is Nothing Then g15Display.DrawSpedV("Erstelle Verbindung ...")

        Dim zerti As Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
        Try
            zerti = New Security.Cryptography.X509Certificates.X509Certificate2(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "updates.example.pub.pfx"))
        Catch
        End Try

        If Not conn Is Nothing Then conn.ExitConnection()
        conn = New APIConnection(Settings.GetValue(Of String)("server.ip", "server.example"), Settings.GetValue(Of String)("notificator.apikey", ""), zerti, Settings.GetValue(Of Integer)("server.apiport", 45349))

        If Not g15Display Is Nothing Then g15Display.DrawSpedV("Verbinde zum Server ...")
        conn.Connect()

        If Not g15Display Is Nothing Then g15Display.DrawSpedV("Melde an ...")
        Dim logined As LoginKeyAnswer
        logined = Await conn.Login()

        ' The prompt reconnects on its own, so this call must stop here instead of fetching user
        ' data; any other login result goes on to ShowUserData.
        If logined = LoginKeyAnswer.InvalidKey Then
            SetAPIKey()
            Exit Sub
        End If

        ShowUserData()
    End Sub

    ''' <summary>
    ''' Fetches the active task, the user and the full convoy info one after another, then clears
    ''' and redraws the whole display; the task area is shown only while a task is active.
    ''' </summary>
    Public Async Sub ShowUserData()
        If Not g15Display Is Nothing Then g15Display.DrawSpedV("Rufe Daten ab ...")

        actTask = Await conn.GetActTask

        whoami = Await conn.GetWhoAmI

        With cim
            .RefreshData((Await conn.GetFullConvInfo).Result)
        End With

        If Not g15Display Is Nothing Then
            g15Display.Clear()
            g15Display.DrawUserNameAndTime(whoami.Result)
            g15Display.DrawLiveData(cim)

            If actTask.IsTaskActive Then
                g15Display.DrawTask(actTask, cim)
            Else
                g15Display.UnshowCollection(g15Display.coll_task)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refreshes actTask from the server, then shows or hides the task area the same way
    ''' ShowUserData does.
    ''' </summary>
    Private Async Sub Conn_TaskChanged(task As API.Objects.Speditions.Task) Handles conn.TaskChanged
        actTask = Await conn.GetActTask
        If Not g15Display Is Nothing Then
            If actTask.IsTaskActive Then
                g15Display.DrawTask(actTask, cim)
            Else
                g15Display.UnshowCollection(g15Display.coll_task)
            End If
        End If
    End Sub
End Module
