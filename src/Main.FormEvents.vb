' Sets up and tears down the form's network clients and USB link, and routes window messages. On
' load it disables the buttons, clears the fields, resets the HID flags, initializes both clients,
' creates the bootloader client and connects over USB. On close it disconnects and then
' uninitializes both clients.
Imports System.Runtime.InteropServices

Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "Form_load"
    Private Sub Main_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        FirmwareFtp.ftpClient.Disconnect()
        FirmwareFtp.ftpClient.Uninitialize()
        service.sockClient.Disconnect()
        service.sockClient.Uninitialize()
    End Sub

    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load


        Buttons_Status(False)

        Clear_textboxes()


        HidDevice.tab_lock = 1
        HidDevice.update_ready = False

        ' The clients are initialized before USB_Connect runs, so connection code can already use
        ' them.
        FirmwareFtp.ftpClient.Initialize("YOUR_SOCKETTOOLS_LICENSE_KEY")
        service.sockClient.Initialize("YOUR_SOCKETTOOLS_LICENSE_KEY")
        BootloaderClient = New HIDBootLib.Class1

        USB_Connect()

    End Sub
#End Region

    Protected Overrides Sub WndProc(ByRef m As Message)
        Const WM_CREATE As Integer = &H1
        Const WM_DEVICECHANGE As Integer = &H219
        Const WM_USER As Integer = &H400
        Const WM_CLOSE As Integer = &H10
        Const WM_DEVICEEVENT_DATARX As Integer = &H465
        ' WM_USER + 10 is &H40A.
        Const MY_MSG_NT As Integer = WM_USER + 10 'my custom message

        If m.Msg = WM_CREATE Then
            Call Dlg_OnCreate(m)
        End If

        If m.Msg = WM_DEVICECHANGE Then
            Call Dlg_OnDeviceChange(m)
        End If

        If m.Msg = WM_DEVICEEVENT_DATARX Then
            Call Dlg_OnDataReceived(m)
        End If

        If m.Msg = WM_CLOSE Then
            BootloaderClient.Close()
        End If

        If m.Msg = MY_MSG_NT Then
            ' LParam is read as a pointer to a native string.
            Dim answer As String = Marshal.PtrToStringAuto(m.LParam)

            ' This exact text leaves the status label unchanged.
            If answer = "Device disconnected!" Then
            Else
                Label_Soft_Status.Text = answer
            End If
        End If

        ' Every message, including WM_CLOSE, still reaches the base handler.
        MyBase.WndProc(m)
    End Sub
End Class
