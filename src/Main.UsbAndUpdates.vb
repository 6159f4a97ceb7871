' Handles a USB HID tester from the main form: connecting and disconnecting it, reading its
' replies into the screens, writing the user's name to it, and running the grain-scale and
' software update flows. Each reply is a 36-byte report read into HidDevice.BufferIn, and byte 35
' picks how the rest is decoded into text boxes, the grain grid and shared HidDevice fields.
' Commands go the other way: the code sets a report number in HidDevice.BufferOut(35) and writes
' 36 bytes to the transmit interface. Update checks wait in Application.DoEvents loops on counters
' that timer ticks raise. HidDevice.tab_lock (1 free, 2 grain flow, 3 software flow) pins the
' selected tab while a flow runs, and the software update steps forward on each tick according to
' the status label's text.
Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "USB Protected set"

    ''' <summary>
    ''' Reads one report from the receive interface and branches on its report number in byte 35.
    ''' Nothing happens if the read fails. Report numbers not handled below are read and then
    ''' ignored. Most branches finish by setting HidDevice.completed to mark the reply as handled.
    ''' </summary>
    Protected Sub Dlg_OnDataReceived(ByRef m As Message)
        Dim gr_average As String
        Dim num_read As UInteger
        Dim num_report As UInteger
        Dim gr_type As String
        Dim gr_times As String
        Dim gr_calibration As String
        Dim make_date As String
        Dim ctr As Integer
        Dim first_name As String
        Dim ret As Boolean

        ' Only the returned flag decides whether parsing runs; num_read is not looked at.
        ret = HidDevice.AHid_Read(HidDevice.IntfRec, HidDevice.BufferIn, 36, num_read)

        If ret Then
            num_report = HidDevice.BufferIn(35)
            ' Report 1 is an echo of the last command. buffercheck starts at 1 and drops to 2 on
            ' any mismatch over all 36 bytes, byte 35 included, so a match also needs
            ' BufferOut(35) to be 1.
            If num_report = 1 Then
                HidDevice.buffercheck = 1
                For ctr = 0 To 35
                    If HidDevice.BufferIn(ctr) <> HidDevice.BufferOut(ctr) Then HidDevice.buffercheck = 2 ' set error value if the data is not echoed properly
                Next
            End If

            ' This only raises a flag; the payload of report 2 is not decoded here.
            If num_report = 2 Then 'extended data package
                HidDevice.exteedata_received = True
            End If

            If num_report = 3 Then ' Grain type, times tested, calibration and average
                ' Bytes 0-15 hold the grain name as 16 characters, one byte each, with any padding
                ' spaces kept.
                gr_type = ""
                For ctr = 0 To 15
                    gr_type = gr_type & Microsoft.VisualBasic.Chr(HidDevice.BufferIn(ctr))
                Next

                ' The average in bytes 20-21 is low byte first and in tenths, so 244 and 1 give 500,
                ' shown as "50%".
                gr_average = ((HidDevice.BufferIn(20) + (HidDevice.BufferIn(21) * 256)) / 10).ToString
                gr_average = gr_average & "%"
                ' Times tested is high byte first (16, then 17), the opposite order to the average.
                ' For example, 1 and 44 give 300.
                gr_times = (((HidDevice.BufferIn(17) + (HidDevice.BufferIn(16) * 256)))).ToString
                ' The calibration is high byte first, offset by 50 and in tenths. For example, 1
                ' and 44 give 300, and (300 - 50) / 10 = 25.
                gr_calibration = (((HidDevice.BufferIn(19) + (HidDevice.BufferIn(18) * 256)) - 50) / 10).ToString

                ' A slot whose name starts with a space adds no grid row, but grain_ctr still
                ' advances, so the number in the second column is the device's slot number, not
                ' the row index.
                If Mid(gr_type, 1, 1) <> " " Then
                    ' The columns are the unticked check box, the slot number, the name, times
                    ' tested, the calibration and the average.
                    DataGridView_Grain.Rows.Add(False, HidDevice.grain_ctr, gr_type, gr_times, gr_calibration, gr_average)
                End If
                HidDevice.grain_ctr = HidDevice.grain_ctr + 1

                ' The test is an exact equality checked after the increment. With grains_total at
                ' 10, completion fires on the report that moves grain_ctr from 10 to 11.
                If HidDevice.grains_total = (HidDevice.grain_ctr - 1) Then
                    HidDevice.completed = True
                End If
            End If

            ' Report 4 carries the stored name: the first name in bytes 0-15 and the last name in
            ' bytes 16-31. Both boxes are emptied first. A space in byte 0 means no name is
            ' stored, so the boxes stay empty and completed is still set before returning.
            If num_report = 4 Then 'get name
                TextBox_First.Text = ""
                TextBox_Last.Text = ""
                first_name = ""
                If HidDevice.BufferIn(0) = 32 Then
                    HidDevice.completed = True
                    Exit Sub
                End If

                For ctr = 0 To 15
                    first_name = first_name & Microsoft.VisualBasic.Chr(HidDevice.BufferIn(ctr))
                Next
                TextBox_First.Text = first_name
                ' The same variable is reused to build the last name from the second 16 bytes.
                first_name = ""
                For ctr = 16 To 31
                    first_name = first_name & Microsoft.VisualBasic.Chr(HidDevice.BufferIn(ctr))
                Next
                TextBox_Last.Text = first_name
                HidDevice.completed = True
            End If

            ' Report 7 packs each model number high byte first, followed by a version byte. For
            ' example, bytes 0, 12 and 3 show "12.3". The model and version are also kept
            ' separately as strings in HidDevice.
            If num_report = 7 Then 'get information from device
                TextBox_Software_Current.Text = ((HidDevice.BufferIn(0) * 256) + (HidDevice.BufferIn(1))).ToString 'populates main screen information
                HidDevice.current_software_model = ((HidDevice.BufferIn(0) * 256) + (HidDevice.BufferIn(1))).ToString
                TextBox_Software_Current.Text = TextBox_Software_Current.Text & "." & HidDevice.BufferIn(2).ToString
                TextBox_SFT_version.Text = TextBox_Software_Current.Text
                HidDevice.current_software_version = HidDevice.BufferIn(2).ToString

                TextBox_Grain_Current.Text = ((HidDevice.BufferIn(3) * 256) + (HidDevice.BufferIn(4))).ToString 'populates main screen information
                HidDevice.current_grain_model = ((HidDevice.BufferIn(3) * 256) + (HidDevice.BufferIn(4))).ToString
                TextBox_Grain_Current.Text = TextBox_Grain_Current.Text & "." & HidDevice.BufferIn(5).ToString
                TextBox_GRN_version.Text = TextBox_Grain_Current.Text
                HidDevice.current_grain_version = HidDevice.BufferIn(5).ToString

                TextBox_Serial.Text = ((HidDevice.BufferIn(6) * 256) + (HidDevice.BufferIn(7))).ToString
                ' The serial number is stored as a number, and the box gets the same value as
                ' text.
                HidDevice.serialnumber = ((HidDevice.BufferIn(6) * 256) + (HidDevice.BufferIn(7)))
                HidDevice.month = HidDevice.BufferIn(8)
                HidDevice.day = HidDevice.BufferIn(9)
                HidDevice.year = HidDevice.BufferIn(10)
                ' The date text is month/day/ followed by "20" and the year byte as written, with
                ' no zero padding of any part.
                make_date = HidDevice.BufferIn(8).ToString
                make_date = make_date & "/" & HidDevice.BufferIn(9).ToString
                make_date = make_date & "/20" & HidDevice.BufferIn(10).ToString
                TextBox_Date.Text = make_date

                ' grains_total is the count that the report-3 branch compares grain_ctr against to
                ' decide completion.
                HidDevice.grains_total = HidDevice.BufferIn(11)
                HidDevice.grains_max = HidDevice.BufferIn(12)

                HidDevice.language = HidDevice.BufferIn(13)
                HidDevice.completed = True
            End If

            ' Report 15 is diagnostics. Most pairs here are low byte first (the cell reading is
            ' byte 3 × 256 + byte 2), but the high, open and temperature references are high byte
            ' first. The cell temperature is in tenths: byte 0 = 44 and byte 1 = 1 give 300, shown
            ' as "30C".
            If num_report = 15 Then 'get diagnostic information
                TextBox_Cell.Text = ((HidDevice.BufferIn(3) * 256) + (HidDevice.BufferIn(2))).ToString
                TextBox_Celladj.Text = HidDevice.BufferIn(16).ToString
                TextBox_Cellref.Text = ((HidDevice.BufferIn(5) * 256) + (HidDevice.BufferIn(4))).ToString
                TextBox_celltemp.Text = ((((HidDevice.BufferIn(1) * 256) + HidDevice.BufferIn(0)) / 10)).ToString & "C"
                TextBox_sysbat.Text = ((HidDevice.BufferIn(9) * 256) + HidDevice.BufferIn(8)).ToString & "%"
                TextBox_backbat.Text = ((HidDevice.BufferIn(7) * 256) + HidDevice.BufferIn(6)).ToString & "%"
                TextBox_High_Offset.Text = HidDevice.BufferIn(17).ToString
                TextBox_High_Ref.Text = ((HidDevice.BufferIn(18) * 256) + HidDevice.BufferIn(19)).ToString
                TextBox_Open_Offset.Text = HidDevice.BufferIn(20).ToString
                TextBox_Open_Ref.Text = ((HidDevice.BufferIn(21) * 256) + HidDevice.BufferIn(22)).ToString
                TextBox_Temp_Ref.Text = ((HidDevice.BufferIn(23) * 256) + HidDevice.BufferIn(24)).ToString

                ' Bytes 10-15 are key flags, one per picture. Only a value of exactly 1 shows the
                ' picture; any other value hides it.
                If HidDevice.BufferIn(10) = 1 Then
                    PictureBox_Left.Visible = True
                Else : PictureBox_Left.Visible = False
                End If

                If HidDevice.BufferIn(11) = 1 Then
                    PictureBox_Right.Visible = True
                Else : PictureBox_Right.Visible = False

                End If

                If HidDevice.BufferIn(12) = 1 Then
                    PictureBox_Down.Visible = True
                Else : PictureBox_Down.Visible = False
                End If

                If HidDevice.BufferIn(13) = 1 Then
                    PictureBox_Up.Visible = True
                Else : PictureBox_Up.Visible = False
                End If
                If HidDevice.BufferIn(14) = 1 Then
                    PictureBox_On.Visible = True
                Else : PictureBox_On.Visible = False
                End If

                If HidDevice.BufferIn(15) = 1 Then
                    PictureBox_Center.Visible = True
                Else : PictureBox_Center.Visible = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks the library whether the device-change message concerns each of the two interfaces. Both
    ''' returning 1 is handled as arrival and both returning 2 as removal; mixed or other results
    ''' change nothing. On arrival the screens are loaded. On removal the fields are cleared and the
    ''' tabs hidden only when tab_lock is 1, so a running update flow keeps its screen.
    ''' </summary>
    Protected Sub Dlg_OnDeviceChange(ByRef m As Message)
        Dim ret_rec As Integer
        Dim ret_trans As Integer

        ret_rec = HidDevice.AHid_Attached(HidDevice.IntfRec, m.WParam.ToInt32, m.LParam.ToInt32)
        ret_trans = HidDevice.AHid_Attached(HidDevice.IntfTrans, m.WParam.ToInt32, m.LParam.ToInt32)

        If ret_rec = 1 And ret_trans = 1 Then
            HidDevice.Connected = True

            Buttons_Status(True)
            TextBox_USB.Text = "Device Connected!"
            Load_textboxes()
            If HidDevice.tab_lock = 1 Then MessageBox.Show("Device Connected!", "CONNECTION STATUS", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf ret_rec = 2 And ret_trans = 2 Then
            HidDevice.Connected = False
            Buttons_Status(False)
            TextBox_USB.Text = "Device Disconnected!"
            If HidDevice.tab_lock = 1 Then
                Clear_textboxes()
                MessageBox.Show("Device Disconnected!", "CONNECTION STATUS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If
    End Sub

    Protected Sub Dlg_OnCreate(ByRef m As Message)
        Try
            ' Gives the HID library the form's window handle. Any exception here, whatever its
            ' cause, gets the same missing-DLL message, and the application exits.
            HidDevice.AHid_Init(m.HWnd)
        Catch
            MessageBox.Show("The AHid.dll file was not found", "AHid.dll not found!", MessageBoxButtons.OK)
            Application.Exit()
        End Try
    End Sub

#End Region

#Region "USB Connect Disconnect"

    ''' <summary>
    ''' Registers the receive and transmit interfaces for the same VID and PID with 36-byte reports;
    ''' only the last argument (0 or 1) differs between them. When both are found, it takes the same
    ''' connected path as a device arrival. Otherwise it only shows a waiting status and does not
    ''' retry here. The Connected guard makes repeat calls do nothing while a device is connected.
    ''' </summary>
    Private Sub USB_Connect()
        Dim ret_rec As Boolean
        Dim ret_trans As Boolean
        If Not HidDevice.Connected Then
            HidDevice.AHid_Register(HidDevice.IntfRec, HidDevice.Vid, HidDevice.Pid, -1, 0, 36, 0)
            HidDevice.AHid_Register(HidDevice.IntfTrans, HidDevice.Vid, HidDevice.Pid, -1, 0, 36, 1)
            ret_rec = HidDevice.AHid_Find(HidDevice.IntfRec)
            ret_trans = HidDevice.AHid_Find(HidDevice.IntfTrans)

            If ret_rec And ret_trans Then
                HidDevice.Connected = True
                Buttons_Status(True)
                TextBox_USB.Text = "Device Connected!"
                Load_textboxes()
                If HidDevice.tab_lock = 1 Then MessageBox.Show("Device Connected!", "CONNECTION STATUS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else : TextBox_USB.Text = "Waiting for Device!"
            End If
        End If
    End Sub

    Private Sub USB_Disconnect()
        ' Connected goes False with the interfaces, so USB_Connect registers them again.
        HidDevice.AHid_Deregister(HidDevice.IntfRec)
        HidDevice.AHid_Deregister(HidDevice.IntfTrans)
        HidDevice.Connected = False
    End Sub

#End Region

#Region "Button Clicks"

    ''' <summary>
    ''' Starts a software update. The first press calls BootloaderClient.ReadyDevice with the
    ''' bootloader VID and PID; because update_ready is then set, later presses only show "Waiting
    ''' for device!". Either way, report 9 is sent, and Timer_update_timeout takes over from a
    ''' zeroed counter.
    ''' </summary>
    Private Sub Button_SFT_Update_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_SFT_Update.Click
        Button_SFT_Cancel.Hide()
        Button_SFT_Update.Hide()
        Button_SFT_Ok.Hide()

        If Not HidDevice.update_ready Then
            BootloaderClient.ReadyDevice(Me.Handle, HidDevice.Bootloader_VID, HidDevice.Bootloader_PID)
        Else : Label_Soft_Status.Text = "Waiting for device!"
        End If
        Dim num As UInteger
        ' Only byte 35 is set. Bytes 0-34 keep whatever the previous command left in BufferOut.
        HidDevice.BufferOut(35) = 9
        HidDevice.AHid_Write(HidDevice.IntfTrans, HidDevice.BufferOut, 36, num)

        HidDevice.update_timeout = 0
        Timer_update_timeout.Enabled = True
        HidDevice.update_ready = True
    End Sub

    Private Sub Button_Grain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Grain.Click

        Dim mbox As String
        Dim ret As DialogResult
        Dim title As String

        Dim chk_update As Integer


        ' Everything up to the FTP check sets the screen into a busy state before the blocking
        ' work starts.
        Button_Grain.Enabled = False ' disable the button when checking to prevent repeatitive button presses spamming the ftp server
        Label_Grain_Error1.Hide() ' hide error label
        HidDevice.tab_lock = 2 ' prevent main screen from accessing the other tabs
        PictureBox_Sat.Show() ' show the satellite picture (during checking for updates)
        Label_Grain_Checking.Show() ' show the label next to the satellite picture

        HidDevice.ftp_timeout = 0 ' reset the timeout counter
        Timer_Grain_Check.Enabled = True ' enable the timer for checking

        FirmwareFtp.ftp_connect() ' try to connect to ftp server

        ' The result is used as 0 for no update, 1 for an update available and 2 for an error.
        chk_update = FirmwareFtp.ftp_scale_check() ' check to see if there are grain files available

        ' chk_update is already known, so this loop is a fixed wait of seven Timer_Grain_Check
        ' ticks. DoEvents keeps the form, the timer and the USB handlers running meanwhile. A
        ' result of 2 makes ftp_timeout 8 on the first pass, so the loop ends at once.
        While HidDevice.ftp_timeout < 7  'wait until the file check has been completed before continuing
            If chk_update = 2 Then HidDevice.ftp_timeout = 8 'if there is no connection, then fast forward through timout routine
            Application.DoEvents()
        End While

        Timer_Grain_Check.Enabled = False ' disable the timer
        PictureBox_Sat.Hide() ' hide the satellite picture
        Label_Grain_Checking.Hide() ' hide the checking Label

        If chk_update = 2 Then 'error, something went wrong.
            Button_Grain.Enabled = True
            Label_Grain_Error1.Show()
            HidDevice.tab_lock = 1
            Exit Sub
        End If

        HidDevice.tab_lock = 2 'prevent the user from accessing the other tabs

        GroupBox_Chk_GRN_Updates.Hide() ' hide the check for updates box
        GroupBox_Grain_information.Show() ' show the grain information box

        ' The two Yes answers lead to the same update panel that the Yes and warning buttons reach
        ' through Button_Grain_Yes_Click and Button_Grain_Warn_Ok_Click. A No at any point resets
        ' the grain tab through updates.Startup_Grain_Updates.
        If chk_update = 1 Then 'New Update available

            Label_Grain_Update.Text = "New grain scales are available!"
            Label_Grain_Update.Show()

            mbox = "New grain scales are available do you want to update?"     'display the message
            title = "GRAIN SCALE UPDATES"
            ret = MessageBox.Show(mbox, title, MessageBoxButtons.YesNo, MessageBoxIcon.Question)

            If ret = DialogResult.Yes Then 'if yes was selected
                GroupBox_Grain_information.Hide()
                mbox = "Updates to the grain scales will remove personalization settings, user calibrations, grain averages and will enable all grains." & vbCrLf & vbCrLf & "Continue?"
                title = "GRAIN SCALE UPDATE WARNING"
                ret = MessageBox.Show(mbox, title, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)

                If ret = DialogResult.Yes Then
                    GroupBox_Grain_Warning.Hide()
                    GroupBox_Grain_Update.Show()
                    Button_grain_update.Show()
                    Button_Grain_update_cancel.Show()
                    Button_grain_update_ok.Hide()
                    Label_Grain_update_options.Show()
                    Label_grain_Status.Text = "Ready!"
                    ProgressBar_Grain_Update.Value = 0

                End If

                If ret = DialogResult.No Then
                    updates.Startup_Grain_Updates()
                End If
            End If

            If ret = DialogResult.No Then 'no selected
                updates.Startup_Grain_Updates()
            End If
        End If
        ' With only an OK button shown, the reset below runs once the message box is dismissed
        ' with OK.
        If chk_update = 0 Then 'No update available

            Label_Grain_Update.Text = "No new grain scales are available!"
            Label_Grain_Update.Show()

            mbox = "No new grain scales are available!"     'display the message
            title = "GRAIN SCALE UPDATES"
            ret = MessageBox.Show(mbox, title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            If ret = DialogResult.OK Then  'ok button pressed

                updates.Startup_Grain_Updates()

            End If
        End If
    End Sub

    ''' <summary>
    ''' In this part, Button_Name is the only control that follows the connection state.
    ''' </summary>
    Protected Sub Buttons_Status(ByVal stat As Boolean)
        Button_Name.Enabled = stat
    End Sub

