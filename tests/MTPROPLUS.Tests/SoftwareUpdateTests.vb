Imports System.IO
Imports Xunit
Imports MTPRO_PLUS

Public Class SoftwareUpdateTests

    ''' <summary>Newer software found and accepted; returns the statuses the update box shows.</summary>
    Private Function ReadySoftwareUpdate(ByVal form As Main) As List(Of String)
        ' The answer to the prompt is queued before CheckSoftware, because the check shows that
        ' prompt while it runs.
        UseUpdateServer()
        Answer("SOFTWARE UPDATES", "Yes")
        CheckSoftware(form)
        Assert.True(form.GroupBox_Soft_Update.Visible)
        Dim statuses As New List(Of String)
        ' The handler records every text the status label takes, starting only after the check. On
        ' a second call, a further handler feeds a new list, while the first keeps adding to the
        ' old one.
        AddHandler form.Label_Soft_Status.TextChanged, Sub(s, e) statuses.Add(form.Label_Soft_Status.Text)
        Return statuses
    End Function

    <Fact>
    Sub UpdateRunsThroughTheBootloaderAndTheTesterComesBackWithIt()
        Dim dir As String = NewTester()
        RunForm(Sub(form)
                    Dim statuses As List(Of String) = ReadySoftwareUpdate(form)
                    form.Button_SFT_Update.PerformClick()
                    WaitFor(Function() form.Button_SFT_Ok.Visible, "the update to complete", 30)
                    ' Distinct drops repeats but keeps first-seen order, so this checks that the
                    ' four stages appeared in exactly this order.
                    Assert.Equal({"Device is ready!", "Software update loaded successfully!", "Updating software!", "Software update complete!"}, statuses.Distinct())
                    ' A full run leaves the progress bar at 4. The failure test shows it back at
                    ' 0.
                    Assert.Equal(4, form.ProgressBar_Soft_update.Value)
                    ' The tester's firmware.hex must hold the downloaded file's lines, line for
                    ' line.
                    Assert.Equal(File.ReadAllLines(HidDevice.software_update_filename), File.ReadAllLines(Path.Combine(dir, "firmware.hex")))

                    form.Button_SFT_Ok.PerformClick()
                    Assert.Same(form.Connect_tab, form.TabControl.SelectedTab)
                    ' After OK, the form returns to the Connect tab and waits for the tester to
                    ' come back reporting 300.13, the version just installed, with six tabs.
                    WaitFor(Function() form.TextBox_Software_Current.Text = "300.13", "the tester to come back", 30)
                    Assert.Equal("Device Connected!", form.TextBox_USB.Text)
                    Assert.Equal(6, Tabs(form).Length)
                    ' The downloaded file is removed once the update is done.
                    Assert.False(File.Exists(HidDevice.software_update_filename))

                    ' A service code offers the latest again; the second update in this window
                    ' goes through the bootloader readied by the first.
                    HidDevice.software_service = True
                    ' The update this time is the one the service code offered, even though the
                    ' tester is already at the latest version.
                    statuses = ReadySoftwareUpdate(form)
                    form.Button_SFT_Update.PerformClick()
                    WaitFor(Function() form.Button_SFT_Ok.Visible, "the second update to end", 30)
                    Assert.Equal("Software update complete!", form.Label_Soft_Status.Text)
                    Assert.Contains("Device is ready!", statuses)
                End Sub)
    End Sub

    <Fact>
    Sub ACorruptFileFailsAndRetryStartsAgainFromLoading()
        Dim dir As String = NewTester()
        RunForm(Sub(form)
                    Dim statuses As List(Of String) = ReadySoftwareUpdate(form)
                    Dim good As String() = File.ReadAllLines(HidDevice.software_update_filename)
                    ' The last two characters of the first line become "00", and only that line
                    ' and the last line are kept, so the file no longer matches what was
                    ' downloaded.
                    File.WriteAllLines(HidDevice.software_update_filename, {good(0).Substring(0, good(0).Length - 2) & "00", good.Last()})
                    form.Button_SFT_Update.PerformClick()
                    WaitFor(Function() form.Button_SFT_Retry.Visible, "the update to fail", 30)
                    Assert.Equal("Software update failed!", form.Label_Soft_Status.Text)
                    Assert.Equal(0, form.ProgressBar_Soft_update.Value)
                    ' A failed update writes no firmware.hex into the tester directory.
                    Assert.False(File.Exists(Path.Combine(dir, "firmware.hex")))

                    ' The good lines are restored and the list is cleared, so Retry is checked to
                    ' pass again through all four stages, starting from loading.
                    File.WriteAllLines(HidDevice.software_update_filename, good)
                    statuses.Clear()
                    form.Button_SFT_Retry.PerformClick()
                    WaitFor(Function() form.Button_SFT_Ok.Visible, "the update to complete", 30)
                    Assert.Equal({"Device is ready!", "Software update loaded successfully!", "Updating software!", "Software update complete!"}, statuses.Distinct())
                End Sub)
    End Sub

End Class
