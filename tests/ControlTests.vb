Imports System.Net

''' <summary>The TelnoTix controls and calls as Aspecta and Music Minder use them.</summary>
Public Class ControlTests

    <Fact>
    Public Sub SliderShowsItemsAndRefusesADisabledOne()
        ' Value 85 is set before the handler is attached, so only the two later changes are
        ' counted.
        Dim Quality As New Slider With {.Maximum = 100, .Minimum = 10, .Value = 85}
        Dim Changes As Integer = 0
        AddHandler Quality.ValueChanged, Sub() Changes += 1
        Quality.Value = 40
        Assert.Equal("40", Quality.ValueDisplay)
        ' 500 is clamped to the Maximum of 100, and that still counts as a change.
        Quality.Value = 500
        Assert.Equal(100, Quality.Value)
        Assert.Equal(2, Changes)

        Using Host As New Form, Depth As New Slider With {.Minimum = 1, .Maximum = 2, .Size = New Size(200, 54)}
            Host.Controls.Add(Depth)
            Depth.Items.Add(New Slider.SliderItem(1, "8-bit"))
            ' With items present, ValueDisplay shows the item's label rather than the number.
            Depth.Items.Add(New Slider.SliderItem(2, "16-bit") With {.Enabled = False})
            Depth.Value = 2
            Assert.Equal("16-bit", Depth.ValueDisplay)
            Depth.Value = 1
            Host.Show()
            ' The user presses Right, then clicks at the right end: both land on the disabled stop.
            Depth.Focus()
            ' OnKeyDown and OnMouseDown are protected, so they are called through reflection to
            ' act as the user's key press and click.
            Dim Press = GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Press.Invoke(Depth, {New KeyEventArgs(Keys.Right)})
            Dim Click = GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            ' x 195 is near the right end of the 200-wide slider, so the click targets stop 2.
            ' That stop is disabled, so the value stays 1, as it did after the Right key.
            Click.Invoke(Depth, {New MouseEventArgs(MouseButtons.Left, 1, 195, 20, 0)})
            Assert.Equal(1, Depth.Value)
            Depth.Items(1).Enabled = True
            ' Once the item is enabled, the same click moves the value to 2.
            Click.Invoke(Depth, {New MouseEventArgs(MouseButtons.Left, 1, 195, 20, 0)})
            Assert.Equal(2, Depth.Value)
        End Using
    End Sub

    <Fact>
    Public Sub OrientationGridRaisesChangedAndClicked()
        Using Grid As New OrientationGrid
            Dim Changed As Integer = 0, Clicked As Integer = 0
            AddHandler Grid.OrientationChanged, Sub() Changed += 1
            AddHandler Grid.OrientationClicked, Sub() Clicked += 1
            Assert.Equal(Orientations.Center, Grid.Orientation)
            ' Setting the property raises only OrientationChanged; OrientationClicked is for the
            ' user's clicks.
            Grid.Orientation = Orientations.TopLeft
            Assert.Equal((1, 0), (Changed, Clicked))
            Dim Click = GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            ' A click at 50,50 selects BottomRight and raises both events.
            Click.Invoke(Grid, {New MouseEventArgs(MouseButtons.Left, 1, 50, 50, 0)})
            Assert.Equal(Orientations.BottomRight, Grid.Orientation)
            Assert.Equal((2, 1), (Changed, Clicked))
            ' Clicking the cell that is already selected raises Clicked but not Changed.
            Click.Invoke(Grid, {New MouseEventArgs(MouseButtons.Left, 1, 50, 50, 0)})
            Assert.Equal((2, 2), (Changed, Clicked))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateCheckerOffersOnlyANewerListedRelease()
        ' With the listing setting cleared, the checker returns False without contacting any
        ' server.
        Environment.SetEnvironmentVariable(UpdateChecker.ListingSetting, Nothing)
        Assert.False(UpdateChecker.CheckAndInstall("Aspecta", "1.0.0", Nothing).Result)

        Dim Port As Integer = FreePort()
        Using Listener As New HttpListener
            Listener.Prefixes.Add($"http://127.0.0.1:{Port}/")
            Listener.Start()
            Dim Asked As Integer = 0
            ' The local server answers one request with a release tagged v1.0.0, which is older
            ' than the 1.2.0 passed in.
            Dim Serve = Task.Run(Sub()
                                     Dim Context = Listener.GetContext()
                                     Asked += 1
                                     Dim Body = Text.Encoding.UTF8.GetBytes("{""tag_name"":""v1.0.0"",""assets"":[{""name"":""Aspecta-setup.exe"",""browser_download_url"":""http://127.0.0.1/none.exe""}]}")
                                     Context.Response.OutputStream.Write(Body, 0, Body.Length)
                                     Context.Response.Close()
                                 End Sub)
            Environment.SetEnvironmentVariable(UpdateChecker.ListingSetting, $"http://127.0.0.1:{Port}/latest")
            Try
                ' An older release must not be offered, but the listing must still be fetched
                ' once. Serve.Wait makes sure the request reached the server before the count is
                ' checked.
                Assert.False(UpdateChecker.CheckAndInstall("Aspecta", "1.2.0", Nothing).Result)
                Serve.Wait()
                Assert.Equal(1, Asked)
            Finally
                ' The setting is cleared even on failure, so later tests don't reach the local
                ' address.
                Environment.SetEnvironmentVariable(UpdateChecker.ListingSetting, Nothing)
            End Try
        End Using
    End Sub

End Class
