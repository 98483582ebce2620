Imports System.Reflection
Imports ELROREX.SpedV.Notificator

''' <summary>
''' The notificator as a user runs it, started once through StartUp.Main on its own UI thread, with
''' the LCore stand-in running (tests/run.sh starts it) and the stand-in server on port 45350. The tests type the server's
''' events on its standard input and read what the program put on the LCD and in the tray.
''' </summary>
Public Class RunningProgram
    Implements IDisposable

    Public Shared ReadOnly Bin As String = Path.GetDirectoryName(GetType(RunningProgram).Assembly.Location)
    Public Shared ReadOnly Repo As String = Path.GetFullPath(Path.Combine(Bin, "../../../.."))
    Public ReadOnly SpedVFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpedV")
    Public ReadOnly ServerLines As New List(Of String)
    Public StartTexts As String()
    Private server As Process

    Public Sub New()
        Try
            Start()
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Private Sub Start()
        Directory.CreateDirectory(SpedVFolder)
        File.WriteAllText(Path.Combine(SpedVFolder, "Settings.json"), "{""server.ip"": ""127.0.0.1"", ""server.apiport"": 45350, ""notificator.apikey"": ""demo-key""}")
        File.Copy(Path.Combine(Repo, "stubs", "ELROREX SpedV.exe"), Path.Combine(SpedVFolder, "ELROREX SpedV.exe"), True)
        server = New Process With {.StartInfo = New ProcessStartInfo("mono", "SpedVServer.exe data.json 45350") With {.WorkingDirectory = Bin,
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}}
        AddHandler server.OutputDataReceived, Sub(sender, e)
                                                  SyncLock ServerLines
                                                      ServerLines.Add(e.Data)
                                                  End SyncLock
                                              End Sub
        server.Start()
        server.BeginOutputReadLine()
        Eventually(Function() ServerLines.Count > 0)
        Dim ui As New Threading.Thread(AddressOf StartUp.Main) With {.IsBackground = True}
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.Start()
        Eventually(Function() Lcd IsNot Nothing AndAlso Lcd.coll_time IsNot Nothing AndAlso Lcd.coll_task IsNot Nothing)
        StartTexts = Texts(Lcd.coll_time).Concat(Texts(Lcd.coll_task)).ToArray()
    End Sub

    Public ReadOnly Property Lcd As G15
        Get
            Return Hidden(GetType(StartUp), "_g15Display")
        End Get
    End Property

    Public ReadOnly Property Tray As NotifyIcon
        Get
            Return Hidden(GetType(StartUp), "ni")
        End Get
    End Property

    ''' <summary>A private field of the program's code; instance is Nothing for a module's.</summary>
    Public Shared Function Hidden(owner As Type, name As String, Optional instance As Object = Nothing) As Object
        Return owner.GetField(name, BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance).GetValue(instance)
    End Function

    ''' <summary>A private control of the G15 view, such as "msgboxTitle".</summary>
    Public Function LcdControl(name As String) As LCDLabel
        Return Hidden(GetType(G15), name, Lcd)
    End Function

    Public Shared Function Texts(view As List(Of LCDControl)) As String()
        Return If(view, New List(Of LCDControl)).OfType(Of LCDLabel)().Select(Function(label) label.Text).ToArray()
    End Function

    ''' <summary>Runs on the program's UI thread, as a click does.</summary>
    Public Sub Ui(action As Action)
        LcdWindow.Invoke(action)
    End Sub

    Private ReadOnly Property LcdWindow As Form
        Get
            Return Application.OpenForms.Cast(Of Form)().First(Function(f) f.Text.EndsWith("G15 LCD"))
        End Get
    End Property

    Public Sub ClickMenu(text As String)
        Ui(Sub() Tray.ContextMenu.MenuItems.Cast(Of MenuItem)().First(Function(item) item.Text = text).PerformClick())
    End Sub

    Public Sub PressKey(text As String)
        Ui(Sub() CType(LcdWindow.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.Cast(Of Control)().First(Function(key) key.Text = text), IButtonControl).PerformClick())
    End Sub

    Public Sub Send(line As String)
        server.StandardInput.WriteLine(line)
    End Sub

    Public Function Logins() As Integer
        Return Requests().Count(Function(line) line.Contains("""login"""))
    End Function

    ''' <summary>The requests that the server got, after the first since of them.</summary>
    Public Function Requests(Optional since As Integer = 0) As String()
        SyncLock ServerLines
            Return ServerLines.Where(Function(line) line IsNot Nothing AndAlso line.StartsWith("<- ")).Skip(since).ToArray()
        End SyncLock
    End Function

    Public Shared Sub Eventually(condition As Func(Of Boolean), Optional seconds As Integer = 15)
        Dim until = Date.Now.AddSeconds(seconds)
        Do Until condition()
            Assert.True(Date.Now < until, "not reached in " & seconds & " s")
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server?.Kill()
        ' The tray icon's finalizer fails once the UI thread is gone, and StartUp's clock thread would
        ' keep the test run alive.
        Ui(AddressOf Tray.Dispose)
        CType(Hidden(GetType(StartUp), "timethread"), Threading.Thread).IsBackground = True
    End Sub
End Class
