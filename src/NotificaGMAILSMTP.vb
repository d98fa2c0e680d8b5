' Emails the configured SMTP server value once, and only before a fixed cut-off date: a d_log row
' whose tipo is the task id marks the run, so later calls return early.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions.Data

Public Class NotificaGMAILSMTP
    Public Sub Run()
        If Now <= #8/31/2022# Then
            Dim idTask = "4d981fa4-d32b-4210-be40-4d164ff56da2"
            Dim useLogs = SQL.Q(BdItem.Basico, "select * from d_log where tipo = '" & idTask & "'", SQL.EmptyParam).Rows.Count > 0
            If useLogs Then Exit Sub

            Dim smtp = SQL.Q(BdItem.Basico, "select smtp from d_configuracao", SQL.EmptyParam)

            ' No d_log row is written on this path, so an empty configuration table leaves the
            ' task to try again on the next call.
            If smtp.Rows.Count = 0 Then Exit Sub

            Dim smtpValue = smtp.FirstCell(Of String)("")

            Email.Send("SMTP", "Servidor: " & smtpValue, Email.EMAILS.RalmeNix)

            '---insere log
            SQL.X(BdItem.Basico, "insert into d_log (tipo) values ('" & idTask & "')", SQL.EmptyParam)
        End If

    End Sub
End Class
