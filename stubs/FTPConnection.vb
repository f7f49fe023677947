' Stand-in for edtFTPnet's EnterpriseDT.Net.Ftp (not served by NuGet): only the members that
' yedekclas calls, handing the work on to FluentFTP. Remote paths written with "\" are sent with "/".

Namespace EnterpriseDT.Net.Ftp
    Public Enum FTPConnectMode
        PASV
    End Enum

    Public Enum FTPTransferType
        BINARY
    End Enum

    Public Class FTPFile
        Public Property Name As String
    End Class

    Public Class FTPConnection
        Private istemci As FtpClient
        Public Property ServerAddress As String
        Public Property ServerPort As Integer = 21
        Public Property UserName As String
        Public Property Password As String
        Public Property ServerDirectory As String
        ''' <summary>Always passive, binary: the only modes the program uses.</summary>
        Public Property ConnectMode As FTPConnectMode
        Public Property TransferType As FTPTransferType
        Public ReadOnly Property TransferCompleteMessages As New List(Of String)

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return istemci IsNot Nothing AndAlso istemci.IsConnected
            End Get
        End Property

        ''' <summary>Logs in and changes into ServerDirectory when it is set; throws on failure.</summary>
        Public Sub Connect()
            If istemci IsNot Nothing Then istemci.Dispose()
            istemci = New FtpClient(ServerAddress, UserName, Password, ServerPort)
            istemci.Config.DataConnectionType = FtpDataConnectionType.PASV
            istemci.Config.UploadDataType = FtpDataType.Binary
            istemci.Connect()
            If Not String.IsNullOrEmpty(ServerDirectory) Then
                istemci.SetWorkingDirectory(yol(ServerDirectory))
            End If
        End Sub

        ''' <summary>Ends the connection and forgets ServerDirectory, so the next one starts in the login folder.</summary>
        Public Sub Close()
            ServerDirectory = Nothing
            If istemci IsNot Nothing Then
                istemci.Dispose()
                istemci = Nothing
            End If
        End Sub

        Public Sub CreateDirectory(ByVal dizin As String)
            istemci.CreateDirectory(yol(dizin), True)
        End Sub

        Public Sub UploadFile(ByVal yerel As String, ByVal uzak As String, ByVal ekle As Boolean)
            If istemci.UploadFile(yerel, yol(uzak), If(ekle, FtpRemoteExists.AddToEnd, FtpRemoteExists.Overwrite), True) = FtpStatus.Failed Then
                Throw New System.IO.IOException(uzak & " gönderilemedi")
            End If
        End Sub

        ''' <summary>The entries of the current server directory.</summary>
        Public Function GetFileInfos() As FTPFile()
            Return istemci.GetListing().Select(Function(oge) New FTPFile With {.Name = oge.Name}).ToArray()
        End Function

        Public Sub DeleteFile(ByVal dosya As String)
            istemci.DeleteFile(yol(dosya))
        End Sub

        Private Shared Function yol(ByVal uzak As String) As String
            Return uzak.Replace("\", "/")
        End Function
    End Class
End Namespace