#End Region

#Region "Set Options functions"

    ''' <summary>
    ''' Sends the user's name as report 5. Both boxes are trimmed and upper-cased in place, padded
    ''' to 16 characters, and any character that is not a letter or digit is sent as a space. For
    ''' example, "Ann-Marie" becomes "ANN MARIE" plus 7 spaces. Only the first 16 characters of a
    ''' longer name are sent. Bytes 32-34 keep their old contents. The name is then read back.
    ''' </summary>
    Private Sub Button_Name_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Name.Click
        Dim ret As Boolean
        Dim num As UInteger
        Dim temp As Integer
        Dim first_name As String
        Dim last_name As String

        ' The counter is reset and Timer_working started before the wait loop below, which ends
        ' only when working_timeout reaches 6; this method never raises it itself.
        HidDevice.working_timeout = 0

        Timer_working.Enabled = True

        PictureBox_work_per.Show()
        Label_work_per.Show()

        TextBox_First.Text = TextBox_First.Text.Trim()
        TextBox_First.Text = TextBox_First.Text.ToUpper()
        TextBox_Last.Text = TextBox_Last.Text.Trim()
        TextBox_Last.Text = TextBox_Last.Text.ToUpper()

        first_name = TextBox_First.Text
        last_name = TextBox_Last.Text

        If first_name.Length < 16 Then
            For temp = 1 To (16 - first_name.Length)
                first_name = first_name & " "

            Next
        End If

        If last_name.Length < 16 Then
            For temp = 1 To (16 - last_name.Length)
                last_name = last_name & " "
            Next
        End If


        ' Mid is 1-based while the buffer is 0-based, hence temp - 1. The last-name loop writes to
        ' temp + 15, which covers bytes 16-31.
        For temp = 1 To 16
            HidDevice.BufferOut((temp - 1)) = Asc(Mid(first_name, temp, 1))

            If System.Char.IsLetterOrDigit(Chr(HidDevice.BufferOut(temp - 1))) Then

            Else
                HidDevice.BufferOut((temp - 1)) = 32
            End If
        Next

        For temp = 1 To 16
            HidDevice.BufferOut((temp + 15)) = Asc(Mid(last_name, temp, 1))
            If System.Char.IsLetterOrDigit(Chr(HidDevice.BufferOut(temp + 15))) Then
            Else
                HidDevice.BufferOut((temp + 15)) = 32
            End If
        Next
        HidDevice.BufferOut(35) = 5

        ret = HidDevice.AHid_Write(HidDevice.IntfTrans, HidDevice.BufferOut, 36, num)
        ' Asks for report 4 so the boxes show the name as the device now holds it, with spaces in
        ' place of any stripped characters.
        UsbDiagnostics.get_name()

        While HidDevice.working_timeout < 6
            Application.DoEvents()
        End While
        Timer_working.Enabled = False
        PictureBox_work_per.Hide()
        Label_work_per.Hide()


        ' Shown only when the name report went out.
        If ret Then MessageBox.Show("Personalization Updated!", "Personalization", MessageBoxButtons.OK)

    End Sub

