' Stand-in for the USB HID library AHid.dll, a Windows DLL that can't be had here. It talks to
' the simulated tester (Tester.vb) and tells the window given to AHid_Init what happens, as the
' DLL does: WM_DEVICECHANGE when the cable goes in (&H8000) or out (&H8004), and &H465 for each
' report waiting to be read.
Imports System.Threading

Public Class AHid
    Const WM_DEVICECHANGE As Integer = &H219
    Const WM_DEVICEEVENT_DATARX As Integer = &H465
    Const DEVICE_ARRIVAL As Integer = &H8000
    Const DEVICE_REMOVE As Integer = &H8004

    Shared ReadOnly gate As New Object
    Shared window As IntPtr
    Shared registrations As New Dictionary(Of Integer, Integer())
    Shared nextHandle As Integer = 1
    Shared received As New Queue(Of Byte())
    Shared diagnostics As Boolean
    Shared wasPlugged As Boolean
    Shared lastDiagnostic As DateTime
    Shared poller As Timer

    ''' <summary>Binds the library to a window; the tester is watched about twice a second.</summary>
    Public Shared Function AHid_Init(parent As IntPtr) As Integer
        SyncLock gate
            window = parent
            received.Clear()
            diagnostics = False
            wasPlugged = Tester.Plugged()
            If poller Is Nothing Then poller = New Timer(AddressOf Watch, Nothing, 500, 500)
        End SyncLock
        Return 1
    End Function

    Public Shared Function AHid_Register(ByRef handle As Integer, vid As Integer, pid As Integer, mi As Integer, id As Integer, size As Integer, type As Integer) As Integer
        SyncLock gate
            handle = nextHandle
            nextHandle += 1
            registrations(handle) = {vid, pid, type}
        End SyncLock
        Return 1
    End Function

    Public Shared Function AHid_Deregister(handle As Integer) As Integer
        SyncLock gate
            Return If(registrations.Remove(handle), 1, 0)
        End SyncLock
    End Function

    ''' <summary>1 when the registered device is the tester and it is on the cable.</summary>
    Public Shared Function AHid_Find(handle As Integer) As Integer
        SyncLock gate
            Return If(IsTester(handle) AndAlso Tester.Plugged(), 1, 0)
        End SyncLock
    End Function

    ''' <summary>1 for the tester's arrival, 2 for its removal, 0 for anything else.</summary>
    Public Shared Function AHid_Attached(handle As Integer, wParam As Integer, lParam As Integer) As Integer
        SyncLock gate
            If Not IsTester(handle) Then Return 0
            If wParam = DEVICE_ARRIVAL AndAlso Tester.Plugged() Then Return 1
            If wParam = DEVICE_REMOVE AndAlso Not Tester.Plugged() Then Return 2
            Return 0
        End SyncLock
    End Function

    ''' <summary>Takes the oldest report waiting, 0 when none waits.</summary>
    Public Shared Function AHid_Read(handle As Integer, buffer As Byte(), count As UInteger, ByRef read As UInteger) As Integer
        SyncLock gate
            read = 0
            If Not IsTester(handle) OrElse received.Count = 0 Then Return 0
            Dim report As Byte() = received.Dequeue()
            read = CUInt(Math.Min(count, report.Length))
            Array.Copy(report, buffer, CInt(read))
            Return 1
        End SyncLock
    End Function

    ''' <summary>Sends one report to the tester, which may answer with reports of its own.</summary>
    Public Shared Function AHid_Write(handle As Integer, buffer As Byte(), count As UInteger, ByRef written As UInteger) As Integer
        SyncLock gate
            written = 0
            If Not IsTester(handle) OrElse Not Tester.Plugged() Then Return 0
            Dim report(Tester.REPORT_SIZE - 1) As Byte
            Array.Copy(buffer, report, CInt(Math.Min(count, report.Length)))
            written = count
            For Each reply As Byte() In Tester.Handle(report, diagnostics)
                Deliver(reply)
            Next
            If Tester.InBootloader() Then
                ' Report 9: the tester leaves the USB for its bootloader.
                received.Clear()
                wasPlugged = False
                Tester.PostMessage(window, WM_DEVICECHANGE, New IntPtr(DEVICE_REMOVE), IntPtr.Zero)
            End If
            Return 1
        End SyncLock
    End Function

    Shared Function IsTester(handle As Integer) As Boolean
        Dim ids As Integer() = Nothing
        Return registrations.TryGetValue(handle, ids) AndAlso ids(0) = Tester.VID AndAlso ids(1) = Tester.PID
    End Function

    Shared Sub Deliver(report As Byte())
        received.Enqueue(report)
        Tester.PostMessage(window, WM_DEVICEEVENT_DATARX, IntPtr.Zero, IntPtr.Zero)
    End Sub

    ''' <summary>Looks at the cable and, while diagnostics are on, sends report 15 once a second.</summary>
    Shared Sub Watch(state As Object)
        SyncLock gate
            Try
                Dim plugged As Boolean = Tester.Plugged()
                If plugged <> wasPlugged Then
                    wasPlugged = plugged
                    If Not plugged Then
                        received.Clear()
                        diagnostics = False
                    End If
                    Tester.PostMessage(window, WM_DEVICECHANGE, New IntPtr(If(plugged, DEVICE_ARRIVAL, DEVICE_REMOVE)), IntPtr.Zero)
                End If
                If plugged AndAlso diagnostics AndAlso (DateTime.Now - lastDiagnostic).TotalMilliseconds >= 950 Then
                    lastDiagnostic = DateTime.Now
                    Deliver(Tester.DiagnosticReport())
                End If
            Catch ex As IO.IOException
                ' The tester's folder was busy; look again next time.
            End Try
        End SyncLock
    End Sub
End Class
