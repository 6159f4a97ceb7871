' Connects to a customer-service host over a non-blocking SocketWrench socket and then streams a
' diagnostic snapshot built from the main form's fields. service_connect takes the port from the
' form and, only when Connect succeeds, enables Timer_Diag, whose ticks call send_diag_data to
' pack values into fixed byte positions and write 50 bytes. Replies reach the OnRead handler,
' which sets grain_service or software_service from a status byte. The connect and disconnect
' handlers report status, and disconnect also resets the socket.
Imports SocketTools
Module service

    ''' <summary>
    ''' WithEvents wires this socket's OnConnect, OnDisconnect and OnRead events to the handlers at
    ''' the end of the module.
    ''' </summary>
    Public WithEvents sockClient As New SocketWrench

    Sub service_connect()
        sockClient.Reset()
        sockClient.Blocking = False
        sockClient.Secure = False
        ' Val reads an empty or non-numeric box as 0, which fails the check below, so no
        ' connection is tried until a port of 1 or more is entered.
        Dim service_port As Integer = Val(Main.TextBox_SRV_number.Text)
        If service_port < 1 Then
            MessageBox.Show("To use this feature you must first contact customer service please refer to your user manual.", "CONTACT CUSTOMER SERVICE", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Const timeout As Integer = 30

        ' Connect to the Service Host specified

        If Not sockClient.Connect(HidDevice.service_host, service_port, timeout) Then
            MsgBox(sockClient.LastErrorString, MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' The diagnostic timer starts only after a successful Connect; send_diag_data still checks
        ' IsConnected before each write.
        Main.Timer_Diag.Enabled = True

    End Sub
    ''' <summary>
    ''' Two-byte fields go through address_convert, and one-byte offsets and versions go through
    ''' CByte, which raises an OverflowException for any value outside 0 to 255. The 16-bit fields
    ''' at 0 to 9 store the low byte first, while those from 18 to 32 store the high byte first.
    ''' </summary>
    Sub send_diag_data()
        Dim addresshigh As Byte
        Dim addresslow As Byte
        
        '---parses temp ref ---
        Const celsius = "C"
        Dim text As String
        Dim celltemp As String

        ' A local 51-byte array, separate from the shared buffer the HID routines use; only
        ' indices 0 to 36 are filled and the rest stay 0.
        Dim BufferOut(50) As Byte

        Dim value As Long


        text = Main.TextBox_Cell.Text
        value = Val(text)
        address_convert(value, addresshigh, addresslow)
        BufferOut(3) = addresshigh
        BufferOut(2) = addresslow


        '---sends cell temp offset ---
        text = Main.TextBox_Celladj.Text
        value = Val(text)
        BufferOut(16) = CByte(value)

        '---sends cell temp ref---
        text = Main.TextBox_Cellref.Text
        value = Val(text)
        address_convert(value, addresshigh, addresslow)
        BufferOut(5) = addresshigh
        BufferOut(4) = addresslow

        '---sends cell temp (TEMP) ---
        text = Main.TextBox_celltemp.Text
        celltemp = Replace(text, celsius, "")
        ' The C suffix is stripped and the reading scaled by ten, so "23.5C" becomes 235, which
        ' address_convert splits into high 0 and low 235.
        value = Val(celltemp) * 10
        address_convert(value, addresshigh, addresslow)
        BufferOut(1) = addresshigh
        BufferOut(0) = addresslow

        '---sends System Battery value---
        text = Main.TextBox_sysbat.Text
        value = Val(text)
        address_convert(value, addresshigh, addresslow)
        BufferOut(9) = addresshigh
        BufferOut(8) = addresslow

        '---sends Backup battery voltage---
        text = Main.TextBox_backbat.Text
        value = Val(text)
        address_convert(value, addresshigh, addresslow)
        BufferOut(7) = addresshigh
        BufferOut(6) = addresslow

        '---sends high range offset---
        text = Main.TextBox_High_Offset.Text
        value = Val(text)
        BufferOut(17) = CByte(value)

        '---sends high range reference---
        text = Main.TextBox_High_Ref.Text
        value = Val(text)
        address_convert(value, addresshigh, addresslow)
        BufferOut(18) = addresshigh
        BufferOut(19) = addresslow

        '---sends open module offset---
        text = Main.TextBox_Open_Offset.Text
        value = Val(text)
        BufferOut(20) = CByte(value)

        '---sends open module reference---
        text = Main.TextBox_Open_Ref.Text
        value = Val(text)
        address_convert(value, addresshigh, addresslow)
        BufferOut(21) = addresshigh
        BufferOut(22) = addresslow

        '---sends temperature reference ---
        text = Main.TextBox_Temp_Ref.Text
        value = Val(text)
        address_convert(value, addresshigh, addresslow)
        BufferOut(23) = addresshigh
        BufferOut(24) = addresslow

        '---sends current grain model---
        value = Val(current_grain_model)
        address_convert(value, addresshigh, addresslow)
        BufferOut(25) = addresshigh
        BufferOut(26) = addresslow

        '---sends current grain version---
        value = Val(current_grain_version)
        BufferOut(27) = CByte(value)

        '---sends current software model---
        value = Val(current_software_model)
        address_convert(value, addresshigh, addresslow)
        BufferOut(28) = addresshigh
        BufferOut(29) = addresslow

        '---sends current software version---
        value = Val(current_software_version)
        BufferOut(30) = CByte(value)

        '---sends serial number---
        value = serialnumber
        address_convert(value, addresshigh, addresslow)
        BufferOut(31) = addresshigh
        BufferOut(32) = addresslow

        '---sends day month and year---
        BufferOut(33) = HidDevice.day
        BufferOut(34) = HidDevice.month
        BufferOut(35) = HidDevice.year

        '---sends "left",   "right",   up",   "down",  "ON" and "center" buttons---
        If Main.PictureBox_Left.Visible = True Then
            BufferOut(10) = 1
        Else
            BufferOut(10) = 0
        End If
        If Main.PictureBox_Right.Visible = True Then
            BufferOut(11) = 1
        Else
            BufferOut(11) = 0
        End If
        If Main.PictureBox_Down.Visible = True Then
            BufferOut(12) = 1
        Else
            BufferOut(12) = 0
        End If
        If Main.PictureBox_Up.Visible = True Then
            BufferOut(13) = 1
        Else
            BufferOut(13) = 0
        End If
        If Main.PictureBox_On.Visible = True Then
            BufferOut(14) = 1
        Else
            BufferOut(14) = 0
        End If
        If Main.PictureBox_Center.Visible = True Then
            BufferOut(15) = 1
        Else
            BufferOut(15) = 0
        End If


        '---sends page code---
        BufferOut(36) = &HF

        If sockClient.IsConnected Then
            ' Only the first 50 bytes are written, so byte 50 of the array is never sent.
            sockClient.Write(BufferOut, 50)
        End If

    End Sub
    Private Sub sockClient_OnConnect(ByVal sender As Object, ByVal e As System.EventArgs) Handles sockClient.OnConnect
        MessageBox.Show("Connected to Customer Service", "CONNECTION STATUS", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub
    Private Sub sockClient_OnDisconnect(ByVal sender As Object, ByVal e As System.EventArgs) Handles sockClient.OnDisconnect
        ' This handler does not stop Timer_Diag; while IsConnected is false, send_diag_data skips
        ' the write.
        sockClient.Reset()
        MessageBox.Show("Disconnected from Customer Service", "CONNECTION STATUS", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub
    Private Sub sockClient_OnRead(ByVal sender As Object, ByVal e As System.EventArgs) Handles sockClient.OnRead
        Dim BytesRead As Integer
        Dim BufferIn(50) As Byte
        ' A read returning 0 or less leaves both service flags unchanged.
        BytesRead = sockClient.Read(BufferIn, 50)
        If BytesRead > 0 Then
            ' Status 1 sets grain_service and 2 sets software_service; any other value changes
            ' nothing, and neither flag is cleared here.
            Select Case BufferIn(36)
                '---status code return from customer service---
                Case 1
                    grain_service = True
                Case 2
                    software_service = True
            End Select
        End If
    End Sub

End Module
