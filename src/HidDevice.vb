''' <summary>
''' Wraps the AHid library with one function per call and holds the state that the form and the
''' grain, update and service code share. AHid_Register fills IntfRec and IntfTrans by reference;
''' reads then use IntfRec and writes use IntfTrans. Requests fill BufferOut, and Dlg_OnDataReceived
''' copies each reply into BufferIn and sets the flags and counters that the waiting loops poll.
''' </summary>
Module HidDevice

#Region "AHid library"
    ' Each function calls the AHid library's function of the same name.
    Public Function AHid_Init(ByVal parent As IntPtr) As Integer
        Return Global.AHid.AHid_Init(parent)
    End Function
    Public Function AHid_Register(ByRef handle As Integer, ByVal vid As Integer, ByVal pid As Integer, ByVal mi As Integer, ByVal id As Integer, ByVal size As Integer, ByVal type As Integer) As Integer
        Return Global.AHid.AHid_Register(handle, vid, pid, mi, id, size, type)
    End Function
    Public Function AHid_Find(ByVal handle As Integer) As Integer
        Return Global.AHid.AHid_Find(handle)
    End Function
    Public Function AHid_Read(ByVal handle As Integer, ByVal buffer() As Byte, ByVal count As UInteger, ByRef read As UInteger) As Integer
        Return Global.AHid.AHid_Read(handle, buffer, count, read)
    End Function
    Public Function AHid_Write(ByVal handle As Integer, ByVal buffer() As Byte, ByVal count As UInteger, ByRef written As UInteger) As Integer
        Return Global.AHid.AHid_Write(handle, buffer, count, written)
    End Function
    Public Function AHid_Attached(ByVal handle As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Return Global.AHid.AHid_Attached(handle, wParam, lParam)
    End Function
    Public Function AHid_Deregister(ByVal handle As Integer) As Integer
        Return Global.AHid.AHid_Deregister(handle)
    End Function
#End Region

#Region "Device state"
    ''' <summary>
    ''' Set by AHid_Register in USB_Connect; both interfaces must be found before Connected turns
    ''' True.
    ''' </summary>
    Public IntfRec As Integer
    Public IntfTrans As Integer

    ' The tester's USB ids, running and in its bootloader.
    Public Const Vid As Integer = &H4D8
    Public Const Pid As Integer = &HF2F0
    Public Const Bootloader_VID As Integer = &H4D8
    Public Const Bootloader_PID As Integer = &HF2F1

    ' 36-byte reports; byte 35 is the report number.
    Public BufferIn(35) As Byte
    Public BufferOut(35) As Byte
    Public EEBuffer() As Byte

    Public Connected As Boolean
    Public update_ready As Boolean
    Public completed As Boolean
    ''' <summary>
    ''' Set only by report 2; load_grain_order clears it before asking and waits on it.
    ''' </summary>
    Public exteedata_received As Boolean
    Public grain_service As Boolean
    Public software_service As Boolean

    Public tab_lock As Integer
    ''' <summary>
    ''' 0 while a report 1 write waits, 1 when all 36 echoed bytes match BufferOut, and 2 on any
    ''' mismatch.
    ''' </summary>
    Public buffercheck As Integer
    ''' <summary>
    ''' Slot number for the next grain report; it advances even for slots that are not listed.
    ''' </summary>
    Public grain_ctr As Integer
    Public grains_total As Integer
    Public grains_max As Integer
    Public language As Integer
    ''' <summary>
    ''' Tick counts raised by their timers and reset to 0 before each wait loop.
    ''' </summary>
    Public ftp_timeout As Integer
    Public update_timeout As Integer
    Public working_timeout As Integer
    ' How long a request waits for the tester's reply before it gives up.
    Public Const REPLY_TIMEOUT_SECONDS As Integer = 3

    Public serialnumber As Integer
    Public month As Byte
    Public day As Byte
    Public year As Byte

    ''' <summary>
    ''' Models hold high byte * 256 + low byte as text, such as "300", while the versions hold only
    ''' the version byte, such as "5".
    ''' </summary>
    Public current_grain_model As String
    Public current_grain_version As String
    Public current_software_model As String
    Public current_software_version As String

    Public service_host As String = "localhost"
    ' The update checks download to these files.
    Public grain_update_filename As String = IO.Path.Combine(IO.Path.GetTempPath(), "MTPROPLUS_grain_update.grn")
    Public software_update_filename As String = IO.Path.Combine(IO.Path.GetTempPath(), "MTPROPLUS_software_update.hex")
#End Region

End Module