#End Region

#Region "Update Information after success connection or disconnection"
    ''' <summary>
    ''' Empties every reading and the grain grid, then moves the five device tabs into
    ''' TabControl_hidden so only the Connect tab stays visible. Load_textboxes moves them back.
    ''' </summary>
    Protected Sub Clear_textboxes()

        TextBox_backbat.Clear()
        TextBox_Cell.Clear()
        TextBox_Celladj.Clear()
        TextBox_Cellref.Clear()
        TextBox_celltemp.Clear()
        TextBox_First.Clear()
        TextBox_Grain_Current.Clear()
        TextBox_Last.Clear()
        TextBox_Serial.Clear()
        TextBox_Date.Clear()
        TextBox_Software_Current.Clear()
        TextBox_sysbat.Clear()
        TextBox_High_Offset.Clear()
        TextBox_High_Ref.Clear()
        TextBox_Open_Offset.Clear()
        TextBox_Open_Ref.Clear()
        TextBox_Temp_Ref.Clear()
        DataGridView_Grain.Rows.Clear()

        Label_personal_status.Text = ""

        PictureBox_gears.Hide()
        Label_working.Hide()
        PictureBox_work_per.Hide()
        Label_work_per.Hide()

        Personal_tab.Parent = TabControl_hidden
        Grain_tab.Parent = TabControl_hidden
        Software_tab.Parent = TabControl_hidden
        Graindata_tab.Parent = TabControl_hidden
        Diag_tab.Parent = TabControl_hidden

    End Sub
    ''' <summary>
    ''' Requests the name, information, grains and diagnostics from the device, loads the grain
    ''' order and enabled grains, shows the five device tabs again, and resets both update panels to
    ''' their start state.
    ''' </summary>
    Protected Sub Load_textboxes()
        UsbDiagnostics.get_name()
        UsbDiagnostics.get_info()
        UsbDiagnostics.get_grains()
        load_grain_order()
        load_enabled_grains()
        UsbDiagnostics.enable_diag()
        Personal_tab.Parent = TabControl
        Grain_tab.Parent = TabControl
        Software_tab.Parent = TabControl
        Graindata_tab.Parent = TabControl
        Diag_tab.Parent = TabControl

        updates.Startup_Grain_Updates()
        updates.Startup_Software_Updates()

    End Sub
#End Region

#Region "Tab Page and Clicks"

    ''' <summary>
    ''' While disconnected, selecting any device tab sends the user back to Connect_tab; that
    ''' assignment raises this event again, and the second pass changes nothing. While connected,
    ''' tab_lock 1 resets the grain or software panel when its tab is entered. tab_lock 2 or 3
    ''' forces the selection back to the tab of the running flow.
    ''' </summary>
    Private Sub TabControl_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabControl.SelectedIndexChanged
        If HidDevice.Connected = False Then
            If TabControl.SelectedTab Is Connect_tab Then
                TabControl.SelectedTab = Connect_tab
            Else
                If TabControl.SelectedTab Is Personal_tab Then
                    TabControl.SelectedTab = Connect_tab
                End If
                If TabControl.SelectedTab Is Grain_tab Then
                    TabControl.SelectedTab = Connect_tab
                End If

                If TabControl.SelectedTab Is Software_tab Then
                    TabControl.SelectedTab = Connect_tab
                End If

                If TabControl.SelectedTab Is Graindata_tab Then
                    TabControl.SelectedTab = Connect_tab
                End If

                If TabControl.SelectedTab Is Diag_tab Then
                    TabControl.SelectedTab = Connect_tab
                End If

            End If
        End If

        If HidDevice.Connected And HidDevice.tab_lock = 1 Then
            If TabControl.SelectedTab Is Grain_tab Then updates.Startup_Grain_Updates()
            If TabControl.SelectedTab Is Software_tab Then updates.Startup_Software_Updates()

        End If
        If HidDevice.Connected Then
            If HidDevice.tab_lock = 2 Then
                TabControl.SelectedTab = Grain_tab
            End If
            If HidDevice.tab_lock = 3 Then
                TabControl.SelectedTab = Software_tab
            End If

        End If
    End Sub
#End Region

#Region "CHK_GRN_Updates Tab Page"

    ''' <summary>
    ''' Each tick adds one dot to the checking label and raises the counter that the wait loop in
    ''' Button_Grain_Click watches.
    ''' </summary>
    Private Sub Timer_Grain_Check_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_Grain_Check.Tick
        Label_Grain_Checking.Text = Label_Grain_Checking.Text + "."
        HidDevice.ftp_timeout = (HidDevice.ftp_timeout + 1)
    End Sub

    Private Sub Button_Grain_Ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Grain_Ok.Click
        updates.Startup_Grain_Updates()
    End Sub

    Private Sub Button_Grain_No_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Grain_No.Click
        updates.Startup_Grain_Updates()
    End Sub

    ''' <summary>
    ''' The grain flow steps through the information box, then the warning box, then the update box.
    ''' Every cancel or No button goes back to the start through Startup_Grain_Updates.
    ''' </summary>
    Private Sub Button_Grain_Yes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Grain_Yes.Click
        GroupBox_Grain_information.Hide()
        GroupBox_Grain_Warning.Show()

    End Sub

#End Region

#Region "Grain Warning"
    Private Sub Button_Grain_Warn_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Grain_Warn_Cancel.Click
        updates.Startup_Grain_Updates()
    End Sub

    Private Sub Button_Grain_Warn_Ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Grain_Warn_Ok.Click
        GroupBox_Grain_Warning.Hide()
        GroupBox_Grain_Update.Show()
        Button_grain_update.Show()
        Button_Grain_update_cancel.Show()
        Button_grain_update_ok.Hide()
        Label_Grain_update_options.Show()
        Label_grain_Status.Text = "Ready!"
        ProgressBar_Grain_Update.Value = 0

    End Sub

#End Region

#Region "Grain Update"
    Private Sub Button_Grain_update_cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Grain_update_cancel.Click
        updates.Startup_Grain_Updates()
    End Sub

    ''' <summary>
    ''' Writes the grain scales through updates.Write_to_EEprom and re-reads the device. The grid is
    ''' cleared before get_grains because the report-3 branch only adds rows, so the old rows would
    ''' otherwise remain. The update file is deleted afterwards.
    ''' </summary>
    Private Sub Button_grain_update_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_grain_update.Click

        Label_grain_Status.Text = "Updating!"
        updates.Write_to_EEprom()

        HidDevice.grain_service = False

        UsbDiagnostics.get_info()
        UsbDiagnostics.get_name()
        DataGridView_Grain.Rows.Clear()
        UsbDiagnostics.get_grains()
        load_grain_order()
        load_enabled_grains()
        FirmwareFtp.Delete_Update(HidDevice.grain_update_filename)
    End Sub

    Private Sub Button_Grain_Update_Ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_grain_update_ok.Click
        updates.Startup_Grain_Updates()
    End Sub

    Private Sub Button_grain_update_ok_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        updates.Startup_Grain_Updates()
    End Sub

