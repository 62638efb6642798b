Imports EnterpriseDT.Net.Ftp
Imports System.IO

Public Class SplioFTP

    Public Shared Function Upload(fullFileName As String, ByRef result As String) As Boolean
        ' Wrapping the single name in a list means this overload also clears result first.
        Return Upload(New List(Of String) From {fullFileName}, result)
    End Function

    Public Shared Function Upload(fileList As List(Of String), ByRef result As String) As Boolean

        ' Unlike the download methods, uploading resets result, so it holds only this batch's
        ' messages.
        result = ""

        Using FTP As New SecureFTPConnection

            '
            ' Configuration de la license et des options du serveur
            '
            FTP.LicenseOwner = "ExampleLicenseOwner"
            FTP.LicenseKey = "YOUR-LICENSE-KEY"
            FTP.Protocol = FileTransferProtocol.SFTP
            FTP.ServerValidation = SecureFTPServerValidationType.Automatic
            ' With automatic validation, server host keys are matched against the configured
            ' known-hosts file.
            FTP.KnownHosts.KnownHostsFile = gConfig.SplioFTPKnownHostsFile
            FTP.ServerAddress = gConfig.SplioFTPServer
            FTP.ServerPort = gConfig.SplioFTPPort
            FTP.UserName = gConfig.SplioFTPUser
            FTP.Password = gConfig.SplioFTPPassword
            FTP.Timeout = 5000

            ' Declared outside the Try so the Catch can name the file that failed; if Connect
            ' throws, it is still empty and the message reads "Transfert de  - Erreur".
            Dim fname As String = ""

            Try
                FTP.Connect()

                ' Files go over one connection in list order. The first failure ends the loop and
                ' returns False, while earlier files stay uploaded and keep their OK lines.
                For Each fullFileName In fileList

                    fname = Path.GetFileName(fullFileName)

                    ' Only the file name is kept and joined with "/", so the directory setting
                    ' must not end in "/"; "/in" and "C:\x\b.csv" give "/in/b.csv". Two list
                    ' entries with the same name land on the same remote file.
                    Dim uploadDir As String = String.Format("{0}/{1}", gConfig.SplioFTPUploadDirectory, fname)

                    ' Any existing remote file is removed first so that the upload replaces it.
                    If FTP.Exists(uploadDir) Then
                        FTP.DeleteFile(uploadDir)
                    End If

                    FTP.UploadFile(fullFileName, uploadDir)

                    result &= String.Format("Transfert de {0}: OK", fname) & vbCrLf
                Next

                Return True

            Catch ex As Exception
                ' Formatting ex this way includes its full ToString text, stack trace included.
                result &= String.Format("Transfert de {0} - Erreur : {1}", fname, ex) & vbCrLf
                Return False

            Finally
                If FTP.IsConnected Then FTP.Close()
            End Try

        End Using
    End Function




    ''' <summary>
    ''' FTPFile is used as the full remote path with no configured directory added, unlike the other
    ''' download. Messages are appended to result.
    ''' </summary>
    Public Shared Function Download(FTPFile As String, filename As String, ByRef result As String) As Boolean

        Using FTP As SecureFTPConnection = New SecureFTPConnection()

            '
            ' Configuration de la license et des options du serveur
            '
            FTP.LicenseOwner = "ExampleLicenseOwner"
            FTP.LicenseKey = "YOUR-LICENSE-KEY"
            FTP.Protocol = FileTransferProtocol.SFTP
            FTP.ServerValidation = SecureFTPServerValidationType.Automatic
            FTP.KnownHosts.KnownHostsFile = gConfig.SplioFTPKnownHostsFile
            FTP.ServerAddress = gConfig.SplioFTPServer
            FTP.ServerPort = gConfig.SplioFTPPort
            FTP.UserName = gConfig.SplioFTPUser
            FTP.Password = gConfig.SplioFTPPassword
            FTP.Timeout = 5000

            Try
                FTP.Connect()
                ' The old local file is deleted only once the connection is up. If the download
                ' then fails, no local copy is left.
                File.Delete(filename)

                FTP.DownloadFile(filename, FTPFile)
                result &= String.Format("Fichier {0} reçu", filename) & vbCrLf
                Return True
            Catch ex As Exception
                result &= String.Format("Erreur de téléchargement: {0}", ex.ToString()) & vbCrLf
                Return False
            Finally
                If FTP.IsConnected Then FTP.Close()
            End Try
        End Using
    End Function


End Class
