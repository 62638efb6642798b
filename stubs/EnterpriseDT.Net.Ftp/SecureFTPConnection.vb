' Stand-in for the commercial EnterpriseDT.Net.Ftp library, which no registry serves. It holds only
' the members that SplioExport calls and hands the transfers on to SSH.NET (SFTP) and FluentFTP (FTP).
Imports System.IO
Imports FluentFTP
Imports Renci.SshNet

Namespace EnterpriseDT.Net.Ftp

    Public Enum FileTransferProtocol
        FTP
        SFTP
    End Enum

    Public Enum SecureFTPServerValidationType
        None
        Automatic
    End Enum

    Public Class SSHFTPKnownHosts
        ''' <summary>OpenSSH known_hosts file holding the servers' public keys.</summary>
        Public Property KnownHostsFile As String
    End Class

    Public Class SecureFTPConnection
        Implements IDisposable

        Public Property LicenseOwner As String
        Public Property LicenseKey As String
        Public Property Protocol As FileTransferProtocol
        Public Property ServerValidation As SecureFTPServerValidationType
        Public Property ServerAddress As String
        Public Property ServerPort As Integer
        Public Property UserName As String
        Public Property Password As String
        ''' <summary>Milliseconds.</summary>
        Public Property Timeout As Integer
        Public ReadOnly Property KnownHosts As New SSHFTPKnownHosts

        Private sftp As SftpClient
        Private ftp As FtpClient

        Public Sub Connect()
            If Protocol = FileTransferProtocol.SFTP Then
                sftp = New SftpClient(ServerAddress, ServerPort, UserName, Password)
                sftp.ConnectionInfo.Timeout = TimeSpan.FromMilliseconds(Timeout)
                If ServerValidation = SecureFTPServerValidationType.Automatic Then AddHandler sftp.HostKeyReceived, AddressOf CheckHostKey
                sftp.Connect()
            Else
                ftp = New FtpClient(ServerAddress, UserName, Password, ServerPort)
                ftp.Config.ConnectTimeout = Timeout
                ftp.Config.ReadTimeout = Timeout
                ftp.Config.DataConnectionConnectTimeout = Timeout
                ftp.Config.DataConnectionReadTimeout = Timeout
                ftp.Connect()
            End If
        End Sub

        ''' <summary>Trusts the server only when a line of the known_hosts file names it and holds its key.</summary>
        Private Sub CheckHostKey(sender As Object, e As Renci.SshNet.Common.HostKeyEventArgs)
            Dim host = If(ServerPort = 22, ServerAddress, String.Format("[{0}]:{1}", ServerAddress, ServerPort))
            Dim key = Convert.ToBase64String(e.HostKey)
            e.CanTrust = File.ReadLines(KnownHosts.KnownHostsFile).Select(Function(l) l.Split(" "c)).
                Any(Function(f) f.Length >= 3 AndAlso f(0).Split(","c).Contains(host) AndAlso f(2) = key)
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return (sftp IsNot Nothing AndAlso sftp.IsConnected) OrElse (ftp IsNot Nothing AndAlso ftp.IsConnected)
            End Get
        End Property

        Public Sub Close()
            If sftp IsNot Nothing Then sftp.Disconnect()
            If ftp IsNot Nothing Then ftp.Disconnect()
        End Sub

        Public Function Exists(remoteFile As String) As Boolean
            Return If(sftp IsNot Nothing, sftp.Exists(remoteFile), ftp.FileExists(remoteFile))
        End Function

        Public Sub DeleteFile(remoteFile As String)
            If sftp IsNot Nothing Then sftp.DeleteFile(remoteFile) Else ftp.DeleteFile(remoteFile)
        End Sub

        Public Sub UploadFile(localFile As String, remoteFile As String)
            If sftp IsNot Nothing Then
                Using s = File.OpenRead(localFile)
                    sftp.UploadFile(s, remoteFile)
                End Using
            ElseIf ftp.UploadFile(localFile, remoteFile) <> FtpStatus.Success Then
                Throw New IOException("Upload failed: " & remoteFile)
            End If
        End Sub

        Public Sub DownloadFile(localFile As String, remoteFile As String)
            If sftp IsNot Nothing Then
                ' The remote file is opened first, so a missing one leaves no local file behind.
                Using src = sftp.OpenRead(remoteFile), dst = File.Create(localFile)
                    src.CopyTo(dst)
                End Using
            ElseIf ftp.DownloadFile(localFile, remoteFile) <> FtpStatus.Success Then
                Throw New IOException("Download failed: " & remoteFile)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If sftp IsNot Nothing Then sftp.Dispose()
            If ftp IsNot Nothing Then ftp.Dispose()
        End Sub

    End Class

End Namespace