#End Region

#Region "Software Update"
    ''' <summary>
    ''' Follows the same steps as Button_Grain_Click for software, with tab_lock 3 and a single
    ''' Yes/No prompt. After a Yes, update_eeprom runs first when the device's version from report 7
    ''' is below 12 by Val; for example, a version byte of 9 qualifies.
    ''' </summary>
    Private Sub Button_CHK_Soft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_CHK_Soft.Click

        Dim mbox As String
        Dim ret As DialogResult
        Dim title As String
        Dim chk_update As Integer

        Button_CHK_Soft.Enabled = False ' disable the button when checking
        Label_Soft_Error1.Hide() ' hide error label
        HidDevice.tab_lock = 3 ' prevent main screen from accessing the other tabs
        PictureBox_Soft_Sat.Show() ' show the satellite picture (during checking for updates)
        Label_Soft_checking.Show() ' show the label next to the satellite picture

        HidDevice.ftp_timeout = 0 ' reset the timeout counter
        Timer_Software_Check.Enabled = True ' enable the timer for checking

        FirmwareFtp.ftp_connect() ' try to connect to ftp server

        chk_update = FirmwareFtp.ftp_software_check() ' check to see if there are software files available

        ' As in the grain check, this is a fixed wait of seven ticks that is cut short when the
        ' check returns 2.
        While HidDevice.ftp_timeout < 7 'wait until the file check has been completed before continuing
            If chk_update = 2 Then HidDevice.ftp_timeout = 8     'if there is no connection, then fast forward through timout routine
            Application.DoEvents()
        End While

        Timer_Software_Check.Enabled = False ' disable the timer
        PictureBox_Soft_Sat.Hide() ' hide the satellite picture
        Label_Soft_checking.Hide() ' hide the checking Label

        If chk_update = 2 Then   'error, something went wrong.
            Button_CHK_Soft.Enabled = True
            Label_Soft_Error1.Show()
            HidDevice.tab_lock = 1
            Exit Sub
        End If


        HidDevice.tab_lock = 3 'prevent the user from accessing the other tabs

        GroupBox_CHK_Soft_Updates.Hide() ' hide the check for updates box
        GroupBox_Soft_information.Show() ' show the software information box


        If chk_update = 1 Then 'New Update available

            Label_Soft_update.Text = "New Software is available!"
            Label_Soft_update.Show()

            mbox = "New Software is available do you want to update?"     'display the message
            title = "SOFTWARE UPDATES"
            ret = MessageBox.Show(mbox, title, MessageBoxButtons.YesNo, MessageBoxIcon.Question)

            If ret = DialogResult.Yes Then 'if yes was selected

                GroupBox_Soft_Update.Show()
                GroupBox_Soft_information.Hide()
                If Val(HidDevice.current_software_version) < 12 Then
                    update_eeprom()
                End If
            End If
            If ret = DialogResult.No Then 'no selected
                updates.Startup_Software_Updates()
            End If
        End If
        If chk_update = 0 Then 'No update available

            Label_Soft_update.Text = "No new Software is available!"
            Label_Soft_update.Show()

            mbox = "No new software is available!"     'display the message
            title = "SOFTWARE UPDATES"
            ret = MessageBox.Show(mbox, title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            If ret = DialogResult.OK Then 'ok button pressed
                updates.Startup_Software_Updates()
            End If
        End If
    End Sub

    Private Sub Button_Soft_Ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Soft_Ok.Click
        updates.Startup_Software_Updates()
    End Sub

    ''' <summary>
    ''' Adds a dot to the checking label and raises the counter used by the wait loop in
    ''' Button_CHK_Soft_Click.
    ''' </summary>
    Private Sub Timer_Software_Check_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_Software_Check.Tick
        Label_Soft_checking.Text = Label_Soft_checking.Text + "."
        HidDevice.ftp_timeout = (HidDevice.ftp_timeout + 1)
    End Sub

    Private Sub Button_Soft_Yes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Soft_Yes.Click
        GroupBox_Soft_Update.Show()
        GroupBox_Soft_information.Hide()


    End Sub

    Private Sub Button_Soft_No_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Soft_No.Click
        updates.Startup_Software_Updates()
    End Sub
#End Region

#Region "Software Update process"
    Private Sub Button_SFT_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_SFT_Cancel.Click
        updates.Startup_Software_Updates()
    End Sub

    ''' <summary>
    ''' tab_lock is set to 1 first. Otherwise a still-set 3 would make the tab handler force the
    ''' software tab instead of letting the last line select Connect_tab. The interfaces are
    ''' deregistered before USB_Connect so that it registers them again and looks for the reset
    ''' tester.
    ''' </summary>
    Private Sub Button_SFT_Ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_SFT_Ok.Click
        HidDevice.tab_lock = 1
        updates.Startup_Software_Updates()
        BootloaderClient.ResetDevice()
        Clear_textboxes()
        HidDevice.software_service = False
        USB_Disconnect()
        USB_Connect()
        FirmwareFtp.Delete_Update(HidDevice.software_update_filename)
        TabControl.SelectedTab = Connect_tab
    End Sub
    ''' <summary>
    ''' Drives the software update from the exact text of Label_Soft_Status at each tick. The
    ''' progress bar moves through 1 (load), 2 (program), 3 (updating) and 4 (complete). A timeout
    ''' or failure resets it to 0 and stops the timer. LoadFile and ProgramDevice are called on
    ''' every tick that still finds their status text.
    ''' </summary>
    Private Sub Timer_update_timeout_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_update_timeout.Tick
        Dim status As String
        status = Label_Soft_Status.Text
        If status = "Device is ready!" Then
            BootloaderClient.LoadFile(HidDevice.software_update_filename)
            ProgressBar_Soft_update.Value = 1
        End If

        If status = "Software update loaded successfully!" Then
            Label_Soft_inst1.Show()
            Label_Soft_inst2.Show()
            Label_Soft_inst3.Show()
            Label_Soft_inst1.Text = "Once the software update is complete click ""Ok"" and the tester" & vbCrLf & "will be turned off."
            Label_Soft_inst2.Text = "You will then be returned to the ""Connection"" tab simply turn the" & vbCrLf & "tester back on to be reconnected"
            Label_Soft_inst3.Text = "During the update do not power off or remove the USB cable!"
            ProgressBar_Soft_update.Value = 2
            BootloaderClient.ProgramDevice()
        End If

        If status = "Updating software!" Then
            ProgressBar_Soft_update.Value = 3
        End If

        If status = "Software update complete!" Then
            ProgressBar_Soft_update.Value = 4
            Button_SFT_Retry.Hide()
            Button_SFT_Cancel.Hide()
            Button_SFT_Update.Hide()
            Button_SFT_Ok.Show()
        End If

        ' update_timeout is zeroed on each Update or Retry press and raised only after these
        ' checks. So the first tick sees 0, and the seventh tick (seeing 6) is the first one that
        ' can time out.
        If status = "Waiting for device!" And HidDevice.update_timeout > 5 Then
            Label_Soft_inst1.Show()
            Label_Soft_inst2.Show()
            Label_Soft_inst3.Hide()
            Button_SFT_Ok.Show()
            Button_SFT_Update.Hide()
            Button_SFT_Cancel.Hide()
            Button_SFT_Retry.Hide()
            Label_Soft_inst1.Text = "There was a problem updating the software. Make sure next time" & vbCrLf & "you hold down the the ""ENTER"" button before clicking ""Update""."
            Label_Soft_inst2.Text = "Click ""Ok"" to be returned to the ""Connect"" tab. Reconnect the" & vbCrLf & "tester and try the software update again."
            ProgressBar_Soft_update.Value = 0
            Timer_update_timeout.Enabled = False
        End If

        ' Both spellings of the failure text lead to the Retry screen.
        If status = "Software updating failed!" Or status = "Software update failed!" Then
            Label_Soft_inst1.Show()
            Label_Soft_inst2.Show()
            Label_Soft_inst3.Hide()
            Button_SFT_Ok.Hide()
            Button_SFT_Cancel.Hide()
            Button_SFT_Update.Hide()
            Button_SFT_Retry.Show()
            Label_Soft_inst1.Text = "There was a problem updating the software!"
            Label_Soft_inst2.Text = "Click ""Retry"" to try and update the software again."
            ProgressBar_Soft_update.Value = 0
            Timer_update_timeout.Enabled = False
        End If

        ' The counter still rises on the tick that stops the timer, which has no effect because
        ' the counter is zeroed again before the next run.
        HidDevice.update_timeout = HidDevice.update_timeout + 1
    End Sub

#End Region

#Region "Textbox Click and clears"
    ''' <summary>
    ''' Clicking or double-clicking either name box clears the personalization status message.
    ''' </summary>
    Private Sub TextBox_Last_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox_Last.Click
        Label_personal_status.Text = ""
    End Sub

    Private Sub TextBox_Last_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox_Last.DoubleClick
        Label_personal_status.Text = ""
    End Sub

    Private Sub TextBox_First_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox_First.Click
        Label_personal_status.Text = ""
    End Sub

    Private Sub TextBox_First_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox_First.DoubleClick
        Label_personal_status.Text = ""
    End Sub

    ''' <summary>
    ''' Only the boxes are emptied; nothing is sent to the device until Button_Name is pressed.
    ''' </summary>
    Private Sub Button_name_clear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_name_clear.Click
        TextBox_Last.Clear()
        TextBox_First.Clear()
    End Sub
#End Region

#Region "Software button re-try click"
    ''' <summary>
    ''' Puts the status back to "Device is ready!" so the next tick calls LoadFile again and the
    ''' update starts over from step 1. The timer is restarted here because the failure branch
    ''' stopped it.
    ''' </summary>
    Private Sub Button_Soft_Retry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_SFT_Retry.Click
        Label_Soft_Status.Text = "Device is ready!"
        HidDevice.update_timeout = 0
        Timer_update_timeout.Enabled = True
    End Sub
#End Region

End Class
