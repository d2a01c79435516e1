' A stand-in for EnterpriseDT.Net.Ftp.FTPConnection, whose library no registry here serves. It has only
' the members that Form1 and its designer use, and hands the FTP work on to FluentFTP.
Namespace EnterpriseDT.Net.Ftp
    Public Class FTPConnection
        Inherits Component

        Private client As FtpClient

        Public Sub New()
        End Sub

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public Property EventsEnabled As Boolean
        Public Property ParentControl As System.Windows.Forms.Control
        Public Property Password As String
        Public Property ServerAddress As String
        Public Property TransferNotifyInterval As Long
        Public Property UseGuiThreadIfAvailable As Boolean
        Public Property UserName As String

        Public Property ServerDirectory As String
            Get
                Return client.GetWorkingDirectory()
            End Get
            Set(ByVal value As String)
                client.SetWorkingDirectory(value)
            End Set
        End Property

        ' Connects and logs in, and throws when it can't.
        Public Sub Connect()
            client = New FtpClient(ServerAddress, UserName, Password)
            client.Connect()
        End Sub

        Public Sub UploadFile(ByVal localPath As String, ByVal remoteFile As String)
            client.UploadFile(localPath, remoteFile)
        End Sub

        Public Sub Close()
            client.Disconnect()
        End Sub
    End Class
End Namespace
