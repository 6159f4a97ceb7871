''' <summary>
''' Resets the grain-update and software-update panels to their starting layout, and sends a grain
''' image file to the tester over HID in addressed chunks. Write_to_EEprom pauses diagnostics, sends
''' the file 32 bytes at a time with a command byte, a two-byte address and a count, and waits on
''' buffercheck after each chunk, stopping at the first failure. It resumes diagnostics on both
''' exits. address_convert splits a number into the high and low bytes used for addresses and
''' two-byte fields throughout.
''' </summary>
Module updates

#Region "GRAIN UPDATES FUNCTIONS"
    Sub Startup_Grain_Updates()
        tab_lock = 1

        Main.Button_Grain.Enabled = True
        Main.GroupBox_Chk_GRN_Updates.Show()
        Main.PictureBox_Sat.Hide()
        Main.Label_Grain_Checking.Hide()
        ' The label is hidden but its text is reset, so the next check starts from "Checking".
        Main.Label_Grain_Checking.Text = "Checking"
        Main.Label_Grain_Error1.Hide()
        Main.GroupBox_Grain_information.Hide()
        Main.Label_Grain_Update.Hide()
        Main.Button_Grain_Yes.Hide()
        Main.Button_Grain_No.Hide()
        Main.Button_Grain_Ok.Hide()
        Main.GroupBox_Grain_Warning.Hide()
        Main.GroupBox_Grain_Update.Hide()

        Main.Button_grain_update_ok.Hide()
        Main.Label_grain_update_msg.Hide()
    End Sub
#End Region

#Region "SOFTWARE UPDATES FUNCTIONS"
    Sub Startup_Software_Updates()
        tab_lock = 1

        Main.Button_CHK_Soft.Enabled = True
        Main.GroupBox_CHK_Soft_Updates.Show()
        Main.PictureBox_Soft_Sat.Hide()
        Main.Label_Soft_checking.Hide()
        Main.Label_Soft_checking.Text = "Checking"
        Main.Label_Soft_Error1.Hide()
        Main.GroupBox_Soft_information.Hide()
        Main.Label_Soft_update.Hide()
        Main.Button_Soft_Yes.Hide()
        Main.Button_Soft_No.Hide()
        Main.Button_Soft_Ok.Hide()
        Main.GroupBox_Soft_Update.Hide()
        ' Only Update and Cancel start visible; Ok and Retry stay hidden and the progress bar
        ' restarts at 0.
        Main.Button_SFT_Update.Show()
        Main.Button_SFT_Cancel.Show()
        Main.Button_SFT_Ok.Hide()
        Main.Button_SFT_Retry.Hide()
        Main.ProgressBar_Soft_update.Value = 0
        Main.Label_Soft_inst1.Show()
        Main.Label_Soft_inst2.Hide()
        Main.Label_Soft_inst1.Text = "Press and hold down the ""ENTER"" button on the tester then" & vbCrLf & _
        "click ""Update"". Once the update starts the ""ENTER"" button" & vbCrLf & _
        "can be released."
        Main.Label_Soft_inst3.Hide()
        Main.Label_Soft_Status.Text = ""

    End Sub
#End Region

