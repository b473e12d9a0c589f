' Stand-in for the SMTP server smtp.hostinger.com:587, made with the SmtpServer package: STARTTLS with
' the stand-ins' certificate, AUTH for the configured account alone, each message saved as an .eml file.
Imports System.Buffers
Imports System.Net
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports SmtpServer
Imports SmtpServer.Authentication
Imports SmtpServer.Protocol
Imports SmtpServer.Storage

Public Class MailStub
    Inherits MessageStore
    Implements IUserAuthenticator

    Private ReadOnly Account, Secret, Folder As String

    Public Sub New(account As String, secret As String, folder As String)
        Me.Account = account : Me.Secret = secret : Me.Folder = folder
    End Sub

    Public Function Run(certificate As X509Certificate2) As Task
        Dim options = New SmtpServerOptionsBuilder().ServerName("smtp.hostinger.com").Endpoint(
            Sub(e) e.Endpoint(New IPEndPoint(IPAddress.Loopback, 587)).Certificate(certificate).AuthenticationRequired(True).
                SupportedSslProtocols(SslProtocols.Tls Or SslProtocols.Tls11 Or SslProtocols.Tls12)).Build()
        Dim services As New SmtpServer.ComponentModel.ServiceProvider()
        services.Add(CType(Me, IMessageStore))
        services.Add(CType(Me, IUserAuthenticator))
        Return New SmtpServer.SmtpServer(options, services).StartAsync(CancellationToken.None)
    End Function

    Public Overrides Function SaveAsync(context As ISessionContext, transaction As IMessageTransaction, buffer As ReadOnlySequence(Of Byte), cancellationToken As CancellationToken) As Task(Of SmtpResponse)
        ' Nothing is delivered to any recipient here, unlike a real SMTP server, which relays the
        ' message. Each message is only written to the mail folder as an .eml file.
        System.IO.File.WriteAllBytes(System.IO.Path.Combine(Folder, $"{DateTime.Now:yyyyMMddHHmmssfff}-{Guid.NewGuid():N}.eml"), buffer.ToArray())
        Return Task.FromResult(SmtpResponse.Ok)
    End Function

    Public Function AuthenticateAsync(context As ISessionContext, user As String, password As String, cancellationToken As CancellationToken) As Task(Of Boolean) Implements IUserAuthenticator.AuthenticateAsync
        Return Task.FromResult(user = Account AndAlso password = Secret)
    End Function
End Class
