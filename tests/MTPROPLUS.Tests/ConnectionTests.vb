Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit
Imports MTPRO_PLUS

''' <summary>
''' Each test builds a tester folder with NewTester, then runs its body on the harness's UI thread
''' through RunForm, so the form is opened fresh and closed even when an assertion fails.
''' </summary>
Public Class ConnectionTests

    <Fact>
    Sub StartPluggedInShowsTheTester()
        NewTester()
        RunForm(Sub(form)
                    Assert.Equal("Device Connected!", form.TextBox_USB.Text)
                    ' Boxes holds each answered message box as "title: text", so this checks the
                    ' connection box's title and wording together.
                    Assert.Contains("CONNECTION STATUS: Device Connected!", Boxes)
                    ' With the cable in, all six tabs are shown, in this order.
                    Assert.Equal({"Connect_tab", "Personal_tab", "Grain_tab", "Software_tab", "Graindata_tab", "Diag_tab"}, Tabs(form))
                    Assert.Equal("300.12", form.TextBox_Software_Current.Text)
                    Assert.Equal("300.5", form.TextBox_Grain_Current.Text)
                    Assert.Equal("4321", form.TextBox_Serial.Text)
                    Assert.Equal("3/14/2024", form.TextBox_Date.Text)
                End Sub)
    End Sub

    <Fact>
    Sub StartUnpluggedWaitsThenFollowsTheCable()
        ' Passing plugged:=False makes NewTester leave an "unplugged" file in the folder, so the
        ' tester starts off the cable.
        Dim dir As String = NewTester(plugged:=False)
        RunForm(Sub(form)
                    Assert.Equal("Waiting for Device!", form.TextBox_USB.Text)
                    Assert.Equal({"Connect_tab"}, Tabs(form))
                    ' No message box is shown while the program waits for a tester.
                    Assert.Empty(Boxes)

                    ' Deleting the "unplugged" file plugs the tester in; the form notices on its
                    ' own, so the test pumps messages until the serial number has been read.
                    File.Delete(Path.Combine(dir, "unplugged"))
                    WaitFor(Function() form.TextBox_Serial.Text = "4321", "the tester to be read")
                    Assert.Equal("Device Connected!", form.TextBox_USB.Text)
                    Assert.Equal(6, Tabs(form).Length)
                    Assert.Contains("CONNECTION STATUS: Device Connected!", Boxes)

                    ' Writing the file again pulls the cable, after which the tabs, the serial
                    ' number and the grain grid must all be emptied.
                    File.WriteAllText(Path.Combine(dir, "unplugged"), "")
                    WaitFor(Function() form.TextBox_USB.Text = "Device Disconnected!", "the removal")
                    Assert.Equal({"Connect_tab"}, Tabs(form))
                    Assert.Equal("", form.TextBox_Serial.Text)
                    Assert.Equal(0, form.DataGridView_Grain.Rows.Count)
                    ' The removal box can come after the text box changes, so it is waited for
                    ' rather than asserted at once.
                    WaitFor(Function() Boxes.Contains("CONNECTION STATUS: Device Disconnected!"), "the removal message")
                End Sub)
    End Sub

    <Fact>
    Sub PersonalizeReadsWritesAndClearsTheName()
        Dim dir As String = NewTester()
        Dim stored As Byte() = Tester.DefaultEeprom()
        ' The name field is 32 ASCII bytes at the start of the EEPROM: first name in bytes 0-15
        ' and last name in bytes 16-31, each padded with spaces.
        Text.Encoding.ASCII.GetBytes("JOHN            DOE             ").CopyTo(stored, 0)
        File.WriteAllBytes(Path.Combine(dir, "eeprom.bin"), stored)
        RunForm(Sub(form)
                    Assert.Equal("JOHN", form.TextBox_First.Text.Trim())
                    Assert.Equal("DOE", form.TextBox_Last.Text.Trim())

                    form.TabControl.SelectedTab = form.Personal_tab
                    form.TextBox_First.Text = "  mary-ann "
                    form.TextBox_Last.Text = "o'neil"
                    form.Button_Name.PerformClick()
                    Assert.Contains("Personalization: Personalization Updated!", Boxes)
                    ' Expected: "  mary-ann " is trimmed, upper-cased and has its hyphen turned
                    ' into a space, giving "MARY ANN" padded to 16; "o'neil" loses its apostrophe
                    ' the same way and becomes "O NEIL".
                    Assert.Equal("MARY ANN        O NEIL          ", Text.Encoding.ASCII.GetString(Eeprom(dir), 0, 32))
                    Assert.Equal("MARY ANN        ", form.TextBox_First.Text)
                    Assert.Equal("O NEIL          ", form.TextBox_Last.Text)

                    form.Button_name_clear.PerformClick()
                    Assert.Equal("", form.TextBox_First.Text & form.TextBox_Last.Text)

                    form.Label_personal_status.Text = "Saved"
                    ' TextBox has no PerformClick, so the protected OnClick is invoked through
                    ' reflection; a click in the name box must clear the status label.
                    GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form.TextBox_Last, {EventArgs.Empty})
                    Assert.Equal("", form.Label_personal_status.Text)

                    ' With the cable out the name is neither written nor waited for.
                    File.WriteAllText(Path.Combine(dir, "unplugged"), "")
                    form.Button_Name.PerformClick()
                    Assert.Equal("Device Disconnected!", form.TextBox_USB.Text)
                    ' The stored name is still the one written before the cable was pulled.
                    Assert.Equal("MARY ANN        O NEIL          ", Text.Encoding.ASCII.GetString(Eeprom(dir), 0, 32))
                End Sub)
    End Sub

    <Fact>
    Sub GrainListIsSortedByNameWithoutTheBlankSlot()
        NewTester()
        RunForm(Sub(form)
                    Assert.Equal({"4 BARLEY False", "1 CORN True", "6 OATS True", "3 SOYBEANS True", "2 WHEAT True"}, GrainRows(form))
                    ' Slot 1: times tested 560, calibration (300 - 50) / 10 = 25, average 15.5.
                    Dim corn As DataGridViewRow = form.DataGridView_Grain.Rows(1)
                    Assert.Equal({"560", "25", "15.5%"}, {corn.Cells(3).Value, corn.Cells(4).Value, corn.Cells(5).Value})
                End Sub)
    End Sub

    <Fact>
    Sub DiagnosticsShowTheReadingsAndTheKeysHeld()
        Dim dir As String = NewTester()
        ' One character per key in the order left, right, down, up, on, centre, so "010001" holds
        ' right and centre, which the picture-box check below expects.
        File.WriteAllText(Path.Combine(dir, "keys"), "010001")
        RunForm(Sub(form)
                    form.TabControl.SelectedTab = form.Diag_tab
                    ' The report comes in only once the Diagnostics tab is open, and it arrives
                    ' later, so it is waited for.
                    WaitFor(Function() form.TextBox_Cell.Text <> "", "a diagnostic report")
                    Assert.Equal({"1830", "12", "2045", "25.1C", "92%", "87%"},
                                 {form.TextBox_Cell.Text, form.TextBox_Celladj.Text, form.TextBox_Cellref.Text, form.TextBox_celltemp.Text, form.TextBox_sysbat.Text, form.TextBox_backbat.Text})
                    Assert.Equal({"7", "1000", "9", "1200", "600"},
                                 {form.TextBox_High_Offset.Text, form.TextBox_High_Ref.Text, form.TextBox_Open_Offset.Text, form.TextBox_Open_Ref.Text, form.TextBox_Temp_Ref.Text})
                    Assert.Equal({False, True, False, False, False, True},
                                 {form.PictureBox_Left.Visible, form.PictureBox_Right.Visible, form.PictureBox_Down.Visible, form.PictureBox_Up.Visible, form.PictureBox_On.Visible, form.PictureBox_Center.Visible})

                    File.WriteAllText(Path.Combine(dir, "keys"), "000000")
                    ' Clearing the keys file must hide the picture box again on the next report.
                    WaitFor(Function() Not form.PictureBox_Right.Visible, "the key to be released")
                End Sub)
    End Sub

    <Fact>
    Sub TabsBounceToConnectionWhileUnpluggedAndStayPinnedDuringAnUpdate()
        Dim dir As String = NewTester()
        RunForm(Sub(form)
                    ' An update flow pins its tab while the tester is connected.
                    HidDevice.tab_lock = 2
                    form.TabControl.SelectedTab = form.Personal_tab
                    Assert.Same(form.Grain_tab, form.TabControl.SelectedTab)

                    ' Unplugged during the flow, the tabs stay but every one bounces to Connection.
                    File.WriteAllText(Path.Combine(dir, "unplugged"), "")
                    WaitFor(Function() form.TextBox_USB.Text = "Device Disconnected!", "the removal")
                    ' Unlike a plain removal, which leaves only Connect_tab, all six tabs stay
                    ' while the lock is set.
                    Assert.Equal(6, Tabs(form).Length)
                    For Each page As TabPage In {form.Personal_tab, form.Software_tab, form.Diag_tab}
                        form.TabControl.SelectedTab = page
                        Assert.Same(form.Connect_tab, form.TabControl.SelectedTab)
                    Next
                End Sub)
    End Sub

End Class
