Imports System.IO
Imports Xunit
Imports MTPRO_PLUS

Public Class UpdateServerTests

    ''' <summary>
    ''' Selecting the Grain tab before clicking Button_Grain runs the check from its own tab.
    ''' Callers set the server and any prompt answers first.
    ''' </summary>
    Private Sub CheckGrainScales(ByVal form As Main)
        form.TabControl.SelectedTab = form.Grain_tab
        form.Button_Grain.PerformClick()
    End Sub

    ''' <summary>A newer scale on the server, accepted at both prompts, ready in the update box.</summary>
    Private Sub ReadyGrainScaleUpdate(ByVal form As Main)
        ' Both prompts are answered before the check runs: the offer, then the warning that
        ' follows it.
        UseUpdateServer()
        Answer("GRAIN SCALE UPDATES", "Yes")
        Answer("GRAIN SCALE UPDATE WARNING", "Yes")
        CheckGrainScales(form)
        ' The server's latest scale is 300.6, and a new tester reports 300.5 as current, as the
        ' failure test shows.
        Assert.Equal("300.6", form.TextBox_Grain_Latest.Text)
        Assert.Contains("GRAIN SCALE UPDATES: New grain scales are available do you want to update?", Boxes)
        Assert.True(form.GroupBox_Grain_Update.Visible)
        Assert.Equal("Ready!", form.Label_grain_Status.Text)
    End Sub

    <Fact>
    Sub GrainScaleCheckAndInstall()
        Dim dir As String = NewTester()
        RunForm(Sub(form)
                    ReadyGrainScaleUpdate(form)
                    ' The image is read before installing, because a finished install deletes the
                    ' file.
                    Dim image As Byte() = File.ReadAllBytes(HidDevice.grain_update_filename)
                    form.Button_grain_update.PerformClick()
                    Assert.Equal("Update complete!", form.Label_grain_Status.Text)
                    ' 65535 is both the final progress value and the number of leading EEPROM
                    ' bytes compared with the image.
                    Assert.Equal(65535, form.ProgressBar_Grain_Update.Value)
                    Assert.Equal(image, Eeprom(dir).Take(65535).ToArray())
                    Assert.Equal("300.6", form.TextBox_Grain_Current.Text)
                    Assert.Equal("", form.TextBox_First.Text)
                    ' GrainRows gives one row per grain: a code, the name and a flag. After
                    ' install, all seven appear flagged True, sorted by name.
                    Assert.Equal({"4 BARLEY True", "1 CORN True", "5 OATS True", "6 RYE True", "7 SORGHUM True", "3 SOYBEANS True", "2 WHEAT True"}, GrainRows(form))
                    Assert.False(File.Exists(HidDevice.grain_update_filename))
                    form.Button_grain_update_ok.PerformClick()
                    ' OK returns the form to the check box.
                    Assert.True(form.GroupBox_Chk_GRN_Updates.Visible)
                End Sub)
    End Sub

    <Fact>
    Sub GrainScaleInstallStopsWhenTheFileIsGoneOrTheWriteFails()
        Dim dir As String = NewTester()
        RunForm(Sub(form)
                    ReadyGrainScaleUpdate(form)
                    ' Three failures are tried in turn: the downloaded file removed, then
                    ' eeprom.bin made read-only, then the cable pulled once the status reads
                    ' "Updating!".
                    File.Delete(HidDevice.grain_update_filename)
                    form.Button_grain_update.PerformClick()
                    Assert.Equal("Update failed!", form.Label_grain_Status.Text)
                    ' After a failure, the current version stays at 300.5.
                    Assert.Equal("300.5", form.TextBox_Grain_Current.Text)

                    form.Button_grain_update_ok.PerformClick()
                    ' With eeprom.bin read-only, the write fails. ReadyGrainScaleUpdate downloads
                    ' the file again, since the first one was deleted.
                    File.SetAttributes(Path.Combine(dir, "eeprom.bin"), FileAttributes.ReadOnly)
                    ReadyGrainScaleUpdate(form)
                    form.Button_grain_update.PerformClick()
                    Assert.Equal("Update failed!", form.Label_grain_Status.Text)
                    Assert.True(form.Button_grain_update_ok.Visible)

                    ' The cable comes out as the update starts: the update fails instead of waiting.
                    form.Button_grain_update_ok.PerformClick()
                    ' The attribute is restored, so only the unplug can cause the third failure.
                    File.SetAttributes(Path.Combine(dir, "eeprom.bin"), FileAttributes.Normal)
                    ReadyGrainScaleUpdate(form)
                    AddHandler form.Label_grain_Status.TextChanged,
                        Sub(s, e) If form.Label_grain_Status.Text = "Updating!" Then File.WriteAllText(Path.Combine(dir, "unplugged"), "")
                    form.Button_grain_update.PerformClick()
                    Assert.Equal("Update failed!", form.Label_grain_Status.Text)
                    ' Byte for byte, the EEPROM still holds the default contents, so none of the
                    ' image reached it.
                    Assert.Equal(Tester.DefaultEeprom(), Eeprom(dir))
                End Sub)
    End Sub

    <Fact>
    Sub GrainScaleCheckWithNoneNewerOrTheServerDown()
        Dim dir As String = NewTester()
        Dim stored As Byte() = Tester.DefaultEeprom()
        ' Offset 34 of the stored EEPROM is changed before the form opens, and the check must then
        ' find nothing newer than what the tester holds.
        stored(34) = 6
        File.WriteAllBytes(Path.Combine(dir, "eeprom.bin"), stored)
        RunForm(Sub(form)
                    UseUpdateServer()
                    CheckGrainScales(form)
                    Assert.Contains("GRAIN SCALE UPDATES: No new grain scales are available!", Boxes)
                    Assert.Equal("300.6", form.TextBox_Grain_Latest.Text)
                    Assert.True(form.GroupBox_Chk_GRN_Updates.Visible)

                    ' With ftp_port pointing where nobody listens, the check fails. The error
                    ' label shows, Button_Grain is enabled again for another try, and tab_lock
                    ' ends at 1.
                    FirmwareFtp.ftp_port = FreePort()
                    CheckGrainScales(form)
                    Assert.True(form.Label_Grain_Error1.Visible)
                    Assert.True(form.Button_Grain.Enabled)
                    Assert.Equal(1, HidDevice.tab_lock)
                End Sub)
    End Sub

    <Fact>
    Sub SoftwareCheckOffersNewerSoftwareAfterEnablingEveryGrainBelow12()
        ' With software version 11, below 12, the check also writes the EEPROM bytes at offsets 64
        ' to 69, which must read 4, 1, 6, 3, 2, 0.
        Dim dir As String = NewTester(softwareVersion:=11)
        RunForm(Sub(form)
                    UseUpdateServer()
                    Answer("SOFTWARE UPDATES", "Yes")
                    CheckSoftware(form)
                    Assert.Equal("300.13", form.TextBox_Software_Latest.Text)
                    Assert.Contains("SOFTWARE UPDATES: New Software is available do you want to update?", Boxes)
                    Assert.True(form.GroupBox_Soft_Update.Visible)
                    Assert.Equal(New Byte() {4, 1, 6, 3, 2, 0}, Eeprom(dir).Skip(64).Take(6).ToArray())
                    ' The software file is already downloaded once the offer is accepted.
                    Assert.True(File.Exists(HidDevice.software_update_filename))
                End Sub)
    End Sub

    <Fact>
    Sub SoftwareCheckWithNoneNewerOrTheServerDown()
        ' At version 13 the tester is level with the server's 300.13, so the check finds nothing
        ' newer.
        NewTester(softwareVersion:=13)
        RunForm(Sub(form)
                    UseUpdateServer()
                    CheckSoftware(form)
                    Assert.Contains("SOFTWARE UPDATES: No new software is available!", Boxes)
                    Assert.True(form.GroupBox_CHK_Soft_Updates.Visible)

                    ' With the same dead port, the software check shows its error label and leaves
                    ' Button_CHK_Soft enabled.
                    FirmwareFtp.ftp_port = FreePort()
                    CheckSoftware(form)
                    Assert.True(form.Label_Soft_Error1.Visible)
                    Assert.True(form.Button_CHK_Soft.Enabled)
                End Sub)
    End Sub

    <Fact>
    Sub AServiceCodeOffersTheLatestThoughNotNewer()
        NewTester(softwareVersion:=13)
        RunForm(Sub(form)
                    UseUpdateServer()
                    ' With software_service set, the offer appears even at the latest version.
                    ' Answering No leaves the check box showing.
                    HidDevice.software_service = True
                    Answer("SOFTWARE UPDATES", "No")
                    CheckSoftware(form)
                    Assert.Contains("SOFTWARE UPDATES: New Software is available do you want to update?", Boxes)
                    Assert.True(form.GroupBox_CHK_Soft_Updates.Visible)
                End Sub)
    End Sub

End Class
