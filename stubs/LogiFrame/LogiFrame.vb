' Replaces LogiFrame, the outside library for Logitech's LCDs that no registry serves, and stands in
' for the G15 keyboard's LCD, a device that is not here: the controls are drawn, in order, into a
' 160x43 monochrome frame, which a plain window shows enlarged with the keys Back, Down and Configure.
Public Enum Button
    Back
    Down
End Enum

Public Enum ProgressBarDirection
    LeftToRight
    RightToLeft
End Enum

Public Enum BorderStyle
    None
    SingleBlackBorder
End Enum

Public Class ButtonEventArgs
    Inherits EventArgs
    Public Property Button As Button
End Class

Public Class RenderedEventArgs
    Inherits EventArgs
End Class

Public Module PixelFonts
    Public ReadOnly Small As New Font(FontFamily.GenericSansSerif, 7, GraphicsUnit.Pixel)
    Public ReadOnly Title As New Font(FontFamily.GenericSansSerif, 7, FontStyle.Bold, GraphicsUnit.Pixel)
End Module

Public MustInherit Class LCDControl
    Public Property Location As Point
    Public Property Size As Size
    Protected Friend MustOverride Sub Paint(g As Graphics)
End Class

Public Class LCDLabel
    Inherits LCDControl
    Public Property Font As Font
    Public Property Text As String

    Protected Overridable Function Scroll(textWidth As Single) As Single
        Return 0
    End Function

    Protected Friend Overrides Sub Paint(g As Graphics)
        If Text Is Nothing Then Return
        g.SetClip(New Rectangle(Location, Size))
        g.DrawString(Text, Font, Brushes.Black, Location.X - Scroll(g.MeasureString(Text, Font).Width), Location.Y)
        g.ResetClip()
    End Sub
End Class

''' <summary>Text wider than its box moves left a pixel every 100 ms, pausing at both ends.</summary>
Public Class LCDMarquee
    Inherits LCDLabel

    Protected Overrides Function Scroll(textWidth As Single) As Single
        Dim overflow = CInt(Math.Ceiling(textWidth)) - Size.Width
        If overflow <= 0 Then Return 0
        Return Math.Min(Math.Max((Environment.TickCount \ 100) Mod (overflow + 20) - 10, 0), overflow)
    End Function
End Class

Public Class LCDLine
    Inherits LCDControl
    Public Property Start As Point
    Public Property [End] As Point

    Protected Friend Overrides Sub Paint(g As Graphics)
        g.DrawLine(Pens.Black, Start, [End])
    End Sub
End Class

Public Class LCDPicture
    Inherits LCDControl
    Public Property Image As Image

    Protected Friend Overrides Sub Paint(g As Graphics)
        g.DrawImage(Image, New Rectangle(Location, Size))
    End Sub
End Class

Public Class LCDProgressBar
    Inherits LCDControl
    Public Property Maximum As Integer = 100
    Public Property Value As Integer
    Public Property Direction As ProgressBarDirection
    Public Property Style As BorderStyle

    Protected Friend Overrides Sub Paint(g As Graphics)
        Dim filled = CInt(Size.Width * Math.Min(Math.Max(Value, 0), Maximum) / Maximum)
        Dim x = If(Direction = ProgressBarDirection.RightToLeft, Location.X + Size.Width - filled, Location.X)
        g.FillRectangle(Brushes.Black, x, Location.Y, filled, Size.Height)
        If Style = BorderStyle.SingleBlackBorder Then g.DrawRectangle(Pens.Black, Location.X, Location.Y, Size.Width - 1, Size.Height - 1)
    End Sub
End Class

Public Class LCDApp
    Public Shared ReadOnly DefaultSize As New Size(160, 43)
    Private Const Zoom As Integer = 4

    Public ReadOnly Property Controls As New List(Of LCDControl)
    Public Event ButtonPress(sender As Object, e As ButtonEventArgs)
    Public Event Rendered(sender As Object, e As RenderedEventArgs)
    Public Event Configure(sender As Object, e As EventArgs)

    Private ReadOnly window As New Form With {.FormBorderStyle = FormBorderStyle.FixedSingle, .MaximizeBox = False}
    Private ReadOnly screen As New PictureBox With {.Size = New Size(DefaultSize.Width * Zoom, DefaultSize.Height * Zoom)}
    Private WithEvents frameTimer As New Timer With {.Interval = 100}

    ''' <summary>The window lives on the thread that creates the app; allowConfiguration shows the Configure key.</summary>
    Public Sub New(name As String, isAutostartable As Boolean, isPersistent As Boolean, allowConfiguration As Boolean)
        ' isAutostartable and isPersistent are ignored in this stub, unlike LogiFrame, which
        ' passes them on when it connects to the LCD software.
        window.Text = name & " - G15 LCD"
        Dim keys As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        For Each key In {Button.Back, Button.Down}
            Dim pressed = key
            AddKey(keys, key.ToString(), Sub() RaiseEvent ButtonPress(Me, New ButtonEventArgs With {.Button = pressed}))
        Next
        If allowConfiguration Then AddKey(keys, "Configure", Sub() RaiseEvent Configure(Me, EventArgs.Empty))
        window.Controls.Add(screen)
        window.Controls.Add(keys)
        window.ClientSize = New Size(screen.Width, screen.Height + keys.PreferredSize.Height)
        frameTimer.Start()
    End Sub

    Private Shared Sub AddKey(keys As FlowLayoutPanel, text As String, pressed As Action)
        Dim key As New Windows.Forms.Button With {.Text = text}
        AddHandler key.Click, Sub() pressed()
        keys.Controls.Add(key)
    End Sub

    Public Sub PushToForeground()
        If window.InvokeRequired Then
            window.BeginInvoke(New Action(AddressOf PushToForeground))
        Else
            window.Show()
            window.Activate()
        End If
    End Sub

    ''' <summary>Draws a snapshot of the controls: other threads change them while the frame is made.</summary>
    Private Sub frameTimer_Tick(sender As Object, e As EventArgs) Handles frameTimer.Tick
        Dim snapshot As LCDControl()
        Try
            snapshot = Controls.ToArray()
        Catch
            Return
        End Try
        Dim frame As New Bitmap(DefaultSize.Width, DefaultSize.Height)
        Using g = Graphics.FromImage(frame)
            g.Clear(Color.White)
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
            For Each control In snapshot
                control?.Paint(g)
            Next
        End Using
        ' Monochrome: a pixel is on where the drawing is darker than three quarters; each shows as a Zoom square.
        Dim enlarged As New Bitmap(screen.Width, screen.Height)
        Using g = Graphics.FromImage(enlarged)
            g.Clear(Color.White)
            For y = 0 To frame.Height - 1
                For x = 0 To frame.Width - 1
                    If frame.GetPixel(x, y).GetBrightness() < 0.75 Then g.FillRectangle(Brushes.Black, x * Zoom, y * Zoom, Zoom, Zoom)
                Next
            Next
        End Using
        frame.Dispose()
        Dim shown = screen.Image
        screen.Image = enlarged
        shown?.Dispose()
        RaiseEvent Rendered(Me, New RenderedEventArgs)
    End Sub
End Class
