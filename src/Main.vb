' Declares the Main window as a Windows Forms form. It holds one Friend WithEvents field for each
' control, timer and grid column the form uses, plus one public field for a HIDBootLib.Class1
' instance. Because each control field is WithEvents, any method whose Handles clause names it is
' attached to whatever object the field currently holds, and follows it when the field is
' reassigned. The DesignerGenerated attribute marks these declarations as kept by the Windows
' Forms designer, which rewrites them when the layout changes, so hand edits here can be lost.
' Because the class is Partial, these declarations merge with every other Partial declaration of
' Main into one form type that shares the same fields.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Every field from here down is Friend, so code anywhere in the same assembly can read or
    ''' replace it. None has an initializer, so each holds Nothing until something assigns a
    ''' control, and reading a property through one before then throws NullReferenceException.
    ''' WithEvents makes Visual Basic wrap the field in a property whose setter detaches each
    ''' Handles-bound handler from the old object and attaches it to the new one. Assigning a fresh
    ''' control therefore keeps its handlers, while assigning Nothing silently unhooks them.
    ''' </summary>
    Friend WithEvents TextBox_Cell As System.Windows.Forms.TextBox
    Friend WithEvents PictureBox_Overlay As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_Center As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' A GroupBox is a container, and the controls placed in it are shown, hidden, enabled and
    ''' disabled along with it. Setting Visible or Enabled on the box therefore affects every child
    ''' at once without changing each child's own property value.
    ''' </summary>
    Friend WithEvents GroupBox_Chk_GRN_Updates As System.Windows.Forms.GroupBox
    Friend WithEvents Button_SFT_Update As System.Windows.Forms.Button
    Friend WithEvents Button_Grain As System.Windows.Forms.Button

    Friend WithEvents GroupBox_Diag As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    ''' <summary>
    ''' DataGridView cell values are typed as Object, and a cell that was never set holds Nothing,
    ''' so arithmetic on grid contents has to convert and check each value. A row or column index of
    ''' -1 in cell events stands for the header row or header column, not a data cell.
    ''' </summary>
    Friend WithEvents DataGridView_Grain As System.Windows.Forms.DataGridView
    Friend WithEvents TextBox_First As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_Last As System.Windows.Forms.TextBox
    Friend WithEvents Button_Name As System.Windows.Forms.Button
    Friend WithEvents GroupBox_Property As System.Windows.Forms.GroupBox
    Friend WithEvents TextBox_Grain_Current As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_Software_Current As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TextBox_Serial As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents TextBox_backbat As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_sysbat As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_celltemp As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_Cellref As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents TextBox_Celladj As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents TextBox_Date As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_High_Offset As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_Open_Ref As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_Open_Offset As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_Temp_Ref As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_High_Ref As System.Windows.Forms.TextBox
    Friend WithEvents PictureBox_Right As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_Left As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_Up As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_Down As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_On As System.Windows.Forms.PictureBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    ''' <summary>
    ''' Selecting a different page raises SelectedIndexChanged on this control. Setting Visible to
    ''' False on a TabPage does not remove its tab header, so a page stops appearing as a tab only
    ''' when it is taken out of the TabPages collection.
    ''' </summary>
    Friend WithEvents TabControl As System.Windows.Forms.TabControl
    Friend WithEvents Connect_tab As System.Windows.Forms.TabPage
    Friend WithEvents Personal_tab As System.Windows.Forms.TabPage
    Friend WithEvents Grain_tab As System.Windows.Forms.TabPage
    Friend WithEvents Software_tab As System.Windows.Forms.TabPage
    Friend WithEvents Diag_tab As System.Windows.Forms.TabPage
    Friend WithEvents Graindata_tab As System.Windows.Forms.TabPage
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents GroupBox_Soft_Update As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label_Grain_Checking As System.Windows.Forms.Label
    Friend WithEvents PictureBox_Sat As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the user interface thread through the message loop, and
    ''' only while Enabled is True; its Interval is in milliseconds. Because Tick runs on the form's
    ''' own thread, a handler may update controls directly, but slow work inside it stalls painting
    ''' and input until it returns. Another Tick is not raised while a handler is still running,
    ''' unless that handler pumps messages itself.
    ''' </summary>
    Friend WithEvents Timer_Grain_Check As System.Windows.Forms.Timer
    Friend WithEvents Timer_Software_Check As System.Windows.Forms.Timer
    Friend WithEvents Label_Grain_Error1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox_Grain_information As System.Windows.Forms.GroupBox
    Friend WithEvents Button_Grain_Yes As System.Windows.Forms.Button
    Friend WithEvents TextBox_Grain_Latest As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Button_Grain_No As System.Windows.Forms.Button
    Friend WithEvents Label_Grain_Update As System.Windows.Forms.Label
    Friend WithEvents Button_Grain_Ok As System.Windows.Forms.Button
    Friend WithEvents GroupBox_Grain_Warning As System.Windows.Forms.GroupBox
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents Button_Grain_Warn_Cancel As System.Windows.Forms.Button
    Friend WithEvents Button_Grain_Warn_Ok As System.Windows.Forms.Button
    Friend WithEvents Label_grain_warning_message As System.Windows.Forms.Label
    Friend WithEvents Label_Grain_Warn_Important As System.Windows.Forms.Label
    Friend WithEvents GroupBox_Grain_Update As System.Windows.Forms.GroupBox
    Friend WithEvents Button_Grain_update_cancel As System.Windows.Forms.Button
    Friend WithEvents Button_grain_update As System.Windows.Forms.Button
    Friend WithEvents Label_Grain_update_options As System.Windows.Forms.Label
    Friend WithEvents Button_grain_update_ok As System.Windows.Forms.Button
    Friend WithEvents Label_grain_update_msg As System.Windows.Forms.Label
    Friend WithEvents GroupBox_CHK_Soft_Updates As System.Windows.Forms.GroupBox
    Friend WithEvents Label_Soft_Error1 As System.Windows.Forms.Label
    Friend WithEvents Label_Soft_checking As System.Windows.Forms.Label
    Friend WithEvents PictureBox_Soft_Sat As System.Windows.Forms.PictureBox
    Friend WithEvents Button_CHK_Soft As System.Windows.Forms.Button
    Friend WithEvents GroupBox_Soft_information As System.Windows.Forms.GroupBox
    Friend WithEvents Button_Soft_Ok As System.Windows.Forms.Button
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents TextBox_Software_Latest As System.Windows.Forms.TextBox
    Friend WithEvents Label38 As System.Windows.Forms.Label
    Friend WithEvents Button_Soft_No As System.Windows.Forms.Button
    Friend WithEvents Button_Soft_Yes As System.Windows.Forms.Button
    Friend WithEvents Label39 As System.Windows.Forms.Label
    Friend WithEvents Label_Soft_update As System.Windows.Forms.Label
    ''' <summary>
    ''' Controls such as this label belong to the thread that created them, so setting Text from a
    ''' worker thread has to go through Invoke or BeginInvoke. With the debugger attached, a direct
    ''' cross-thread access raises InvalidOperationException.
    ''' </summary>
    Friend WithEvents Label_grain_Status As System.Windows.Forms.Label
    ''' <summary>
    ''' A ProgressBar throws ArgumentOutOfRangeException when Value is set below Minimum or above
    ''' Maximum, so computed progress must stay inside that range. With the default range of 0 to
    ''' 100, 30 of 40 items done gives 30 * 100 \ 40 = 75, while 41 of 40 gives 102 and throws.
    ''' </summary>
    Friend WithEvents ProgressBar_Grain_Update As System.Windows.Forms.ProgressBar
    Friend WithEvents ProgressBar_Soft_update As System.Windows.Forms.ProgressBar
    Friend WithEvents Label_Soft_Status As System.Windows.Forms.Label
    Friend WithEvents Button_SFT_Ok As System.Windows.Forms.Button
    Friend WithEvents Button_SFT_Cancel As System.Windows.Forms.Button
    Friend WithEvents Label_Soft_inst1 As System.Windows.Forms.Label
    Friend WithEvents Label_Soft_inst2 As System.Windows.Forms.Label
    Friend WithEvents Timer_update_timeout As System.Windows.Forms.Timer
    Friend WithEvents Label_personal_status As System.Windows.Forms.Label
    Friend WithEvents Label_Soft_inst3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox_Connect As System.Windows.Forms.GroupBox
    Friend WithEvents TextBox_USB As System.Windows.Forms.TextBox
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Button_name_clear As System.Windows.Forms.Button
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Button_SFT_Retry As System.Windows.Forms.Button
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents Label42 As System.Windows.Forms.Label
    Friend WithEvents Label43 As System.Windows.Forms.Label
    Friend WithEvents Label44 As System.Windows.Forms.Label
    Friend WithEvents Label45 As System.Windows.Forms.Label
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Label46 As System.Windows.Forms.Label
    Friend WithEvents Label47 As System.Windows.Forms.Label
    Friend WithEvents Label48 As System.Windows.Forms.Label
    Friend WithEvents Label49 As System.Windows.Forms.Label
    Friend WithEvents Label50 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label51 As System.Windows.Forms.Label
    Friend WithEvents Label52 As System.Windows.Forms.Label
    Friend WithEvents Label53 As System.Windows.Forms.Label
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label54 As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Label55 As System.Windows.Forms.Label
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Label56 As System.Windows.Forms.Label
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents Label57 As System.Windows.Forms.Label
    Friend WithEvents Label58 As System.Windows.Forms.Label
    Friend WithEvents Label59 As System.Windows.Forms.Label
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents Label60 As System.Windows.Forms.Label
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents Label61 As System.Windows.Forms.Label
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents Button10 As System.Windows.Forms.Button
    Friend WithEvents Label62 As System.Windows.Forms.Label
    Friend WithEvents TextBox5 As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents Label63 As System.Windows.Forms.Label
    Friend WithEvents Label64 As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents Button11 As System.Windows.Forms.Button
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents Label65 As System.Windows.Forms.Label
    Friend WithEvents Button12 As System.Windows.Forms.Button
    Friend WithEvents TextBox6 As System.Windows.Forms.TextBox
    Friend WithEvents Label66 As System.Windows.Forms.Label
    Friend WithEvents TextBox7 As System.Windows.Forms.TextBox
    Friend WithEvents Label67 As System.Windows.Forms.Label
    Friend WithEvents Button13 As System.Windows.Forms.Button
    Friend WithEvents Button14 As System.Windows.Forms.Button
    Friend WithEvents Label68 As System.Windows.Forms.Label
    Friend WithEvents GroupBox8 As System.Windows.Forms.GroupBox
    Friend WithEvents Label69 As System.Windows.Forms.Label
    Friend WithEvents Label70 As System.Windows.Forms.Label
    Friend WithEvents Button15 As System.Windows.Forms.Button
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox9 As System.Windows.Forms.GroupBox
    Friend WithEvents Button16 As System.Windows.Forms.Button
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents Label71 As System.Windows.Forms.Label
    Friend WithEvents Label72 As System.Windows.Forms.Label
    Friend WithEvents Label73 As System.Windows.Forms.Label
    Friend WithEvents Label74 As System.Windows.Forms.Label
    Friend WithEvents Label75 As System.Windows.Forms.Label
    Friend WithEvents Button17 As System.Windows.Forms.Button
    Friend WithEvents Button18 As System.Windows.Forms.Button
    Friend WithEvents ProgressBar2 As System.Windows.Forms.ProgressBar
    Friend WithEvents Button19 As System.Windows.Forms.Button
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents Label76 As System.Windows.Forms.Label
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    ''' <summary>
    ''' A DataGridView column object can belong to only one grid at a time. Adding a column that
    ''' already belongs to a DataGridView to another grid's Columns collection raises
    ''' InvalidOperationException.
    ''' </summary>
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label77 As System.Windows.Forms.Label
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox10 As System.Windows.Forms.GroupBox
    Friend WithEvents Label78 As System.Windows.Forms.Label
    Friend WithEvents Label79 As System.Windows.Forms.Label
    Friend WithEvents Label80 As System.Windows.Forms.Label
    Friend WithEvents TextBox8 As System.Windows.Forms.TextBox
    Friend WithEvents Label81 As System.Windows.Forms.Label
    Friend WithEvents Label82 As System.Windows.Forms.Label
    Friend WithEvents TextBox9 As System.Windows.Forms.TextBox
    Friend WithEvents Label83 As System.Windows.Forms.Label
    Friend WithEvents Label84 As System.Windows.Forms.Label
    ''' <summary>
    ''' Assigning a new Image to a PictureBox does not dispose the image it was showing. An image
    ''' loaded from a file therefore stays in memory, and Image.FromFile keeps that file locked,
    ''' until the image is disposed explicitly.
    ''' </summary>
    Friend WithEvents PictureBox5 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox6 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox7 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox8 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox9 As System.Windows.Forms.PictureBox
    Friend WithEvents TextBox10 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox11 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox12 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox13 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox14 As System.Windows.Forms.TextBox
    Friend WithEvents Label85 As System.Windows.Forms.Label
    Friend WithEvents Label86 As System.Windows.Forms.Label
    Friend WithEvents Label87 As System.Windows.Forms.Label
    Friend WithEvents Label88 As System.Windows.Forms.Label
    Friend WithEvents TextBox15 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox16 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox17 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox18 As System.Windows.Forms.TextBox
    Friend WithEvents Label89 As System.Windows.Forms.Label
    Friend WithEvents TextBox19 As System.Windows.Forms.TextBox
    Friend WithEvents Label90 As System.Windows.Forms.Label
    Friend WithEvents PictureBox10 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox11 As System.Windows.Forms.PictureBox
    Friend WithEvents TextBox20 As System.Windows.Forms.TextBox
    ''' <summary>
    ''' A TabPage can sit in only one TabControl at a time, since a control has a single parent.
    ''' Adding a page to another TabControl's TabPages collection takes it out of the one it was in.
    ''' </summary>
    Friend WithEvents TabControl_hidden As System.Windows.Forms.TabControl
    Friend WithEvents TabPage7 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage8 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage9 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage10 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage11 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage12 As System.Windows.Forms.TabPage
    Friend WithEvents Label91 As System.Windows.Forms.Label
    Friend WithEvents Button_Save_Grains As System.Windows.Forms.Button
    Friend WithEvents Label93 As System.Windows.Forms.Label
    Friend WithEvents Label92 As System.Windows.Forms.Label
    Friend WithEvents TextBox_SFT_version As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_GRN_version As System.Windows.Forms.TextBox
    Friend WithEvents Label94 As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    ''' <summary>
    ''' A DataGridViewCheckBoxColumn cell holds True or False once set, but can hold Nothing or
    ''' DBNull for a row whose value was never assigned, so code reading it must allow for a value
    ''' that is neither. Clicking the box leaves the cell in edit mode, and the new value is not
    ''' committed, nor CellValueChanged raised, until the current cell changes or CommitEdit is
    ''' called.
    ''' </summary>
    Friend WithEvents ENABLED_GRN As System.Windows.Forms.DataGridViewCheckBoxColumn
    ''' <summary>
    ''' A DataGridViewTextBoxColumn with no ValueType stores what the user types as a String, so
    ''' numbers read from these columns need parsing before arithmetic. A value such as 12.5 parsed
    ''' with the current culture can fail where the decimal separator is a comma.
    ''' </summary>
    Friend WithEvents NUMBER As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Grain As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Times As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Calibration As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Average As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label95 As System.Windows.Forms.Label
    Friend WithEvents PictureBox_gears As System.Windows.Forms.PictureBox
    Friend WithEvents Label_working As System.Windows.Forms.Label
    ''' <summary>
    ''' Timer_working, like the other timers, does nothing until Enabled is True. Setting Enabled to
    ''' True on a timer that is already running does not restart its interval count.
    ''' </summary>
    Friend WithEvents Timer_working As System.Windows.Forms.Timer
    Friend WithEvents PictureBox_work_per As System.Windows.Forms.PictureBox
    Friend WithEvents Label_work_per As System.Windows.Forms.Label
    ''' <summary>
    ''' Button Click is raised by the mouse, by Enter or Space while the button has focus, and by
    ''' PerformClick, but not while the button is disabled. Turning Enabled off is therefore enough
    ''' to keep its handler from running.
    ''' </summary>
    Friend WithEvents Button_SRV_Connect As System.Windows.Forms.Button
    Friend WithEvents Timer_Diag As System.Windows.Forms.Timer
    Friend WithEvents Label_service_number As System.Windows.Forms.Label
    ''' <summary>
    ''' TextBox MaxLength limits only what the user types or pastes. Text assigned to the Text
    ''' property from code is not cut to that length.
    ''' </summary>
    Friend WithEvents TextBox_SRV_number As System.Windows.Forms.TextBox

    ''' <summary>
    ''' BootloaderClient is Public rather than Friend, so it is reachable from outside the assembly.
    ''' It is declared without New, so it holds Nothing until some code assigns an instance. It is
    ''' not WithEvents, so no Handles clause can attach to it. Any event its type raises has to be
    ''' subscribed with AddHandler and detached with RemoveHandler before the instance is replaced.
    ''' </summary>
    Public BootloaderClient As HIDBootLib.Class1

End Class
