Imports System.IO
Imports SocketTools

Module FirmwareFtp

    Public ftpClient As New FtpClient

    ' The update server: anonymous, read-only, with the folders grain/ and software/.
    Public ftp_host As String = "localhost"
    Public ftp_port As Integer = 21
    Public ftp_user As String = "anonymous"
    Public ftp_password As String = "anonymous@"

    Sub ftp_connect()
        ftpClient.Connect(ftp_host, ftp_port, ftp_user, ftp_password)
    End Sub

    ''' <summary>Grain scales: files "model.version.grn" in grain/.</summary>
    Function ftp_scale_check() As Integer
        Return ftp_update_check("grain", ".grn", current_grain_model, current_grain_version, grain_service, Main.TextBox_Grain_Latest, grain_update_filename)
    End Function

    ''' <summary>Software: files "model.version.hex" in software/.</summary>
    Function ftp_software_check() As Integer
        Return ftp_update_check("software", ".hex", current_software_model, current_software_version, software_service, Main.TextBox_Software_Latest, software_update_filename)
    End Function

    ''' <summary>
    ''' Shows the newest version the server has for the tester's model, and downloads it when it is
    ''' newer than the tester's or customer service allowed it. Returns 0 for no update, 1 for a
    ''' downloaded update and 2 when the server can't be reached or read.
    ''' </summary>
    Function ftp_update_check(ByVal folder As String, ByVal extension As String, ByVal model As String, ByVal version As String,
                              ByVal service_allowed As Boolean, ByVal latest As TextBox, ByVal filename As String) As Integer
        Dim files() As String = ftpClient.ListFiles(folder)
        If files Is Nothing Then Return 2

        Dim newest As Integer = -1
        For Each name As String In files
            Dim parts() As String = name.Split("."c)
            If parts.Length = 3 AndAlso parts(0) = model AndAlso "." & parts(2) = extension AndAlso IsNumeric(parts(1)) Then
                newest = Math.Max(newest, CInt(parts(1)))
            End If
        Next
        If newest < 0 Then
            latest.Text = model & "." & version
            Return 0
        End If

        latest.Text = model & "." & newest
        If newest > Val(version) Or service_allowed Then
            If Not ftpClient.GetFile(folder & "/" & model & "." & newest & extension, filename) Then Return 2
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>Removes a downloaded update once it is installed.</summary>
    Sub Delete_Update(ByVal filename As String)
        If File.Exists(filename) Then File.Delete(filename)
    End Sub

End Module
