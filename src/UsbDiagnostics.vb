''' <summary>
''' Sends short command packets to the tester over HID through the shared BufferOut, with the
''' command code in byte 35. Each get_ routine pauses diagnostics, sends its request, waits on the
''' completed flag, then resumes diagnostics. buffer_check compares the first 36 bytes received and
''' sent.
''' </summary>
Module UsbDiagnostics

#Region "USB DIAG FUNCTIONS"
    Sub enable_diag()
        BufferOut(35) = 8
        ' Under command 8, byte 32 set to 0 turns diagnostics on and 1 turns them off.
        BufferOut(32) = 0

        Dim BytesWritten As UInt32
        AHid_Write(IntfTrans, BufferOut, 36, BytesWritten)

    End Sub
    Sub disable_diag()


        BufferOut(35) = 8
        BufferOut(32) = 1

        Dim BytesWritten As UInt32
        AHid_Write(IntfTrans, BufferOut, 36, BytesWritten)

    End Sub


    Sub get_name()
        disable_diag()
        ' Cleared before the request and waited on until the reply sets it; a failed write ends the
        ' wait at once and a missing reply after REPLY_TIMEOUT_SECONDS.
        completed = False
        ' Only byte 35 changes, so every other byte, including byte 32 left at 1 by disable_diag,
        ' goes out with the request unchanged.
        BufferOut(35) = &H4
        Dim BytesWritten As UInt32
        Dim retVal As Boolean
        retVal = (0 <> AHid_Write(IntfTrans, BufferOut, 36, BytesWritten))
        Dim until As Date = Date.Now.AddSeconds(REPLY_TIMEOUT_SECONDS)
        Do While completed = False And retVal And Date.Now < until
            Application.DoEvents()
        Loop
        enable_diag()
    End Sub
    Sub get_info()
        disable_diag()
        completed = False
        BufferOut(35) = &H7
        Dim BytesWritten As UInt32
        Dim retVal As Boolean
        retVal = (0 <> AHid_Write(IntfTrans, BufferOut, 36, BytesWritten))
        Dim until As Date = Date.Now.AddSeconds(REPLY_TIMEOUT_SECONDS)
        Do While completed = False And retVal And Date.Now < until
            Application.DoEvents()
        Loop
        enable_diag()
    End Sub
    Sub get_grains()
        disable_diag()
        completed = False
        ' grain_ctr restarts at 1 before the request, and the grid is sorted by its third column
        ' once the wait ends, reply or not.
        grain_ctr = 1
        BufferOut(35) = 3
        Dim BytesWritten As UInt32
        Dim retVal As Boolean
        retVal = (0 <> AHid_Write(IntfTrans, BufferOut, 36, BytesWritten))
        Dim until As Date = Date.Now.AddSeconds(REPLY_TIMEOUT_SECONDS)
        Do While completed = False And retVal And Date.Now < until
            Application.DoEvents()
        Loop
        Main.DataGridView_Grain.Sort(Main.DataGridView_Grain.Columns(2), System.ComponentModel.ListSortDirection.Ascending)
        enable_diag()

    End Sub
    Function buffer_check() As Boolean
        Dim x As Integer
        x = 0
        Do While x <= 35
            ' Returns False at the first differing position among the 36 that each HID write
            ' sends.
            If BufferIn(x) = BufferOut(x) Then
                x = x + 1
            Else
                Return False
            End If
        Loop
        Return True
    End Function
#End Region

End Module
