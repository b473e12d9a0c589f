' The jobs through AlroNix, with the stand-ins in stubs/ running (./test.sh starts them).
Imports System.Data.SqlClient
Imports System.IO
Imports Xunit

Public Class AlroNixTests
    Private Const Pass As String = "<sms-service-password>"
    Private Shared ReadOnly Data As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/data")
    Private ReadOnly Service As New AlroNix()

    ' Runs sql with @p0, @p1... on SmsGateway and gives each row's values joined by "|".
    Private Shared Function Query(sql As String, ParamArray values As String()) As List(Of String)
        Dim rows As New List(Of String)
        Using db As New SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("SmsGateway").ConnectionString), command As New SqlCommand(sql, db)
            For i = 0 To values.Length - 1
                ' Values bind by position as @p0, @p1 and so on. An INSERT, such as the one in the
                ' folio test, returns an empty list.
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            db.Open()
            Using reader = command.ExecuteReader()
                While reader.Read()
                    rows.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader(i))))
                End While
            End Using
        End Using
        Return rows
    End Function

    Private Shared Function Sent() As String()
        Return File.ReadAllLines(Path.Combine(Data, "sms.txt"))
    End Function

    <Theory>
    <InlineData("", Pass, "1")>
    <InlineData("svcUser", "", "1")>
    <InlineData("otro", Pass, "2")>
    <InlineData("svcUser", "otra", "2")>
    Public Sub SendSMSAndSendEmailCheckTheAccount(user As String, password As String, expected As String)
        ' An empty user or password must give "1" and a wrong one must give "2", with the same
        ' code from both SendSMS and SendEmail.
        Assert.Equal(expected, Service.SendSMS(user, password, "5550100123", "hola"))
        Assert.Equal(expected, Service.SendEmail(user, password, "yo@example.org", "Avisos", "asunto", "cuerpo"))
    End Sub

    <Fact>
    Public Sub TestSMSLogsItsFixedMessage()
        Const Sql = "SELECT TELEFONO FROM SMS WHERE MENSAJE = @p0", Text = "Mensaje de prueba del servicio web"
        ' Counting first keeps the test valid when earlier runs left rows with this message.
        Dim before = Query(Sql, Text).Count
        Assert.Equal("0", Service.testSMS())
        Dim rows = Query(Sql, Text)
        Assert.Equal(before + 1, rows.Count)
        Assert.Equal("5550100123", rows.Last())
    End Sub

    <Fact>
    Public Sub SendSMSSendsThroughTheGatewayOrSaysWhyNot()
        ' The '+', '&' and '%' must survive the gateway's query string, and the GUID keeps the
        ' text unique across runs.
        Dim text = "hola 1+1 & 50% " & Guid.NewGuid().ToString("N")
        Assert.Equal("0", Service.SendSMS("svcUser", Pass, "5550100123", text))
        Assert.Contains("Avisos" & vbTab & "5550100123" & vbTab & text, Sent())
        ' Letters in the phone give "999", and nine digits give "98 " with its trailing space; the
        ' next assertion checks that neither reached the gateway.
        Assert.Equal("999", Service.SendSMS("svcUser", Pass, "55501001ab", text))
        Assert.Equal("98 ", Service.SendSMS("svcUser", Pass, "555010012", text))
        Assert.Single(Sent(), Function(line) line.EndsWith(text))
        Assert.Equal(2, Query("SELECT DISTINCT FOLIO FROM SMS WHERE MENSAJE = @p0", text).Count) ' each request its own folio, even within one second
    End Sub

    <Fact>
    Public Sub LeeSMSsResendsTheStoredSmsOfAFolio()
        Dim folio = Guid.NewGuid().ToString("N").Substring(0, 20), text = "reenvio 1+1 & " & folio
        Assert.Equal("", Service.LeeSMSs(folio))
        Query("INSERT INTO SMS (FOLIO, TELEFONO, MENSAJE, ESTATUS) VALUES (@p0, @p1, @p2, 'CARGADO')", folio, "5550100123", text)
        ' Once a CARGADO row holds the folio, its phone and text go through the gateway and are
        ' recorded with sender Avisos.
        Assert.Equal("0", Service.LeeSMSs(folio))
        Assert.Contains("Avisos" & vbTab & "5550100123" & vbTab & text, Sent())
    End Sub

    <Fact>
    Public Sub SendEmailLogsAndMailsTheMessage()
        Dim subject = "Asunto " & Guid.NewGuid().ToString("N")
        Assert.Equal("0", Service.SendEmail("svcUser", Pass, "yo@example.org", "Avisos", subject, "Cuerpo del correo"))
        Assert.Equal({"yo@example.org|" & subject & "|Cuerpo del correo"}, Query("SELECT CORREO, SUBJECT, MENSAJE FROM EMAIL WHERE SUBJECT = @p0", subject))
        ' The mail folder keeps every .eml from earlier runs, so the unique subject singles out
        ' this message.
        Dim mail = Assert.Single(Directory.GetFiles(Path.Combine(Data, "mail")).Select(AddressOf File.ReadAllText), Function(m) m.Contains("Subject: " & subject))
        Assert.Contains("To: yo@example.org", mail)
        Assert.Contains("Cuerpo del correo", mail)
    End Sub
End Class
