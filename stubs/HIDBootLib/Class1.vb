' Stand-in for the tester's bootloader library HIDBootLib, which can't be had here, together with
' the bootloader of the simulated tester (stubs/AHid). It tells the window given to ReadyDevice
' what happens by posting WM_USER + 10 with LParam pointing to a null-terminated status text.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class Class1
    Const WM_USER As Integer = &H400
    Const MY_MSG_NT As Integer = WM_USER + 10
    Const POLL_MS As Integer = 200
    ' How long the tester takes to program an image, and to start again after a reset.
    Const PROGRAM_MS As Integer = 1500
    Const RESET_MS As Integer = 1000

    Private window As IntPtr
    Private watching As Boolean
    Private programming As Boolean
    Private image As List(Of String)
    Private ReadOnly texts As New List(Of IntPtr)

    ''' <summary>Until Close, each arrival of the tester in its bootloader with these ids posts "Device is ready!".</summary>
    Public Sub ReadyDevice(ByVal handle As IntPtr, ByVal vid As Integer, ByVal pid As Integer)
        window = handle
        If vid <> Tester.BOOTLOADER_VID OrElse pid <> Tester.BOOTLOADER_PID OrElse watching Then Exit Sub
        watching = True
        Start(Sub()
                  Dim wasThere As Boolean = False
                  Do While watching
                      Dim there As Boolean = Tester.InBootloader()
                      If there AndAlso Not wasThere Then Status("Device is ready!")
                      wasThere = there
                      Thread.Sleep(POLL_MS)
                  Loop
              End Sub)
    End Sub

    ''' <summary>Reads an Intel HEX file and checks every record's checksum.</summary>
    Public Sub LoadFile(ByVal filename As String)
        image = Nothing
        If Not File.Exists(filename) Then
            Status("Software update failed!")
            Exit Sub
        End If
        Dim lines As New List(Of String)
        For Each line As String In File.ReadAllLines(filename)
            If line.Trim() = "" Then Continue For
            If Tester.HexRecord(line) Is Nothing Then
                Status("Software update failed!")
                Exit Sub
            End If
            lines.Add(line.Trim())
        Next
        If lines.Count = 0 Then
            Status("Software update failed!")
            Exit Sub
        End If
        image = lines
        Status("Software update loaded successfully!")
    End Sub

    ''' <summary>Programs the loaded image into the tester.</summary>
    Public Sub ProgramDevice()
        If programming Then Exit Sub
        If image Is Nothing OrElse Not Tester.InBootloader() Then
            Status("Software update failed!")
            Exit Sub
        End If
        programming = True
        Status("Updating software!")
        Dim programmed As List(Of String) = image
        Start(Sub()
                  Thread.Sleep(PROGRAM_MS)
                  Tester.ProgramFirmware(programmed)
                  programming = False
                  Status("Software update complete!")
              End Sub)
    End Sub

    ''' <summary>The tester leaves its bootloader and runs its program, back on the cable.</summary>
    Public Sub ResetDevice()
        Start(Sub()
                  Thread.Sleep(RESET_MS)
                  Tester.LeaveBootloader()
              End Sub)
    End Sub

    ''' <summary>Stops watching and frees the status texts.</summary>
    Public Sub Close()
        watching = False
        SyncLock texts
            For Each text As IntPtr In texts
                Marshal.FreeHGlobal(text)
            Next
            texts.Clear()
        End SyncLock
    End Sub

    Private Sub Status(ByVal text As String)
        Dim pointer As IntPtr = Marshal.StringToHGlobalAuto(text)
        SyncLock texts
            texts.Add(pointer)
        End SyncLock
        Tester.PostMessage(window, MY_MSG_NT, IntPtr.Zero, pointer)
    End Sub

    Private Shared Sub Start(ByVal work As ThreadStart)
        Dim worker As New Thread(work) With {.IsBackground = True}
        worker.Start()
    End Sub
End Class
