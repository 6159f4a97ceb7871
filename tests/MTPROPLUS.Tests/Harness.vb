Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports MTPRO_PLUS

''' <summary>
''' The tests' own UI thread: the form belongs to the thread that made it, so every test body runs
''' here. A timer on this thread answers message boxes, by title, with the button a test asked for
''' (OK, or the first button, otherwise) and keeps what each box said.
''' </summary>
Module Harness
    Private invoker As Control
    Private ReadOnly answers As New Dictionary(Of String, Queue(Of String))
    Public ReadOnly Boxes As New List(Of String)
    Private ftpServer As Process
    Public FtpPort As Integer

    Sub Run(ByVal body As Action)
        If invoker Is Nothing Then StartThread()
        Dim failure As Exception = Nothing
        Dim done As IAsyncResult = invoker.BeginInvoke(New MethodInvoker(
            Sub()
                Try
                    body()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub))
        If Not done.AsyncWaitHandle.WaitOne(TimeSpan.FromMinutes(3)) Then Throw New TimeoutException("The form's thread did not finish the test")
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    Private Sub StartThread()
        Dim ready As New ManualResetEvent(False)
        Dim ui As New Thread(
            Sub()
                invoker = New Control()
                invoker.CreateControl()
                Dim boxTimer As New System.Windows.Forms.Timer() With {.Interval = 200}
                AddHandler boxTimer.Tick, AddressOf AnswerBoxes
                boxTimer.Start()
                ready.Set()
                Application.Run()
            End Sub)
        ui.IsBackground = True
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ready.WaitOne()
    End Sub

    ''' <summary>The next box with this title is answered with this button.</summary>
    Sub Answer(ByVal title As String, ByVal button As String)
        If Not answers.ContainsKey(title) Then answers(title) = New Queue(Of String)
        answers(title).Enqueue(button)
    End Sub

    Private Sub AnswerBoxes(ByVal sender As Object, ByVal e As EventArgs)
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not box.GetType().Name.Contains("MessageBox") OrElse Not box.Visible OrElse box.Tag IsNot Nothing Then Continue For
            box.Tag = "answered"
            Dim text As Object = box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)?.GetValue(box)
            Boxes.Add(box.Text & ": " & CStr(text))
            Dim wanted As String = "OK"
            If answers.ContainsKey(box.Text) AndAlso answers(box.Text).Count > 0 Then wanted = answers(box.Text).Dequeue()
            Dim buttons As List(Of Button) = box.Controls.OfType(Of Button)().ToList()
            Dim chosen As Button = buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = wanted)
            If chosen Is Nothing Then chosen = buttons.First()
            chosen.PerformClick()
        Next
    End Sub

    ''' <summary>Pumps the form's messages until the condition holds; fails after the time given.</summary>
    Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String, Optional ByVal seconds As Integer = 20)
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > until Then Throw New TimeoutException("Waited for " & what)
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    Sub Pause(ByVal seconds As Double)
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        Do While DateTime.Now < until
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>A tester folder of the test's own; firmware version and cable as asked.</summary>
    Function NewTester(Optional ByVal softwareVersion As Integer = 12, Optional ByVal plugged As Boolean = True) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "tester-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        If softwareVersion <> 12 Then File.WriteAllLines(Path.Combine(dir, "firmware.hex"), {HexLine(0, {1, 44, CByte(softwareVersion), &H55}), ":00000001FF"})
        If Not plugged Then File.WriteAllText(Path.Combine(dir, "unplugged"), "")
        Environment.SetEnvironmentVariable("TESTER_DIR", dir)
        Return dir
    End Function

    Function HexLine(ByVal address As Integer, ByVal data As Byte()) As String
        Dim record As New List(Of Byte) From {CByte(data.Length), CByte(address \ 256), CByte(address Mod 256), 0}
        record.AddRange(data)
        Dim sum As Integer = record.Sum(Function(b) CInt(b))
        record.Add(CByte((256 - sum Mod 256) Mod 256))
        Return ":" & String.Concat(record.Select(Function(b) b.ToString("X2")))
    End Function

    Function Eeprom(ByVal dir As String) As Byte()
        Return File.ReadAllBytes(Path.Combine(dir, "eeprom.bin"))
    End Function

    ''' <summary>Opens the program's form, its default instance, as the program starts it.</summary>
    Function OpenForm() As Main
        ' What the previous test's form left in the module.
        HidDevice.Connected = False
        HidDevice.grain_service = False
        HidDevice.software_service = False
        Boxes.Clear()
        Dim form As Main = Global.MTPRO_PLUS.My.MyProject.Forms.Main
        form.Show()
        Return form
    End Function

    ''' <summary>Runs a test body on the form's thread with the form open, and closes it after.</summary>
    Sub RunForm(ByVal body As Action(Of Main))
        Run(Sub()
                Dim form As Main = OpenForm()
                Try
                    body(form)
                Finally
                    CloseForm()
                End Try
            End Sub)
    End Sub

    Sub CloseForm()
        Global.MTPRO_PLUS.My.MyProject.Forms.Main.Close()
        Global.MTPRO_PLUS.My.MyProject.Forms.Main = Nothing
    End Sub

    ''' <summary>Checks the update server for software, as the Software Updates tab does.</summary>
    Sub CheckSoftware(ByVal form As Main)
        form.TabControl.SelectedTab = form.Software_tab
        form.Button_CHK_Soft.PerformClick()
    End Sub

    ''' <summary>The tabs the main tab control shows.</summary>
    Function Tabs(ByVal form As Main) As String()
        Return form.TabControl.TabPages.Cast(Of TabPage)().Select(Function(t) t.Name).ToArray()
    End Function

    ''' <summary>The grain grid as "NUMBER NAME enabled" rows, in grid order.</summary>
    Function GrainRows(ByVal form As Main) As String()
        Return form.DataGridView_Grain.Rows.Cast(Of DataGridViewRow)().Select(
            Function(r) r.Cells(1).Value.ToString() & " " & r.Cells(2).Value.ToString().Trim() & " " & CBool(r.Cells(0).Value).ToString()).ToArray()
    End Function

    ''' <summary>A port nobody listens on.</summary>
    Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>Points the program at an FTP server serving stubs/ftp, started once for the tests.</summary>
    Sub UseUpdateServer()
        If ftpServer Is Nothing Then
            FtpPort = FreePort()
            Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
            Do Until Directory.Exists(Path.Combine(dir, "stubs", "ftp"))
                dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
            Loop
            ' The server ends when this process does: its shell waits on our end of stdin.
            Dim command As String = "/usr/bin/python3 -m pyftpdlib -p " & FtpPort & " -d '" & Path.Combine(dir, "stubs", "ftp") & "' >/dev/null 2>&1 & read line; kill $!"
            ftpServer = Process.Start(New ProcessStartInfo("/bin/sh", "-c """ & command & """") With {.UseShellExecute = False, .RedirectStandardInput = True})
            Dim until As DateTime = DateTime.Now.AddSeconds(20)
            Do
                Try
                    Using probe As New TcpClient("127.0.0.1", FtpPort)
                    End Using
                    Exit Do
                Catch ex As SocketException When DateTime.Now < until
                    Thread.Sleep(100)
                End Try
            Loop
        End If
        FirmwareFtp.ftp_port = FtpPort
    End Sub
End Module
