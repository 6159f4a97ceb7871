' Handles the grains-save button and the customer-service tab. Saving enabled grains reloads the
' tester's info and grain lists, then keeps the busy indicator up until a tick counter reaches
' six, while the service controls pass straight to the service module.
Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "GRAINS AND CUSTOM"

    Private Sub Button_Save_Grains_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Save_Grains.Click
        Dim title, msg As String
        ' Val of the version string gates the feature; a version below 12, or text Val reads as 0,
        ' only gets the update message.
        If Val(current_software_version) >= 12 Then
            ' The counter is zeroed and the timer started before the reloads, so ticks that arrive
            ' while they run count toward the wait below.
            working_timeout = 0
            Timer_working.Enabled = True
            PictureBox_gears.Show()
            Label_working.Show()
            Dim success As Boolean
            success = save_enabled_grains()
            DataGridView_Grain.Rows.Clear()
            get_info()
            get_grains()
            load_grain_order()
            load_enabled_grains()
            ' Pumps events so Timer_working_Tick can raise the counter; the loop ends once six
            ' ticks have passed since the timer started.
            While working_timeout < 6
                Application.DoEvents()
            End While
            Timer_working.Enabled = False
            PictureBox_gears.Hide()
            Label_working.Hide()
            ' A failed save shows no message, though the grid has still been reloaded.
            If success Then
                msg = "Your changes have been saved!"
                title = "GRAINS ENABLED"
                MessageBox.Show(msg, title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Else
            msg = "In order to use this feature you must update your tester to the latest software version!"
            title = "Feature not available!"
            MessageBox.Show(msg, title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Counts ticks for the wait loop in Button_Save_Grains_Click.
    ''' </summary>
    Private Sub Timer_working_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_working.Tick
        working_timeout = working_timeout + 1
    End Sub

#End Region

#Region "Customer Service Tab"

    Private Sub Button_SRV_Connect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_SRV_Connect.Click
        service.service_connect()
    End Sub

    Private Sub Timer_Diag_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_Diag.Tick
        service.send_diag_data()
    End Sub

#End Region

End Class