#Region "UPDATE EE PROM FUNCTIONS"



    Sub Write_to_EEprom()
        Dim i As Long
        Dim x As Byte
        Dim addresshigh, addresslow As Byte
        Dim BytesWritten As UInt32
        disable_diag()
        ' A missing file shows the same failure message as a failed chunk and re-enables
        ' diagnostics before leaving.
        If My.Computer.FileSystem.FileExists(grain_update_filename) = False Then
            Main.Label_grain_Status.Text = "Update failed!"
            Main.Label_Grain_update_options.Hide()
            Main.Label_grain_update_msg.Text = " Update failed click ""Update"" to try again."
            Main.Label_grain_update_msg.Show()
            Main.Button_grain_update_ok.Show()
            Main.Button_Grain_update_cancel.Hide()
            Main.Button_grain_update.Hide()
            enable_diag()
            Exit Sub
        Else
            EEBuffer = My.Computer.FileSystem.ReadAllBytes(grain_update_filename)
        End If

        '----starts writing eeprom to tester----
        i = 0
        ' Addresses run from 0 to 65534, so 65535 bytes go out in 2047 chunks of 32 and a last
        ' chunk of 31. The file must hold at least that many bytes, or reading EEBuffer(i) runs
        ' past its end.
        Do While i < 65535
            address_convert(i, addresshigh, addresslow) 'convert address to address high and low
            ' Bytes 34 and 33 hold the chunk's start address; at i = 32, Hex gives "0020", so 0
            ' and 32 are sent.
            BufferOut(35) = 1
            BufferOut(34) = addresshigh
            BufferOut(33) = addresslow
            x = 0
            Do While x < 32 And i < 65535
                BufferOut(x) = EEBuffer(i)
                x = x + 1
                i = i + 1
            Loop
            ' Cleared before each send; the wait below ends when buffercheck becomes nonzero, and 2
            ' marks the chunk as failed: a mismatched echo, a failed write or no echo within
            ' REPLY_TIMEOUT_SECONDS.
            buffercheck = 0
            ' Byte 32 carries the count just copied: 32 for every chunk but the last.
            BufferOut(32) = x
            Dim retVal As Boolean
            retVal = (0 <> AHid_Write(IntfTrans, BufferOut, 36, BytesWritten))
            If Not retVal Then buffercheck = 2
            Main.ProgressBar_Grain_Update.Value = CInt(i)
            Dim until As Date = Date.Now.AddSeconds(REPLY_TIMEOUT_SECONDS)
            Do While buffercheck = 0
                Application.DoEvents()
                If Date.Now > until Then buffercheck = 2
            Loop
            If buffercheck = 2 Then
                Main.Label_grain_Status.Text = "Update failed!"
                Main.Label_Grain_update_options.Hide()
                Main.Label_grain_update_msg.Text = " Update failed click ""Update"" to try again."
                Main.Label_grain_update_msg.Show()
                Main.Button_grain_update_ok.Show()
                Main.Button_Grain_update_cancel.Hide()
                Main.Button_grain_update.Hide()
                ' Setting i to 65535 ends the outer loop after the first failed chunk.
                i = 65535
            End If
        Loop
        ' buffercheck still holds the last chunk's result, so only a run with no failed chunk
        ' reaches the success message.
        If buffercheck <> 2 Then
            Main.Label_grain_Status.Text = "Update complete!"
            Main.Label_Grain_update_options.Hide()
            Main.Label_grain_update_msg.Text = " Update complete click ""Ok"" to exit."
            Main.Label_grain_update_msg.Show()
            Main.Button_grain_update_ok.Show()
            Main.Button_Grain_update_cancel.Hide()
            Main.Button_grain_update.Hide()
        End If
        enable_diag()
    End Sub
#End Region

    ''' <summary>
    ''' Pads Hex(number) to four digits, then reads the first two as the high byte and the last two
    ''' as the low byte. For example, 300 gives "12C", padded to "012C", so high is 1 and low is 44;
    ''' 0 gives two zero bytes. It returns True on every path.
    ''' </summary>
    Function address_convert(ByVal number As Long, ByRef addresshigh As Byte, ByRef addresslow As Byte) As Boolean
        Dim hex_digits As String

        hex_digits = Hex(number)
        If Len(hex_digits) = 1 Then
            hex_digits = "000" & hex_digits
        End If
        If Len(hex_digits) = 2 Then
            hex_digits = "00" & hex_digits
        End If
        If Len(hex_digits) = 3 Then
            hex_digits = "0" & hex_digits
        End If

        addresshigh = CByte(Val("&h" & Mid(hex_digits, 1, 2)))
        addresslow = CByte(Val("&h" & Mid(hex_digits, 3, 2)))

        address_convert = True
    End Function
End Module
