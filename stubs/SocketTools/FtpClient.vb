' Stand-in for the SocketTools FTP client, a commercial library that can't be had here: the
' members the program calls, handed on to System.Net.FtpWebRequest. It checks no licence key.
Imports System.IO
Imports System.Net

Public Class FtpClient
    Const TIMEOUT_MS As Integer = 10000

    Private server As Uri
    Private login As NetworkCredential

    Public Function Initialize(ByVal key As String) As Boolean
        Return True
    End Function

    Public Sub Uninitialize()
        Disconnect()
    End Sub

    ''' <summary>Remembers the server and proves that it answers by listing its top folder.</summary>
    Public Function Connect(ByVal host As String, ByVal port As Integer, ByVal user As String, ByVal password As String) As Boolean
        server = New Uri("ftp://" & host & ":" & port & "/")
        login = New NetworkCredential(user, password)
        If ListFiles("") Is Nothing Then
            server = Nothing
            Return False
        End If
        Return True
    End Function

    Public Sub Disconnect()
        server = Nothing
    End Sub

    ''' <summary>The names of the files in a folder of the server, or Nothing when it can't be read.</summary>
    Public Function ListFiles(ByVal folder As String) As String()
        If server Is Nothing Then Return Nothing
        Try
            Using response As WebResponse = Request(folder & "/", WebRequestMethods.Ftp.ListDirectory).GetResponse(),
                  reader As New StreamReader(response.GetResponseStream())
                Dim names As New List(Of String)
                Do
                    Dim line As String = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    If line.Trim() <> "" Then names.Add(Path.GetFileName(line.Trim()))
                Loop
                Return names.ToArray()
            End Using
        Catch ex As Exception When TypeOf ex Is WebException OrElse TypeOf ex Is IOException
            Return Nothing
        End Try
    End Function

    ''' <summary>Downloads a file of the server to a local file; False when that fails.</summary>
    Public Function GetFile(ByVal remoteFile As String, ByVal localFile As String) As Boolean
        If server Is Nothing Then Return False
        Try
            Using response As WebResponse = Request(remoteFile, WebRequestMethods.Ftp.DownloadFile).GetResponse(),
                  output As FileStream = File.Create(localFile)
                response.GetResponseStream().CopyTo(output)
            End Using
            Return True
        Catch ex As Exception When TypeOf ex Is WebException OrElse TypeOf ex Is IOException
            Return False
        End Try
    End Function

    Private Function Request(ByVal remotePath As String, ByVal method As String) As FtpWebRequest
        Dim ftp As FtpWebRequest = CType(WebRequest.Create(New Uri(server, remotePath)), FtpWebRequest)
        ftp.Method = method
        ftp.Credentials = login
        ftp.UseBinary = True
        ftp.KeepAlive = False
        ftp.Timeout = TIMEOUT_MS
        ftp.ReadWriteTimeout = TIMEOUT_MS
        Return ftp
    End Function
End Class
