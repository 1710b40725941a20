Namespace SollaRio

    ''' <summary>
    ''' A small borderless window that slides up in the corner of the screen: a header with a
    ''' title, close and options buttons and up to two image buttons, and the content as a link.
    ''' It hides itself ShowDelay milliseconds after Popup.
    ''' </summary>
    Public Class PopupNotifier

        ''' <summary>
        ''' Each of these events is raised only from a control that Popup builds, so handlers run
        ''' only while a window is up. LinkClick comes from the content link, CloseClick from the
        ''' "x" header label, and CustomClick and Custom2Click from the two image buttons.
        ''' </summary>
        Public Event LinkClick()
        Public Event CloseClick()
        Public Event CustomClick()
        Public Event Custom2Click()

        Public Property TitleText As String = String.Empty
        Public Property ContentText As String = String.Empty
        Public Property TitleFont As Font = SystemFonts.CaptionFont
        Public Property ContentFont As Font = SystemFonts.MessageBoxFont
        Public Property TitleColor As Color = Color.Gray
        Public Property BodyColor As Color = SystemColors.Control
        Public Property HeaderColor As Color = SystemColors.ControlDark
        Public Property BorderColor As Color = SystemColors.WindowFrame
        Public Property LinkHoverColor As Color = Color.Blue
        ''' <summary>
        ''' TextPadding becomes the body panel's padding, so it insets the content link from the
        ''' window's edge. Left unset, it is zero on every side.
        ''' </summary>
        Public Property TextPadding As Padding
        ''' <summary>
        ''' ShowGrip does nothing more than give the header a 3D border.
        ''' </summary>
        Public Property ShowGrip As Boolean = True
        ''' <summary>
        ''' Size sets the window's size and also places it, because Popup lines up the window's
        ''' bottom-right corner with the bottom-right of the work area.
        ''' </summary>
        Public Property Size As Size = New Size(400, 100)
        ''' <summary>How long the window stays up, in milliseconds.</summary>
        Public Property ShowDelay As Integer = 3000
        ''' <summary>
        ''' The options button appears only when OptionsMenu is also set; with no menu, this flag
        ''' alone shows nothing.
        ''' </summary>
        Public Property OptionsButton As Boolean
        Public Property OptionsMenu As ContextMenuStrip
        Public Property CustomButton As Boolean
        Public Property CustomButtonImageMouseOff As Image
        Public Property CustomButtonImageMouseOn As Image
        Public Property CustomButton2 As Boolean
        Public Property CustomButton2ImageMouseOff As Image
        Public Property CustomButton2ImageMouseOn As Image

        ''' <summary>
        ''' This is the form from the last Popup, and it is Nothing while hidden. Hide always closes
        ''' it first, so a notifier has at most one window open.
        ''' </summary>
        Private window As Form
        ''' <summary>
        ''' A Windows Forms timer with a Tick event, so the hide runs on the message loop of the
        ''' thread that called Popup.
        ''' </summary>
        Private WithEvents hideTimer As New Timer

        ''' <summary>Builds the window from the properties and shows it.</summary>
        Public Sub Popup()
            ' A second Popup closes the current window and restarts the countdown instead of
            ' stacking a new window on top.
            Hide()
            ' The form's back colour is BorderColor, and its 1-pixel padding is the only part the
            ' docked children leave uncovered, so that strip shows as the border.
            window = New Form With {.FormBorderStyle = FormBorderStyle.None, .ShowInTaskbar = False, .TopMost = True,
                                    .StartPosition = FormStartPosition.Manual, .Size = Size, .BackColor = BorderColor,
                                    .Padding = New Padding(1)}
            Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
            ' For example, a work area of 1920x1040 at the origin and the default 400x100 size put
            ' the window at (1520, 940).
            window.Location = New Point(area.Right - Size.Width, area.Bottom - Size.Height)

            Dim body As New Panel With {.Dock = DockStyle.Fill, .BackColor = BodyColor, .Padding = TextPadding}
            ' With UseMnemonic off, an "&" in ContentText shows as itself and is not taken as a
            ' shortcut marker.
            Dim content As New LinkLabel With {.Dock = DockStyle.Fill, .Text = ContentText, .Font = ContentFont, .UseMnemonic = False,
                                               .LinkBehavior = LinkBehavior.HoverUnderline, .ActiveLinkColor = LinkHoverColor}
            AddHandler content.LinkClicked, Sub() RaiseEvent LinkClick()
            AddHandler content.MouseEnter, Sub() content.LinkColor = LinkHoverColor
            ' On mouse leave the link colour is set to HotTrack, whatever colour it had before.
            AddHandler content.MouseLeave, Sub() content.LinkColor = SystemColors.HotTrack
            body.Controls.Add(content)

            ' Controls flow right to left, so the first one added sits at the right edge. Reading
            ' leftward, the order is close, options, the custom buttons, then the title;
            ' WrapContents off keeps them all on one row.
            Dim header As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 26, .BackColor = HeaderColor,
                                                    .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}
            If ShowGrip Then header.BorderStyle = BorderStyle.Fixed3D
            header.Controls.Add(HeaderButton("x", Sub() RaiseEvent CloseClick()))
            If OptionsButton AndAlso OptionsMenu IsNot Nothing Then
                ' The options button is built with no click action because its handler needs the
                ' control itself. The menu is anchored at (0, Height) on the button, just below
                ' its left edge.
                Dim options As Control = HeaderButton("v", Nothing)
                AddHandler options.Click, Sub() OptionsMenu.Show(options, New Point(0, options.Height))
                header.Controls.Add(options)
            End If
            If CustomButton Then header.Controls.Add(ImageButton(CustomButtonImageMouseOff, CustomButtonImageMouseOn, Sub() RaiseEvent CustomClick()))
            If CustomButton2 Then header.Controls.Add(ImageButton(CustomButton2ImageMouseOff, CustomButton2ImageMouseOn, Sub() RaiseEvent Custom2Click()))
            header.Controls.Add(New Label With {.Text = TitleText, .Font = TitleFont, .ForeColor = TitleColor, .AutoSize = True})

            ' The Fill body is added before the Top header so that the header docks first and the
            ' body fills only the space below it.
            window.Controls.Add(body)
            window.Controls.Add(header)
            window.Show()
            ' Timer.Interval rejects values below 1, so a ShowDelay of zero or less hides the
            ' window after about 1 ms.
            hideTimer.Interval = Math.Max(1, ShowDelay)
            hideTimer.Start()
        End Sub

        ''' <summary>
        ''' Stopping the timer first means no Tick can follow a manual Hide. Calling Hide when
        ''' nothing is shown only stops the timer.
        ''' </summary>
        Public Sub Hide()
            hideTimer.Stop()
            If window IsNot Nothing Then
                window.Close()
                window = Nothing
            End If
        End Sub

        Private Sub hideTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles hideTimer.Tick
            Hide()
        End Sub

        Private Function HeaderButton(ByVal text As String, ByVal onClick As Action) As Control
            Dim button As New Label With {.Text = text, .Size = New Size(20, 20), .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = TitleColor}
            If onClick IsNot Nothing Then AddHandler button.Click, Sub() onClick()
            Return button
        End Function

        ''' <summary>
        ''' The button swaps images on hover; an image that is Nothing just leaves the box blank in
        ''' that state.
        ''' </summary>
        Private Function ImageButton(ByVal imageOff As Image, ByVal imageOn As Image, ByVal onClick As Action) As Control
            Dim button As New PictureBox With {.Image = imageOff, .Size = New Size(20, 20), .SizeMode = PictureBoxSizeMode.CenterImage}
            AddHandler button.MouseEnter, Sub() button.Image = imageOn
            AddHandler button.MouseLeave, Sub() button.Image = imageOff
            AddHandler button.Click, Sub() onClick()
            Return button
        End Function

    End Class

End Namespace
