Module grain

#Region "ENABLED GRAINS"
    ' The tester keeps its enabled grains as a list at this EEPROM address: the slot numbers in
    ' its menu order, 0 ending the list.
    Const GRAIN_ORDER_ADDRESS As Integer = 64
    Const GRAIN_ORDER_LENGTH As Byte = 32

    Dim grain_order(GRAIN_ORDER_LENGTH - 1) As Byte

    ''' <summary>
    ''' Reads the enabled-grain list with report 2; the reply sets exteedata_received.
    ''' </summary>
    Sub load_grain_order()
        Dim addresshigh, addresslow As Byte
        Dim BytesWritten As UInt32
        disable_diag()
        exteedata_received = False
        address_convert(GRAIN_ORDER_ADDRESS, addresshigh, addresslow)
        BufferOut(35) = 2
        BufferOut(34) = addresshigh
        BufferOut(33) = addresslow
        BufferOut(32) = GRAIN_ORDER_LENGTH
        Dim sent As Boolean = (0 <> AHid_Write(IntfTrans, BufferOut, 36, BytesWritten))
        Dim until As Date = Date.Now.AddSeconds(REPLY_TIMEOUT_SECONDS)
        Do While exteedata_received = False And sent And Date.Now < until
            Application.DoEvents()
        Loop
        Array.Copy(BufferIn, grain_order, GRAIN_ORDER_LENGTH)
        enable_diag()
    End Sub

    ''' <summary>
    ''' Ticks ENABLED on each grid row whose NUMBER is in the list read by load_grain_order.
    ''' </summary>
    Sub load_enabled_grains()
        Dim enabled As New List(Of Byte)
        For Each slot As Byte In grain_order
            If slot = 0 Then Exit For
            enabled.Add(slot)
        Next
        For Each row As DataGridViewRow In Main.DataGridView_Grain.Rows
            row.Cells(0).Value = enabled.Contains(CByte(row.Cells(1).Value))
        Next
    End Sub

    ''' <summary>
    ''' Writes the NUMBERs of the ticked rows, in grid order, as the tester's new list with report
    ''' 1. True only when the tester echoed the write correctly.
    ''' </summary>
    Function save_enabled_grains() As Boolean
        Dim addresshigh, addresslow As Byte
        Dim BytesWritten As UInt32
        Dim x As Integer = 0
        Main.DataGridView_Grain.EndEdit()
        disable_diag()
        Array.Clear(BufferOut, 0, GRAIN_ORDER_LENGTH)
        For Each row As DataGridViewRow In Main.DataGridView_Grain.Rows
            If row.Cells(0).Value IsNot Nothing AndAlso CBool(row.Cells(0).Value) AndAlso x < GRAIN_ORDER_LENGTH Then
                BufferOut(x) = CByte(row.Cells(1).Value)
                x = x + 1
            End If
        Next
        address_convert(GRAIN_ORDER_ADDRESS, addresshigh, addresslow)
        BufferOut(35) = 1
        BufferOut(34) = addresshigh
        BufferOut(33) = addresslow
        BufferOut(32) = GRAIN_ORDER_LENGTH
        buffercheck = 0
        Dim sent As Boolean = (0 <> AHid_Write(IntfTrans, BufferOut, 36, BytesWritten))
        Dim until As Date = Date.Now.AddSeconds(REPLY_TIMEOUT_SECONDS)
        Do While buffercheck = 0 And sent And Date.Now < until
            Application.DoEvents()
        Loop
        enable_diag()
        Return buffercheck = 1
    End Function

    ''' <summary>
    ''' Software below 12 keeps no enabled-grain list and the newer software needs one, so every
    ''' grain is ticked and saved before the software update.
    ''' </summary>
    Sub update_eeprom()
        For Each row As DataGridViewRow In Main.DataGridView_Grain.Rows
            row.Cells(0).Value = True
        Next
        save_enabled_grains()
    End Sub
#End Region

End Module
