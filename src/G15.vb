' Drives a LogiFrame LCD app that shows a splash screen, a task view built from three control
' groups (user name and clock, task route, live driving data) and a message box drawn on top. Each
' group is a List of controls that is Nothing while the group is not on screen. The first Draw
' call for a group creates and registers its controls, later calls only change their text or
' value, and UnshowCollection drops them from App.Controls and sets the list back to Nothing so
' the next call rebuilds it. DrawSpedV returns the display to the splash and removes every group.
' The message box closes on the Back button or after its 30-second timer, and the Down button
' changes which text the live view shows at its next update.
Imports System.Drawing.Color
Imports LogiFrame
Public Class G15

    ''' <summary>
    ''' Raises ButtonPress, Configure and Rendered, handled near the end of the class; App.Controls
    ''' holds the shown controls in the order they were added.
    ''' </summary>
    Private WithEvents App As LCDApp
    ''' <summary>
    ''' Starts as Nothing, which for an enum is 0 and matches no member, so the first DrawSpedV
    ''' builds the splash instead of writing to a marquee that does not exist yet.
    ''' </summary>
    Dim ActView As ViewState
    Public Event Configure()

    ''' <summary>
    ''' Valid only while ActView is Splash; DrawSpedV writes to it only in that state.
    ''' </summary>
    Dim marq_splash_stat As LCDMarquee = Nothing

    '###Task View###
    Public lbl_time As LCDLabel = Nothing
    ''' <summary>
    ''' Nothing whenever the group is not on screen. The same rule holds for coll_task and
    ''' coll_live, and the Draw methods test it to choose between building and updating.
    ''' </summary>
    Public coll_time As List(Of LCDControl) = Nothing

    ''' <summary>
    ''' Created together with coll_task, so they are set whenever coll_task is not Nothing; the
    ''' update branches of DrawTask rely on that.
    ''' </summary>
    Private marq_task_dest As LCDMarquee = Nothing
    Private marq_task_start As LCDMarquee = Nothing
    Private marq_task_freight As LCDMarquee = Nothing
    Private marq_task_weight As LCDMarquee = Nothing
    Public coll_task As List(Of LCDControl) = Nothing

    ''' <summary>
    ''' Created together with coll_live, so the update branch of DrawLiveData can assume they exist
    ''' whenever coll_live is not Nothing.
    ''' </summary>
    Private lbl_live_velocity As LCDLabel = Nothing
    Private lbl_live_dist As LCDLabel = Nothing
    Private marq_live_truck As LCDMarquee = Nothing
    Private pb_live_progress As LCDProgressBar = Nothing
    Public coll_live As List(Of LCDControl) = Nothing

    ''' <summary>
    ''' Flipped by the Down button. DrawLiveData reads it at its next call to pick cim.LKW or
    ''' cim.NearBy, so the switch appears only after the next update.
    ''' </summary>
    Private showTruck As Boolean = False

    ''' <summary>
    ''' True from DrawMsgBox until CloseMsgBox; it gates both the Back button and the timer's close.
    ''' </summary>
    Private msgboxOpen As Boolean = False
    Private msgBoxImg As LCDPicture
    Private msgboxTitle As LCDMarquee
    Private msgboxText1 As LCDLabel
    Private msgboxText2 As LCDLabel
    Private msgboxText3 As LCDLabel
    ''' <summary>
    ''' 30000 ms, so a box stays up for 30 seconds unless it is closed sooner.
    ''' </summary>
    Private WithEvents msgboxTimer As New Timer With {.Interval = 30000}

    ''' <summary>
    ''' Draws the splash first, so the display has content as soon as the app is pushed to the
    ''' foreground.
    ''' </summary>
    Sub New(name As String)
        App = New LCDApp(name, True, True, True)
        DrawSpedV("v0.0.0.1   © ELROREX 2017")

        App.PushToForeground()
    End Sub


#Region "Private Draw-Help-Methods"
    ''' <summary>
    ''' A negative width or height is taken as an offset from the display's full size: Size(-76, 8)
    ''' gives a width of DefaultSize.Width - 76, so a control placed at x = 76 reaches the right
    ''' edge. The sizing helpers below use the same rule. Each helper adds the new control to
    ''' App.Controls so it shows at once, and returns it so the caller can keep it for updates or
    ''' removal.
    ''' </summary>
    Private Function DrawImage(location As Point, size As Size, image As Image) As LCDPicture
        If size.Width < 0 Then
            size.Width = LCDApp.DefaultSize.Width + size.Width
        End If
        If size.Height < 0 Then
            size.Height = LCDApp.DefaultSize.Height + size.Height
        End If
        Dim ret As New LCDPicture With {.Location = location, .Size = size}

        ret.Image = image

        App.Controls.Add(ret)
        Return ret
    End Function
    Private Function DrawProgressBar(size As Size, location As Point, value As Integer, Optional max As Integer = 100, Optional direction As ProgressBarDirection = ProgressBarDirection.RightToLeft, Optional style As BorderStyle = BorderStyle.SingleBlackBorder) As LCDProgressBar
        If size.Width < 0 Then
            size.Width = LCDApp.DefaultSize.Width + size.Width
        End If
        If size.Height < 0 Then
            size.Height = LCDApp.DefaultSize.Height + size.Height
        End If
        Dim ret As New LCDProgressBar With {.Maximum = max, .Value = value, .Direction = direction, .Style = style, .Size = size, .Location = location}

        App.Controls.Add(ret)
        Return ret
    End Function
    Private Function DrawMarquee(font As Font, text As String, size As Size, location As Point) As LCDMarquee
        If size.Width < 0 Then
            size.Width = LCDApp.DefaultSize.Width + size.Width
        End If
        If size.Height < 0 Then
            size.Height = LCDApp.DefaultSize.Height + size.Height
        End If

        Dim ret As New LCDMarquee With {.Font = font, .Text = text, .Size = size, .Location = location}

        App.Controls.Add(ret)
        Return ret
    End Function
    Private Function DrawLabel(font As Font, text As String, size As Size, location As Point) As LCDLabel
        If size.Width < 0 Then
            size.Width = LCDApp.DefaultSize.Width + size.Width
        End If
        If size.Height < 0 Then
            size.Height = LCDApp.DefaultSize.Height + size.Height
        End If

        Dim ret As New LCDLabel With {.Font = font, .Text = text, .Size = size, .Location = location}

        App.Controls.Add(ret)
        Return ret
    End Function
    ''' <summary>
    ''' Lines have no size to adjust; they are added and returned like the other controls.
    ''' </summary>
    Private Function DrawLine(start As Point, ende As Point) As LCDLine
        Dim ret As New LCDLine With {.Start = start, .End = ende}

        App.Controls.Add(ret)

        Return ret
    End Function
#End Region


#Region "Public Draw-Help-Methods"

    ''' <summary>
    ''' The views and the view state are set to Nothing so that later Draw calls, DrawSpedV too,
    ''' rebuild their controls rather than update removed ones.
    ''' </summary>
    Public Sub Clear()
        coll_time = Nothing
        coll_task = Nothing
        coll_live = Nothing
        ActView = Nothing

        App.Controls.Clear()
    End Sub

    ''' <summary>
    ''' If the splash is already shown, only its status text changes. Otherwise each group is
    ''' unshown, which also sets its list to Nothing so the task view is rebuilt later, and the
    ''' screen is cleared before the splash image and marquee are drawn.
    ''' </summary>
    Public Sub DrawSpedV(stat As String)
        If ActView = ViewState.Splash Then
            marq_splash_stat.Text = stat
        Else
            UnshowCollection(coll_time)
            UnshowCollection(coll_task)
            UnshowCollection(coll_live)

            App.Controls.Clear()

            DrawImage(New Point(0, 0), My.Resources.StartUpScreen.Size, My.Resources.StartUpScreen)

            marq_splash_stat = DrawMarquee(PixelFonts.Small, stat, New Size(93, 9), New Point(33, 34))

            ActView = ViewState.Splash
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds App.Controls from a snapshot, keeping every control not in coll in its previous
    ''' order, then sets the caller's variable to Nothing through ByRef. Resetting the field passed
    ''' in is what makes the next Draw call for that group create new controls. A Nothing list
    ''' returns at once.
    ''' </summary>
    Public Sub UnshowCollection(ByRef coll As List(Of LCDControl))
        If coll Is Nothing Then
            Return
        End If
        Dim allControls = App.Controls.ToArray
        App.Controls.Clear()

        For Each ctrl In allControls
            If coll.Contains(ctrl) Then


            Else
                App.Controls.Add(ctrl)

            End If
        Next

        coll = Nothing
    End Sub

    Public Sub DrawUserNameAndTime(user As ELROREX.SpedV.API.Objects.Users.User)

        ' Every task-view draw marks the state as Task, so a later DrawSpedV replaces the screen
        ' rather than only changing the splash text.
        ActView = ViewState.Task


        If coll_time Is Nothing Then
            coll_time = New List(Of LCDControl) From {
                DrawMarquee(PixelFonts.Small, user.FormatName, New Size(-76, 8), New Point(76, 0))
            }

            ' lbl_time is public and created once, so callers can refresh the clock text. The
            ' user name is not refreshed on later calls.
            lbl_time = DrawLabel(PixelFonts.Small, Now.ToShortDateString & " " & Now.ToLongTimeString, New Size(-76, 8), New Point(76, 9))
            coll_time.Add(lbl_time)

            coll_time.Add(DrawLine(New Point(75, 0), New Point(75, 17)))
            coll_time.Add(DrawLine(New Point(75, 8), New Point(LCDApp.DefaultSize.Width, 8)))
            coll_time.Add(DrawLine(New Point(75, 17), New Point(LCDApp.DefaultSize.Width, 17)))

        Else
            ' UnshowCollection clears coll_time through ByRef, so the list is saved first and
            ' restored. Re-adding then moves the group to the end of App.Controls, after every
            ' other control.
            Dim timeControls As List(Of LCDControl) = coll_time
            UnshowCollection(coll_time)
            coll_time = timeControls
            For Each ctrl As LCDControl In coll_time
                App.Controls.Add(ctrl)
            Next
        End If

    End Sub

    Public Sub DrawTask(acttask As ELROREX.SpedV.API.ServerCommunication.Answers.ActTaskAnswer, cim As ConvoyInfoManager)
        ActView = ViewState.Task


        ' An active task takes this branch whatever the drive state; the drive-state branch below
        ' is reached only without one.
        If acttask IsNot Nothing AndAlso acttask.IsTaskActive Then
            Dim start As String = ""
            Dim dest As String = ""
            Dim freight As String = ""
            Dim weight As String = ""

            ' Company names are added only while Approaching or Arriving, giving text such as City
            ' (Company); in other states only the city name is shown.
            If cim.DrivState = API.Enums.ConvoyInfoDriveState.Approaching Or cim.DrivState = API.Enums.ConvoyInfoDriveState.Arriving Then
                start = acttask.StartCity.Name & " (" & cim.TaskStartCompany & ")"
                dest = acttask.DestCity.Name & " (" & cim.TaskDestCompany & ")"
            Else
                start = acttask.StartCity.Name
                dest = acttask.DestCity.Name
            End If


            ' VB's / divides as a floating value, so 18500 becomes "18.5 t", written in the
            ' current culture's number format.
            weight = acttask.FreightWeight / 1000 & " t"
            freight = acttask.Freight.Name

            If coll_task Is Nothing Then

                ' These four lines draw an upward arrow at x = 5, from the start marquee at the
                ' bottom (y = 28) toward the destination marquee at the top (y = 0), with weight
                ' and freight beside it.
                coll_task = New List(Of LCDControl) From {
             DrawLine(New Point(2, 11), New Point(5, 8)),
            DrawLine(New Point(8, 11), New Point(5, 8)),
            DrawLine(New Point(5, 27), New Point(5, 8)),
            DrawLine(New Point(2, 27), New Point(8, 27))
        }

                marq_task_start = DrawMarquee(PixelFonts.Small, start, New Size(74, 8), New Point(0, 28))
                marq_task_dest = DrawMarquee(PixelFonts.Small, dest, New Size(74, 8), New Point(0, 0))

                marq_task_weight = DrawMarquee(PixelFonts.Small, weight, New Size(65, 8), New Point(9, 10))
                marq_task_freight = DrawMarquee(PixelFonts.Small, freight, New Size(65, 8), New Point(9, 19))


                coll_task.Add(marq_task_start)
                coll_task.Add(marq_task_dest)
                coll_task.Add(marq_task_start)

                coll_task.Add(marq_task_weight)
                coll_task.Add(marq_task_freight)


                ' These lines close the left panel at x = 75 and y = 36, matching the dividers
                ' that the time and live groups draw on the right.
                coll_task.Add(DrawLine(New Point(75, 0), New Point(75, 36)))
                coll_task.Add(DrawLine(New Point(0, 36), New Point(75, 36)))


            Else
                ' Only text changes here and the controls stay in place, so a change of drive
                ' state between calls just rewrites the four marquees.
                marq_task_dest.Text = dest
                marq_task_freight.Text = freight
                marq_task_start.Text = start
                marq_task_weight.Text = weight
            End If


        ElseIf cim.DrivState = API.Enums.ConvoyInfoDriveState.OMSI Then

            ' Without an active task, the OMSI drive state reuses the same four marquees: line and
            ' circuit in the start slot, OMSI_Delay in the weight slot and OMSI_Next in the
            ' freight slot.
            Dim start As String = ""
            Dim dest As String = ""
            Dim freight As String = ""
            Dim weight As String = ""


            start = cim.OMSI_Line & "/" & cim.OMSI_Circ
            dest = cim.OMSI_Dest
            weight = cim.OMSI_Delay
            freight = cim.OMSI_Next

            If coll_task Is Nothing Then

                coll_task = New List(Of LCDControl) From {
            DrawLine(New Point(2, 11), New Point(5, 8)),
           DrawLine(New Point(8, 11), New Point(5, 8)),
           DrawLine(New Point(5, 27), New Point(5, 8)),
           DrawLine(New Point(2, 27), New Point(8, 27))
       }

                marq_task_start = DrawMarquee(PixelFonts.Small, start, New Size(74, 8), New Point(0, 28))
                marq_task_dest = DrawMarquee(PixelFonts.Small, dest, New Size(74, 8), New Point(0, 0))

                marq_task_weight = DrawMarquee(PixelFonts.Small, weight, New Size(65, 8), New Point(9, 10))
                marq_task_freight = DrawMarquee(PixelFonts.Small, freight, New Size(65, 8), New Point(9, 19))


                coll_task.Add(marq_task_start)
                coll_task.Add(marq_task_dest)
                coll_task.Add(marq_task_start)

                coll_task.Add(marq_task_weight)
                coll_task.Add(marq_task_freight)


                coll_task.Add(DrawLine(New Point(75, 0), New Point(75, 36)))
                coll_task.Add(DrawLine(New Point(0, 36), New Point(75, 36)))


            Else
                marq_task_dest.Text = dest
                marq_task_freight.Text = freight
                marq_task_start.Text = start
                marq_task_weight.Text = weight
            End If

        Else
            ' Any other case removes the task group, so the next active task draws it anew.
            If coll_task IsNot Nothing Then
                UnshowCollection(coll_task)
            End If
        End If

    End Sub

    Public Sub DrawLiveData(cim As ConvoyInfoManager)
        ActView = ViewState.Task


        Dim velocity As String = ""
        Dim dist As String = ""
        Dim nearby As String = ""


        ' Live data is shown only while Approaching or Arriving; in every other state the group is
        ' removed.
        If cim.DrivState = API.Enums.ConvoyInfoDriveState.Approaching Or cim.DrivState = API.Enums.ConvoyInfoDriveState.Arriving Then
            velocity = cim.Velocity
            dist = cim.Distance
            If showTruck Then
                nearby = cim.LKW
            Else
                nearby = cim.NearBy
            End If

            If coll_live Is Nothing Then
                coll_live = New List(Of LCDControl)


                ' Distance fills x 76 to 116 and velocity runs from x = 117 to the right edge. The
                ' marquee below spans x 76 to the edge, and the progress bar is full width from y
                ' = 36 to the bottom, its height being DefaultSize.Height - 36.
                lbl_live_dist = DrawLabel(PixelFonts.Small, dist, New Size(41, 8), New Point(76, 19))
                lbl_live_velocity = DrawLabel(PixelFonts.Small, velocity, New Size(-117, 8), New Point(117, 19))
                marq_live_truck = DrawMarquee(PixelFonts.Small, nearby, New Size(-76, 8), New Point(76, 27))
                pb_live_progress = DrawProgressBar(New Size(LCDApp.DefaultSize.Width, -36), New Point(0, 36), cim.Progress, 100, ProgressBarDirection.RightToLeft, BorderStyle.None)

                coll_live.Add(lbl_live_dist)
                coll_live.Add(lbl_live_velocity)
                coll_live.Add(marq_live_truck)
                coll_live.Add(pb_live_progress)

                coll_live.Add(DrawLine(New Point(75, 17), New Point(75, 36)))

                coll_live.Add(DrawLine(New Point(75, 36), New Point(LCDApp.DefaultSize.Width, 36)))
            Else

                ' Updates leave the layout as it is; cim.Progress goes into a bar whose Maximum is
                ' 100.
                lbl_live_velocity.Text = velocity
                lbl_live_dist.Text = dist
                marq_live_truck.Text = nearby
                pb_live_progress.Value = cim.Progress
            End If
        Else
            If coll_live IsNot Nothing Then
                UnshowCollection(coll_live)
            End If
        End If

    End Sub


    Public Sub DrawMsgBox(title As String, content As String)
        ' Closing first removes any box already shown, so a new box replaces the previous one.
        CloseMsgBox()
        msgBoxImg = DrawImage(New Point(0, 0), My.Resources.MsgBox.Size, My.Resources.MsgBox)

        msgboxTitle = DrawMarquee(PixelFonts.Title, title, New Size(152, 8), New Point(4, 4))

        Dim text As String = ""
        Dim text2 As String = ""
        Dim text3 As String = ""
        Dim posinline As Integer = 1
        For Each wort As String In content.Split(" ")
            Select Case posinline
                Case 1
                    If text.Length + wort.Length > 35 Then
                        posinline += 1
                        text2 &= wort & " "
                    Else
                        text &= wort & " "
                    End If

                Case 2
                    If text2.Length + wort.Length > 35 Then
                        posinline += 1
                        text3 &= wort & " "
                    Else
                        text2 &= wort & " "
                    End If


                Case 3
                    text3 &= wort & " "
            End Select
        Next

        msgboxText1 = DrawLabel(PixelFonts.Small, text, New Size(152, 9), New Point(4, 13))
        msgboxText2 = DrawLabel(PixelFonts.Small, text2, New Size(152, 9), New Point(4, 22))
        msgboxText3 = DrawLabel(PixelFonts.Small, text3, New Size(146, 9), New Point(4, 31))

        App.Controls.Add(msgBoxImg)
        App.Controls.Add(msgboxTitle)
        App.Controls.Add(msgboxText1)
        App.Controls.Add(msgboxText2)
        App.Controls.Add(msgboxText3)

        msgboxOpen = True

        App.PushToForeground()

        ' The timer starts again with each box, so every box gets its own 30 seconds, and it ticks
        ' on the UI thread that draws the boxes. A box closed earlier with Back is not closed again.
        msgboxTimer.Stop()
        msgboxTimer.Start()
    End Sub

    ''' <summary>
    ''' Stopping first makes each Start produce a single tick.
    ''' </summary>
    Private Sub Autoclose() Handles msgboxTimer.Tick
        msgboxTimer.Stop()
        If msgboxOpen Then
            CloseMsgBox()
        End If
    End Sub
    Private Sub App_ButtonPress(sender As Object, e As ButtonEventArgs) Handles App.ButtonPress
        ' Back does nothing while no box is open. Down toggles the live view's text at any time,
        ' even with a box open.
        If msgboxOpen And e.Button = Button.Back Then
            CloseMsgBox()
        ElseIf e.Button = Button.Down Then
            showTruck = Not showTruck
        End If
    End Sub

    Public Sub CloseMsgBox()
        ' Uses the same snapshot-and-rebuild as UnshowCollection, matching the five box controls
        ' by reference, so every entry that is one of them is dropped wherever it sits. Before any
        ' box has been drawn, the fields are Nothing and nothing is removed.
        Dim allControls = App.Controls.ToArray
        App.Controls.Clear()

        For Each ctrl In allControls
            If ctrl Is msgBoxImg Or
                 ctrl Is msgboxTitle Or
                 ctrl Is msgboxText1 Or
                 ctrl Is msgboxText2 Or
                 ctrl Is msgboxText3 Then


            Else
                App.Controls.Add(ctrl)

            End If
        Next

        msgboxOpen = False
    End Sub

    Private Sub App_Rendered(sender As Object, e As RenderedEventArgs) Handles App.Rendered

    End Sub
#End Region

    Private Sub App_Configure(sender As Object, e As EventArgs) Handles App.Configure
        ' Passes the app's configure request on as this class's own Configure event, without
        ' sender or arguments.
        RaiseEvent Configure()
    End Sub

    ' Splash is not the default value: G15.New calls DrawSpedV before any view is drawn.
    Private Enum ViewState
        Splash = 1
        ''' <summary>
        ''' Task has the value 2 and stands for all three task-view groups together.
        ''' </summary>
        Task
    End Enum

End Class
