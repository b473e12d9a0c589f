' The stand-ins' one program, run from the repository's root: the SQL Server, SMS gateway and SMTP
' stand-ins, until one of them stops. Their state lives in stubs/data/. SMS_TOKEN, SMTP_USER and
' SMTP_PASSWORD set the token and account they accept; by default, those that the service sends.
Imports System.Security.Cryptography.X509Certificates

Module Program
    Sub Main()
        Const Data = "stubs/data/"
        Dim certificate = X509CertificateLoader.LoadPkcs12FromFile(Data & "cert.pfx", "")
        IO.Directory.CreateDirectory(Data & "mail")
        Task.WhenAny(
            New SqlServerStub(Data & "SmsGateway.db", "src/App_Data/SmsGateway.sql").Run(),
            SmsGatewayStub.Run(certificate, Setting("SMS_TOKEN", "<sms-api-token>"), Data & "sms.txt"),
            New MailStub(Setting("SMTP_USER", "avisos@mailer.example"), Setting("SMTP_PASSWORD", "<smtp-password>"), Data & "mail").Run(certificate)).Unwrap().Wait() ' ends when one stops
    End Sub

    Private Function Setting(name As String, fallback As String) As String
        Return If(Environment.GetEnvironmentVariable(name), fallback)
    End Function
End Module
