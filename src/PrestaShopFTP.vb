Imports System.IO
Imports EnterpriseDT.Net.Ftp

Public Class PrestaShopFTP

    ''' <summary>
    ''' The remote path is the configured download directory and FTPFile joined with no separator,
    ''' so the directory setting must end with its own separator; for example "/out/" and "a.csv"
    ''' give "/out/a.csv". Messages are appended to result, never cleared.
    ''' </summary>
    Public Shared Function Download(FTPFile As String, filename As String, ByRef result As String) As Boolean
        Using FTP As SecureFTPConnection = New SecureFTPConnection()

            '
            ' Configuration de la license et des options du serveur
            '
            FTP.LicenseOwner = "ExampleLicenseOwner"
            FTP.LicenseKey = "YOUR-LICENSE-KEY"
            FTP.Protocol = FileTransferProtocol.FTP
            FTP.ServerValidation = SecureFTPServerValidationType.None
            FTP.ServerAddress = gConfig.PrestaShopFTPServer
            FTP.ServerPort = gConfig.PrestaShopFTPPort
            FTP.UserName = gConfig.PrestaShopFTPUser
            FTP.Password = gConfig.PrestaShopFTPPassword
            FTP.Timeout = 5000

            Try

                Dim uploadDir As String = String.Format("{0}{1}", gConfig.PrestaShopFTPDownloadDirectory, FTPFile)

                FTP.Connect()

                ' Runs only after Connect succeeds, so a failed connection leaves the old local
                ' copy in place. File.Delete does nothing when the file is absent, but a missing
                ' folder or a locked file throws, and that is reported as a download error.
                File.Delete(filename)

                ' The local target comes first and the remote source second.
                FTP.DownloadFile(filename, uploadDir)

                result &= String.Format("Fichier {0} reçu", filename) & vbCrLf

                Return True

            Catch ex As Exception
                result &= String.Format("Erreur de téléchargement: {0}", ex.ToString()) & vbCrLf
                Return False
            Finally
                ' Close is called only if a connection was opened, since Connect itself may have
                ' thrown; the Using block then disposes the object.
                If FTP.IsConnected Then FTP.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Checks only that the server accepts the configured address and credentials. It opens and
    ''' closes a connection at once, leaves result untouched on success and appends the error text
    ''' on failure.
    ''' </summary>
    Public Shared Function Connect(ByRef result As String) As Boolean
        Using FTP As SecureFTPConnection = New SecureFTPConnection()

            '
            ' Configuration de la license et des options du serveur
            '
            FTP.LicenseOwner = "ExampleLicenseOwner"
            FTP.LicenseKey = "YOUR-LICENSE-KEY"
            FTP.Protocol = FileTransferProtocol.FTP
            FTP.ServerValidation = SecureFTPServerValidationType.None
            FTP.ServerAddress = gConfig.PrestaShopFTPServer
            FTP.ServerPort = gConfig.PrestaShopFTPPort
            FTP.UserName = gConfig.PrestaShopFTPUser
            FTP.Password = gConfig.PrestaShopFTPPassword
            FTP.Timeout = 5000

            Try
                FTP.Connect()
                Return True

            Catch ex As Exception
                result &= String.Format("Erreur de connexion: {0}", ex.ToString()) & vbCrLf
                Return False
            Finally
                If FTP.IsConnected Then FTP.Close()
            End Try
        End Using
    End Function

End Class
