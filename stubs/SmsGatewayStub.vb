' Stand-in for the SMS gateway at https://sms.example (port 443). GET /api/v2/sms/send accepts a message
' when auth is the configured token, phone has 10 digits and msg is not empty, records it as a line of
' stubs/data/sms.txt (id, phone, text) and answers "name: value" lines, line 20 holding the result.
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http
Imports Microsoft.Extensions.Logging

Public Class SmsGatewayStub
    Private Shared ReadOnly Record As New Object()
    Private Shared Recorded As Integer ' lines in the record file

    Public Shared Function Run(certificate As X509Certificate2, token As String, file As String) As Task
        Recorded = If(IO.File.Exists(file), IO.File.ReadAllLines(file).Length, 0)
        Dim builder = WebApplication.CreateBuilder()
        builder.Logging.ClearProviders()
        builder.WebHost.ConfigureKestrel(Sub(k) k.Listen(IPAddress.Loopback, 443, Sub(o) o.UseHttps(certificate)))
        Dim app = builder.Build()
        app.MapGet("/api/v2/sms/send", New RequestDelegate(Function(c) Answer(c, token, file)))
        Return app.RunAsync()
    End Function

    Private Shared Function Answer(c As HttpContext, token As String, file As String) As Task
        Dim query = c.Request.Query
        Dim phone As String = query("phone"), text As String = If(CStr(query("msg")), ""), id As String = query("id")
        Dim tokenOk = query("auth") = token
        Dim phoneOk = phone IsNot Nothing AndAlso phone.Length = 10 AndAlso phone.All(AddressOf Char.IsDigit)
        Dim sent = tokenOk AndAlso phoneOk AndAlso text <> ""
        Dim line = 0
        If sent Then
            SyncLock Record
                ' Nothing reaches a phone, unlike the real gateway. An accepted message is only
                ' appended to the record file as id, phone and text separated by tabs.
                IO.File.AppendAllText(file, $"{id}{vbTab}{phone}{vbTab}{text}{vbLf}")
                Recorded += 1
                line = Recorded
            End SyncLock
        End If
        Dim fields As (String, Object)() = {
            ("fecha", DateTime.Now.ToString("s")), ("metodo", c.Request.Method), ("protocolo", c.Request.Protocol),
            ("host", c.Request.Host.Value), ("ruta", c.Request.Path.Value), ("cliente", c.Connection.RemoteIpAddress),
            ("parametros", query.Count), ("remitente", id), ("telefono", phone), ("mensaje", text.Replace(vbLf, " ")),
            ("caracteres", text.Length), ("partes", Math.Ceiling(text.Length / 160)),
            ("token_valido", YesNo(tokenOk)), ("telefono_valido", YesNo(phoneOk)), ("mensaje_valido", YesNo(text <> "")),
            ("registro", line), ("estado", If(sent, "ENVIADO", "RECHAZADO")),
            ("motivo", If(Not tokenOk, "token", If(Not phoneOk, "telefono", If(sent, "", "mensaje")))),
            ("resultado", If(sent, 0, 1)), ("enviado", YesNo(sent))}
        c.Response.ContentType = "text/plain; charset=utf-8"
        Return c.Response.WriteAsync(String.Join(vbLf, fields.Select(Function(f) $"{f.Item1}: {f.Item2}")) & vbLf)
    End Function

    Private Shared Function YesNo(value As Boolean) As String
        Return If(value, "verdadero", "falso")
    End Function
End Class
