Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports MTPRO_PLUS

Public Class ServiceTests

    ''' <summary>Connects the Diagnostics tab to an agent listening here; returns the agent's end.</summary>
    Private Function ConnectToAgent(ByVal form As Main) As TcpClient
        ' Port 0 lets the system pick a free loopback port. That number is typed into the agent
        ' number box, so runs never clash on a fixed port.
        Dim agent As New TcpListener(IPAddress.Loopback, 0)
        agent.Start()
        ' The Diagnostics tab is opened first, and the connect click waits until TextBox_Cell
        ' shows a value.
        form.TabControl.SelectedTab = form.Diag_tab
        WaitFor(Function() form.TextBox_Cell.Text <> "", "a diagnostic report")
        form.TextBox_SRV_number.Text = CType(agent.LocalEndpoint, IPEndPoint).Port.ToString()
        form.Button_SRV_Connect.PerformClick()
        ' AcceptTcpClient blocks until the form connects. The listener is stopped at once because
        ' only this one connection is wanted; the accepted client stays open and is handed to the
        ' caller.
        Dim client As TcpClient = agent.AcceptTcpClient()
        agent.Stop()
        WaitFor(Function() Boxes.Contains("CONNECTION STATUS: Connected to Customer Service"), "the connection message")
        Return client
    End Function

    <Fact>
    Sub DiagnosticsStreamToTheAgentAndItsCodesAreTaken()
        Dim dir As String = NewTester()
        File.WriteAllText(Path.Combine(dir, "keys"), "100000")
        RunForm(Sub(form)
                    Using agent As TcpClient = ConnectToAgent(form)
                        ' At least 100 bytes means two 50-byte packets are waiting. Only the first
                        ' is read and checked.
                        WaitFor(Function() agent.Available >= 100, "two packets")
                        Dim packet(49) As Byte
                        agent.GetStream().Read(packet, 0, 50)
                        ' Cell 1830 low byte first, high reference 1000 high byte first, software
                        ' 300.12, serial 4321, 14 March 2024, the left key, page code 15.
                        Assert.Equal(New Byte() {38, 7}, packet.Skip(2).Take(2).ToArray())
                        ' Worked: 1830 = 7×256 + 38 gives {38, 7} low byte first, and 1000 = 3×256
                        ' + 232 gives {3, 232} high byte first.
                        Assert.Equal(New Byte() {3, 232}, packet.Skip(18).Take(2).ToArray())
                        ' 300 = 1×256 + 44 gives 1, 44, then 12 for the fraction. 4321 = 16×256 +
                        ' 225 gives 16, 225. Then come 14, 3 and 24 for the date, and 15.
                        Assert.Equal(New Byte() {1, 44, 12, 16, 225, 14, 3, 24, 15}, packet.Skip(28).Take(9).ToArray())
                        ' The six bytes at offset 10 match the "100000" written to the keys file,
                        ' one byte per character.
                        Assert.Equal(New Byte() {1, 0, 0, 0, 0, 0}, packet.Skip(10).Take(6).ToArray())

                        ' Each reply is 50 zero bytes with only offset 36 set. Sending codes 1 and
                        ' 2 must leave both service flags set.
                        For Each code As Byte In {1, 2}
                            Dim reply(49) As Byte
                            reply(36) = code
                            agent.GetStream().Write(reply, 0, 50)
                        Next
                        WaitFor(Function() HidDevice.grain_service AndAlso HidDevice.software_service, "both codes")
                    End Using
                    ' Leaving the Using block closes the agent end, and the form must then report
                    ' the disconnection.
                    WaitFor(Function() Boxes.Contains("CONNECTION STATUS: Disconnected from Customer Service"), "the disconnection message")
                End Sub)
    End Sub

    <Fact>
    Sub NoAgentNumberOrNobodyListeningGivesAMessageAndNoConnection()
        NewTester()
        RunForm(Sub(form)
                    form.TabControl.SelectedTab = form.Diag_tab
                    form.Button_SRV_Connect.PerformClick()
                    Assert.Contains("CONTACT CUSTOMER SERVICE: To use this feature you must first contact customer service please refer to your user manual.", Boxes)

                    ' Boxes is cleared, so Assert.Single sees only the message from the second
                    ' click.
                    Boxes.Clear()
                    ' FreePort gives a port with nobody listening, so the attempt fails. It shows
                    ' exactly one message that is not the connected one, and Timer_Diag stays off.
                    form.TextBox_SRV_number.Text = FreePort().ToString()
                    form.Button_SRV_Connect.PerformClick()
                    Dim shown As String = Assert.Single(Boxes)
                    Assert.DoesNotContain("Connected to Customer Service", shown)
                    Assert.False(form.Timer_Diag.Enabled)
                End Sub)
    End Sub

    <Fact>
    Sub ClosingTheWindowClosesTheClients()
        Run(Sub()
                NewTester()
                Dim form As Main = OpenForm()
                Using agent As TcpClient = ConnectToAgent(form)
                    ' The form closes while the agent end is still open. Reading until Read
                    ' returns 0 shows the form closed its side. The 5-second ReceiveTimeout makes
                    ' Read throw rather than hang if it never does.
                    CloseForm()
                    agent.ReceiveTimeout = 5000
                    Dim rest(4095) As Byte
                    Do While agent.GetStream().Read(rest, 0, rest.Length) > 0
                    Loop
                End Using
                ' Closing the window must not show the disconnection message that an agent hang-up
                ' produces.
                Assert.DoesNotContain("CONNECTION STATUS: Disconnected from Customer Service", Boxes)
            End Sub)
    End Sub

End Class
