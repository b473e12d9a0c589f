Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Net
Imports System.Text
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Web
Imports System.Net.Http
Imports System.Net.Http.Headers
''' <summary>
''' Exposes web methods that check a fixed service user and a configured password, record each
''' request in the database as a header row plus a detail row under one folio, then hand the message
''' to the SMS gateway over HTTP GET or to an SMTP server, answering with short numeric status
''' strings.
''' </summary>
<System.Web.Services.WebServiceAttribute(Namespace:="http://webservices.example/sendermsg.asmx")> _
<System.Web.Services.WebServiceBindingAttribute(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class AlroNix
    Inherits System.Web.Services.WebService
    Private Cliente As HttpClient
    ''' <summary>
    ''' Base gateway address; the auth, phone, msg and id query parameters are appended straight
    ''' after the trailing question mark.
    ''' </summary>
    Private sUriCte As String = "https://sms.example/api/v2/sms/send?"
    ''' <summary>
    ''' These settings are read in field initializers, so they load each time an instance of the
    ''' service is created; sPassOK has no type clause and is compared late-bound as Object.
    ''' </summary>
    Private sToken As String = System.Configuration.ConfigurationManager.AppSettings("SmsToken")
    Private sPassOK = System.Configuration.ConfigurationManager.AppSettings("SmsPassword")
    Private gsConexion As String = System.Configuration.ConfigurationManager.ConnectionStrings("SmsGateway").ConnectionString

    <WebMethod()> _
    Public Function SendSMS(ByVal sUser As String, ByVal sPassword As String, ByVal sTelefono As String, ByVal sMensaje As String) As String

        Dim sConexion As String = gsConexion
        Dim Conexion As SqlConnection
        Dim sBitacora As String

        Conexion = New SqlConnection(sConexion)

        ' The gateway URL is assembled before the credential checks and is sent only once logging
        ' succeeds; phone and message are URL-encoded, while the token is appended as stored.
        Dim sCadena As String = sUriCte & "auth=" & sToken & "&phone=" & WebUtility.UrlEncode(sTelefono) & "&msg=" & WebUtility.UrlEncode(sMensaje) & "&id=Avisos"
        Dim sReturn As String
        ' Status "1" means a missing user or password and "2" a wrong one; both return before
        ' anything is written to the database.
        If sUser = "" Or sPassword = "" Then
            sReturn = "1"
            Return sReturn
            End If
        If sUser <> "svcUser" Then
            sReturn = "2"
            Return sReturn
        End If

        If sPassword <> sPassOK Then
            sReturn = "2"
            Return sReturn
            End If

        Dim sFecha As String
        Dim sDate As String
        sDate = Format(Now, "yyMMdd")
        ' The folio is the six-digit date followed by the time down to 100-nanosecond units; for
        ' example 14:05:09.1234567 appends "1405091234567", giving 19 digits that link the
        ' ENCABEZADO row to its detail row.
        sFecha = sDate & Format(Now, "HHmmssfffffff")

        sBitacora = "INSERT INTO ENCABEZADO (FOLIO,TIPO,ESTATUS) VALUES (" _
          & "'" & sFecha & "'" & "," _
          & "'" & "SMS" & "'" & "," _
          & "'" & "CARGADO" & "'" & ")"
        ' The header row is written first, on its own connection; if it fails, the catch sets "97"
        ' and no detail row or send follows.
        Dim cmdEncabezado As New SqlCommand(sBitacora, Conexion)
        Try

            Conexion.Open()
            cmdEncabezado.ExecuteNonQuery()
            Conexion.Close()
            cmdEncabezado = Nothing
            sReturn = "0"
            Dim cnxSMS As New SqlConnection(sConexion)
            ' Only a phone of exactly 10 characters is stored and sent; any other length yields
            ' "98 " with its trailing space, and the header row already written stays in place; a
            ' Nothing phone throws here and is caught as "97".
            If sTelefono.Length = 10 Then
                sBitacora = "INSERT INTO SMS (FOLIO, TELEFONO, MENSAJE, ESTATUS) VALUES(" _
                    & "'" & sFecha & "'," _
                    & "@TELEFONO," _
                    & "@MENSAJE," _
                    & "'" & "CARGADO" & "'" & ")"
                Try
                    ' Phone and message are passed as parameters, and a Nothing message is stored
                    ' as an empty string.
                    Dim cmdSMS As New SqlCommand(sBitacora, cnxSMS)
                    cmdSMS.Parameters.AddWithValue("@TELEFONO", sTelefono)
                    cmdSMS.Parameters.AddWithValue("@MENSAJE", If(sMensaje, ""))
                    cnxSMS.Open()
                    cmdSMS.ExecuteNonQuery()
                    cnxSMS.Close()
                Catch ex As Exception
                    sReturn = "97"
                    cnxSMS.Close()
                End Try
            Else
                    sReturn = "98 "
                    End If

        Catch ex As Exception
            sReturn = "97"
            Conexion.Close()
        End Try

        ' The gateway is contacted only after both rows are inserted, and its result replaces the
        ' "0" status.
        If sReturn = "0" Then

            Return EnviarSMS(sCadena)

        Else
            Return sReturn
        End If

    End Function

    ''' <summary>
    ''' Resends every SMS row stored under a folio, rebuilding the gateway URL for each row. Only
    ''' the status of the last row is returned, or an empty string when no row matches. A database
    ''' failure returns its message behind a fixed prefix. It is not marked as a web method.
    ''' </summary>
    Function LeeSMSs(ByVal sFolio As String)

        Dim sConexion As String = gsConexion
        Dim Conexion As SqlConnection
        Dim sConsult As String
        Dim rsConsult As SqlDataReader
        Dim sEstatus As String = ""
        Dim sTelefono As String
        Dim sMensaje As String
        Dim sCadena As String

        Conexion = New SqlConnection(sConexion)

        sConsult = "Select * from SMS where FOLIO=@FOLIO"

        Dim cmdConsult As New SqlCommand(sConsult, Conexion)
        cmdConsult.Parameters.AddWithValue("@FOLIO", If(sFolio, ""))
        Try

            Conexion.Open()
            rsConsult = cmdConsult.ExecuteReader
            While rsConsult.Read
                sTelefono = rsConsult("TELEFONO")
                sMensaje = rsConsult("MENSAJE")
                sCadena = sUriCte & "auth=" & sToken & "&phone=" & WebUtility.UrlEncode(sTelefono) & "&msg=" & WebUtility.UrlEncode(sMensaje) & "&id=Avisos"
                sEstatus = Me.EnviarSMS(sCadena)

            End While
        Catch ex As Exception
            sEstatus = "leyendo  y enviando " & ex.Message
        End Try
        Conexion.Close()

        Return sEstatus
    End Function



    Private Function EnviarSMS(ByVal sCadena As String) As String

        Dim cl As WebClient = New WebClient()


        Try
            Dim result As String = cl.DownloadString(sCadena)

            Dim lines As String() = Split(result, vbLf)


            ' The reply is split on line feeds and the twentieth line (index 19) is read; the
            ' trimmed text after its first colon equal to "falso" gives "999", anything else gives
            ' "0". With no colon, IndexOf returns -1, so the whole line is compared; a reply
            ' shorter than 20 lines throws and returns "wccliente " plus the message.
            If lines(19).Substring(lines(19).IndexOf(":") + 1).Trim <> "falso" Then
                EnviarSMS = "0"
            Else
                EnviarSMS = "999"

            End If
        Catch ex As Exception
            EnviarSMS = "wccliente " + ex.Message
        End Try


    End Function
    Private Sub CreaCliente()
        Dim Hc As New HttpClient
        Dim uri As Uri = New Uri("https://sms.example")
        Hc.BaseAddress = uri

    End Sub
    ''' <summary>
    ''' Writes a header row and an SMS row for a fixed test number and message without calling the
    ''' gateway; "0" means both inserts worked, "99" a failed header insert, "98" a failed detail
    ''' insert, and "2" a mismatch between the field and a fresh read of the same setting.
    ''' </summary>
    <WebMethod()> _
    Public Function testSMS() As String
        Dim sConexion As String = gsConexion
        Dim Conexion As SqlConnection
        Dim sBitacora As String
        Dim iRes As String

        Dim sTelefono As String
        Dim sMensaje As String

        iRes = "0"

        Dim sPassword As String = System.Configuration.ConfigurationManager.AppSettings("SmsPassword")

        If sPassOK <> sPassword Then
            iRes = "2"
            Return iRes
        End If

        Dim sFecha As String
        Dim sDate As String
        sDate = Format(Now, "yyMMdd")
        sFecha = sDate & Format(Now, "HHmmssfffffff")

        Conexion = New SqlConnection(sConexion)

        sBitacora = "INSERT INTO ENCABEZADO (FOLIO,TIPO,ESTATUS) VALUES (" _
          & "'" & sFecha & "'," _
          & "'" & "SMS" & "'," _
          & "'" & "CARGADO" & "')"
        Dim cmdEncabezado As New SqlCommand(sBitacora, Conexion)
        Try

            Conexion.Open()
            cmdEncabezado.ExecuteNonQuery()
            Conexion.Close()
            cmdEncabezado = Nothing

        Catch ex As Exception
            iRes = "99"
            Conexion.Close()
        End Try
        sTelefono = "5550100123"
        sMensaje = "Mensaje de prueba del servicio web"
        If iRes = "0" Then
            If sTelefono = "" Then
                iRes = 3
            Else
                Dim cnxSMS As New SqlConnection(sConexion)
                If sTelefono.Length = 10 Then
                    sBitacora = "INSERT INTO SMS (FOLIO, TELEFONO, MENSAJE, ESTATUS) VALUES(" _
                        & "'" & sFecha & "','" & sTelefono & "'," _
                        & "'" & sMensaje & "','" & "CARGADO" & "')"

                    Try
                        Dim cmdSMS As New SqlCommand(sBitacora, cnxSMS)
                        cnxSMS.Open()
                        cmdSMS.ExecuteNonQuery()
                        cnxSMS.Close()
                    Catch ex As Exception
                        iRes = "98"
                        cnxSMS.Close()
                    End Try
                Else
                    iRes = "98"
                End If
            End If
        End If


        Return iRes

    End Function
    ''' <summary>
    ''' Checks credentials the same way as SendSMS, then logs an EMAIL header row and detail row
    ''' under a new folio before sending; "99" marks a failed header insert, and "98" a failed
    ''' detail insert or an exception thrown while building the message.
    ''' </summary>
    <WebMethod()> _
   Public Function SendEmail(ByVal sUser As String, ByVal sPassword As String, ByVal sCorreo As String, ByVal sCorreoEnvio As String, ByVal sAsunto As String, ByVal sCuerpo As String) As String

        Dim sConexion As String = gsConexion
        Dim Conexion As SqlConnection
        Dim sBitacora As String

        Dim sEstatus As String = ""

        sEstatus = "0"

        Conexion = New SqlConnection(sConexion)
        If sUser = "" Or sPassword = "" Then
            sEstatus = "1"
            Return sEstatus
        End If
        If sUser <> "svcUser" Then
            sEstatus = "2"
            Return sEstatus
        End If

        If sPassword <> sPassOK Then
            sEstatus = "2"
            Return sEstatus
        End If

        Dim sFecha As String
        Dim sDate As String
        sDate = Format(Now, "yyMMdd")
        sFecha = sDate & Format(Now, "HHmmssfffffff")

        sBitacora = "INSERT INTO ENCABEZADO (FOLIO,TIPO,ESTATUS) VALUES (" _
          & "'" & sFecha & "'," _
          & "'" & "EMAIL" & "'," _
          & "'" & "CARGADO" & "')"
        Dim cmdEncabezado As New SqlCommand(sBitacora, Conexion)
        Try

            Conexion.Open()
            cmdEncabezado.ExecuteNonQuery()
            Conexion.Close()
            cmdEncabezado = Nothing

        Catch ex As Exception
            sEstatus = "99"
            Conexion.Close()
        End Try

        If sEstatus = "0" Then
            Dim cnxEmail As New SqlConnection(sConexion)
            sBitacora = "INSERT INTO EMAIL (FOLIO, CORREO, SUBJECT, MENSAJE, ESTATUS) VALUES(" _
                        & "'" & sFecha & "'," _
                        & "@CORREO," _
                        & "@SUBJECT," _
                        & "@MENSAJE," _
                        & "'" & "CARGADO" & "'" & ")"
            Try
                Dim cmdEmail As New SqlCommand(sBitacora, cnxEmail)
                cmdEmail.Parameters.AddWithValue("@CORREO", If(sCorreo, ""))
                cmdEmail.Parameters.AddWithValue("@SUBJECT", If(sAsunto, ""))
                cmdEmail.Parameters.AddWithValue("@MENSAJE", If(sCuerpo, ""))
                cnxEmail.Open()
                cmdEmail.ExecuteNonQuery()
                cnxEmail.Close()
                ' Sending happens only after the detail row is stored, so a failed send ("95")
                ' still leaves both rows; EnviarMail's integer result becomes its string form
                ' here.
                sEstatus = EnviarMail(sCorreo, sCorreoEnvio, sAsunto, sCuerpo)
            Catch ex As Exception
                sEstatus = "98"
                cnxEmail.Close()

            End Try


        End If

        Return sEstatus

    End Function


    ''' <summary>
    ''' Sends over SMTP on port 587 with SSL enabled, authenticating as the fixed sender account
    ''' with the configured SMTP password; returns 0 on success and 95 when Send throws.
    ''' </summary>
    Function EnviarMail(ByVal sDestinatario As String, ByVal sCorreoEnvio As String, ByVal sSubject As String, ByVal sMensaje As String) As String
        Dim correoEmisor As String = "avisos@mailer.example"
        Dim correoClave As String = System.Configuration.ConfigurationManager.AppSettings("SmtpPassword")
        Dim smtp As String = "smtp.hostinger.com"

        Dim correo As MailMessage = New MailMessage()
        ' The sender address is fixed, and sCorreoEnvio supplies only the display name, encoded as
        ' UTF-8.
        correo.From = New MailAddress(correoEmisor, sCorreoEnvio, System.Text.Encoding.UTF8)
        ' An empty or malformed recipient throws here, before the Try, so the exception reaches
        ' the caller; in SendEmail it becomes "98".
        correo.To.Add(sDestinatario)
        correo.Subject = sSubject
        correo.Body = sMensaje
        correo.Priority = MailPriority.Normal
        Dim clienteSMTP As SmtpClient = New SmtpClient()
        Dim credenciales As NetworkCredential = New NetworkCredential(correoEmisor, correoClave)
        clienteSMTP.Host = smtp
        clienteSMTP.UseDefaultCredentials = False
        clienteSMTP.Credentials = credenciales
        clienteSMTP.Port = 587
        clienteSMTP.EnableSsl = True

        Try


            clienteSMTP.Send(correo)
            Return 0

        Catch ex As Exception
            Return 95

        Finally
            ' The message and the client are disposed whether or not Send succeeded.
            correo.Dispose()
            clienteSMTP.Dispose()
        End Try

    End Function
End Class
