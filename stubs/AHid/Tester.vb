' Stand-in for the hand-held grain tester on the USB cable. The real device can't be had here, so
' this simulates it: its state lives in a folder (TESTER_DIR, else "tester" under the working
' directory) that a person can change while the program runs:
'   eeprom.bin    64 KiB EEPROM, written with the default content when missing
'   firmware.hex  the program it runs (Intel HEX; model high, low and version are the first
'                 three data bytes); when missing it runs model 300 version 12
'   unplugged     present while the USB cable is out
'   bootloader    present while the tester waits in its bootloader
'   keys          six 0/1 characters for the keys left, right, down, up, on and centre
' A read-only eeprom.bin acts as a write-protected EEPROM: writes don't take.
Imports System.IO
Imports System.Text
Imports System.Reflection

Public Class Tester
    Public Const VID As Integer = &H4D8
    Public Const PID As Integer = &HF2F0
    Public Const BOOTLOADER_VID As Integer = &H4D8
    Public Const BOOTLOADER_PID As Integer = &HF2F1

    Public Const EEPROM_SIZE As Integer = 65536
    Public Const REPORT_SIZE As Integer = 36

    ' Factory data: serial number and date of make.
    Const SERIAL As Integer = 4321
    Const MADE_MONTH As Byte = 3
    Const MADE_DAY As Byte = 14
    Const MADE_YEAR As Byte = 24

    Public Shared Function Folder() As String
        Dim dir As String = Environment.GetEnvironmentVariable("TESTER_DIR")
        If String.IsNullOrEmpty(dir) Then dir = Path.Combine(Directory.GetCurrentDirectory(), "tester")
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Shared Function FilePath(name As String) As String
        Return Path.Combine(Folder(), name)
    End Function

    ''' <summary>True while the tester runs its program on the cable.</summary>
    Public Shared Function Plugged() As Boolean
        Return Not File.Exists(FilePath("unplugged")) AndAlso Not InBootloader()
    End Function

    Public Shared Function InBootloader() As Boolean
        Return File.Exists(FilePath("bootloader"))
    End Function

    Public Shared Sub EnterBootloader()
        File.WriteAllText(FilePath("bootloader"), "")
    End Sub

    Public Shared Sub LeaveBootloader()
        File.Delete(FilePath("bootloader"))
    End Sub

    ''' <summary>The bootloader programs a new image: the Intel HEX lines it was given.</summary>
    Public Shared Sub ProgramFirmware(hexLines As IEnumerable(Of String))
        File.WriteAllLines(FilePath("firmware.hex"), hexLines)
    End Sub

    ''' <summary>Software model high, low and version: the first three data bytes of firmware.hex.</summary>
    Shared Function SoftwareId() As Byte()
        Dim id As Byte() = {1, 44, 12}
        Dim file As String = FilePath("firmware.hex")
        If Not IO.File.Exists(file) Then Return id
        Dim count As Integer = 0
        For Each line As String In IO.File.ReadAllLines(file)
            Dim record As Byte() = HexRecord(line)
            ' Record type 0 holds data: length, address high, address low, type, data..., checksum
            If record Is Nothing OrElse record(3) <> 0 Then Continue For
            For i As Integer = 4 To 4 + record(0) - 1
                If count < 3 Then id(count) = record(i) : count += 1
            Next
            If count = 3 Then Exit For
        Next
        Return id
    End Function

    ''' <summary>The bytes of one Intel HEX record, or Nothing when the line is not a valid record.</summary>
    Public Shared Function HexRecord(line As String) As Byte()
        line = line.Trim()
        If line.Length < 11 OrElse line(0) <> ":"c OrElse line.Length Mod 2 = 0 Then Return Nothing
        Dim bytes((line.Length - 1) \ 2 - 1) As Byte
        Dim sum As Integer = 0
        For i As Integer = 0 To bytes.Length - 1
            Dim digits As String = line.Substring(1 + i * 2, 2)
            If Not Uri.IsHexDigit(digits(0)) OrElse Not Uri.IsHexDigit(digits(1)) Then Return Nothing
            bytes(i) = Convert.ToByte(digits, 16)
            sum += bytes(i)
        Next
        If bytes.Length <> bytes(0) + 5 OrElse (sum And &HFF) <> 0 Then Return Nothing
        Return bytes
    End Function

    ''' <summary>Key states as report 15 bytes 10-15.</summary>
    Shared Function Keys() As Byte()
        Dim states(5) As Byte
        Dim file As String = FilePath("keys")
        If IO.File.Exists(file) Then
            Dim text As String = IO.File.ReadAllText(file).Trim()
            For i As Integer = 0 To Math.Min(5, text.Length - 1)
                If text(i) = "1"c Then states(i) = 1
            Next
        End If
        Return states
    End Function

    Public Shared Function Eeprom() As Byte()
        Dim file As String = FilePath("eeprom.bin")
        If Not IO.File.Exists(file) Then IO.File.WriteAllBytes(file, DefaultEeprom())
        Dim data As Byte() = IO.File.ReadAllBytes(file)
        If data.Length <> EEPROM_SIZE Then ReDim Preserve data(EEPROM_SIZE - 1)
        Return data
    End Function

    ''' <summary>
    ''' Stores bytes unless the EEPROM is write-protected (eeprom.bin read-only); returns the
    ''' EEPROM as it then stands.
    ''' </summary>
    Shared Function StoreEeprom(address As Integer, data As Byte(), offset As Integer, count As Integer) As Byte()
        Dim image As Byte() = Eeprom()
        Dim file As String = FilePath("eeprom.bin")
        If (IO.File.GetAttributes(file) And FileAttributes.ReadOnly) <> 0 Then Return image
        For i As Integer = 0 To count - 1
            If address + i < EEPROM_SIZE Then image(address + i) = data(offset + i)
        Next
        IO.File.WriteAllBytes(file, image)
        Return image
    End Function

    ''' <summary>No name, grain model 300 version 5, six slots of 32 possible, all but BARLEY enabled.</summary>
    Public Shared Function DefaultEeprom() As Byte()
        Dim image(EEPROM_SIZE - 1) As Byte
        For i As Integer = 0 To EEPROM_SIZE - 1
            image(i) = &HFF
        Next
        For i As Integer = 0 To 31
            image(i) = 32
        Next
        image(32) = 1 : image(33) = 44 : image(34) = 5
        image(35) = 6 : image(36) = 32 : image(37) = 0
        Dim slots As Object(,) = {{"CORN", 560, 300, 155}, {"WHEAT", 600, 280, 135}, {"SOYBEANS", 580, 250, 130},
                                  {"BARLEY", 480, 260, 145}, {" ", 0, 50, 0}, {"OATS", 320, 230, 140}}
        For slot As Integer = 0 To 5
            WriteSlot(image, slot + 1, CStr(slots(slot, 0)), CInt(slots(slot, 1)), CInt(slots(slot, 2)), CInt(slots(slot, 3)))
        Next
        Dim enabled As Byte() = {1, 2, 3, 5, 6, 0}
        Array.Copy(enabled, 0, image, 64, enabled.Length)
        Return image
    End Function

    ''' <summary>
    ''' One slot's 22 bytes of report 3: the name in 16 characters, times tested and the
    ''' calibration (in tenths, offset by 50) high byte first, the average (in tenths) low byte
    ''' first.
    ''' </summary>
    Public Shared Sub WriteSlot(image As Byte(), slot As Integer, name As String, times As Integer, calibration As Integer, average As Integer)
        Dim at As Integer = 256 + (slot - 1) * 32
        Dim text As Byte() = Encoding.ASCII.GetBytes(name.PadRight(16).Substring(0, 16))
        Array.Copy(text, 0, image, at, 16)
        image(at + 16) = CByte(times \ 256) : image(at + 17) = CByte(times Mod 256)
        image(at + 18) = CByte(calibration \ 256) : image(at + 19) = CByte(calibration Mod 256)
        image(at + 20) = CByte(average Mod 256) : image(at + 21) = CByte(average \ 256)
    End Sub

    ''' <summary>Diagnostic report 15: the tester's readings and the keys held.</summary>
    Shared Function DiagnosticReport() As Byte()
        Dim report(REPORT_SIZE - 1) As Byte
        ' Low byte first: cell temperature (tenths), cell, cell reference, backup and system battery.
        Dim lowFirst As Integer() = {251, 1830, 2045, 87, 92}
        For i As Integer = 0 To 4
            report(i * 2) = CByte(lowFirst(i) Mod 256)
            report(i * 2 + 1) = CByte(lowFirst(i) \ 256)
        Next
        Array.Copy(Keys(), 0, report, 10, 6)
        report(16) = 12 ' cell adjust
        report(17) = 7 ' high range offset
        report(18) = 3 : report(19) = 232 ' high range reference 1000
        report(20) = 9 ' open module offset
        report(21) = 4 : report(22) = 176 ' open module reference 1200
        report(23) = 2 : report(24) = 88 ' temperature reference 600
        report(35) = 15
        Return report
    End Function

    ''' <summary>What the tester does with one report from the host: the reports it answers with.</summary>
    Shared Function Handle(request As Byte(), ByRef diagnostics As Boolean) As List(Of Byte())
        Dim replies As New List(Of Byte())
        Dim address As Integer = request(33) + request(34) * 256
        Dim count As Integer = Math.Min(CInt(request(32)), 32)
        Select Case request(35)
            Case 1 ' write EEPROM, echo what was stored
                Dim image As Byte() = StoreEeprom(address, request, 0, count)
                Dim echo As Byte() = CType(request.Clone(), Byte())
                For i As Integer = 0 To count - 1
                    If address + i < EEPROM_SIZE Then echo(i) = image(address + i)
                Next
                replies.Add(echo)
            Case 2 ' read EEPROM
                Dim reply(REPORT_SIZE - 1) As Byte
                Dim image As Byte() = Eeprom()
                For i As Integer = 0 To count - 1
                    If address + i < EEPROM_SIZE Then reply(i) = image(address + i)
                Next
                reply(32) = CByte(count) : reply(33) = request(33) : reply(34) = request(34)
                reply(35) = 2
                replies.Add(reply)
            Case 3 ' one report per grain slot
                Dim image As Byte() = Eeprom()
                For slot As Integer = 1 To image(35)
                    Dim reply(REPORT_SIZE - 1) As Byte
                    Array.Copy(image, 256 + (slot - 1) * 32, reply, 0, 22)
                    reply(35) = 3
                    replies.Add(reply)
                Next
            Case 4 ' name
                Dim reply(REPORT_SIZE - 1) As Byte
                Array.Copy(Eeprom(), 0, reply, 0, 32)
                reply(35) = 4
                replies.Add(reply)
            Case 5 ' store name
                StoreEeprom(0, request, 0, 32)
            Case 7 ' information
                Dim reply(REPORT_SIZE - 1) As Byte
                Dim image As Byte() = Eeprom()
                Array.Copy(SoftwareId(), 0, reply, 0, 3)
                Array.Copy(image, 32, reply, 3, 3)
                reply(6) = CByte(SERIAL \ 256) : reply(7) = CByte(SERIAL Mod 256)
                reply(8) = MADE_MONTH : reply(9) = MADE_DAY : reply(10) = MADE_YEAR
                Array.Copy(image, 35, reply, 11, 3)
                reply(35) = 7
                replies.Add(reply)
            Case 8
                diagnostics = (request(32) = 0)
            Case 9
                diagnostics = False
                EnterBootloader()
        End Select
        Return replies
    End Function

    ''' <summary>
    ''' Posts a window message the way the device libraries do. Under Mono this is the internal
    ''' XplatUI.PostMessage, reached by reflection.
    ''' </summary>
    Public Shared Sub PostMessage(window As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr)
        xplatPostMessage.Invoke(Nothing, {window, [Enum].ToObject(msgType, msg), wParam, lParam})
    End Sub

    Shared ReadOnly msgType As Type = GetType(System.Windows.Forms.Form).Assembly.GetType("System.Windows.Forms.Msg")
    Shared ReadOnly xplatPostMessage As MethodInfo = GetType(System.Windows.Forms.Form).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod(
        "PostMessage", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, {GetType(IntPtr), msgType, GetType(IntPtr), GetType(IntPtr)}, Nothing)
End Class
