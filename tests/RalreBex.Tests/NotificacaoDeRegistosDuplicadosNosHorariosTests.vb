''' <summary>
''' Checks that duplicate timetable rows are mailed once as an HTML table with one row per group,
''' and that cleaning keeps only the newest copy of each group.
''' </summary>
Public Class NotificacaoDeRegistosDuplicadosNosHorariosTests

    <Fact>
    Public Sub MailsGroupsAndCleaningKeepsNewestCopy()
        Dim bd As New Bd()
        ' Rows 1 to 3 are identical, and rows 4 and 5 are identical with NULL GrupoApoio and room.
        ' Row 6 differs in discipline, and row 7 has '' where rows 4 and 5 have NULL.
        bd.X("insert into H_Horario (PK_Horario, Dia, HoraInicio, HoraTermo, NumeroTurno, GrupoApoio, FK_Professor, FK_Turma, FK_Disciplina, FK_GrupoOpcaoDisciplinar, FK_ActividadeNaoLectiva, FK_Sala, FK_TipoDisciplina, CreatedOn) values (1, '2024-10-07 00:00:00', '08:30', '09:20', 1, 'A', 5, 10, 20, 0, 0, 3, 1, '2024-09-01 10:00:00'), " &
             "(2, '2024-10-07 00:00:00', '08:30', '09:20', 1, 'A', 5, 10, 20, 0, 0, 3, 1, '2024-09-03 10:00:00'), (3, '2024-10-07 00:00:00', '08:30', '09:20', 1, 'A', 5, 10, 20, 0, 0, 3, 1, '2024-09-02 10:00:00'), " &
             "(4, '2024-10-08 00:00:00', '10:00', '10:50', 0, null, 6, 11, 21, 0, 0, null, 1, '2024-09-05 10:00:00'), (5, '2024-10-08 00:00:00', '10:00', '10:50', 0, null, 6, 11, 21, 0, 0, null, 1, '2024-09-04 10:00:00'), " &
             "(6, '2024-10-08 00:00:00', '10:00', '10:50', 0, null, 6, 11, 22, 0, 0, null, 1, '2024-09-04 10:00:00'), (7, '2024-10-08 00:00:00', '10:00', '10:50', 0, '', 6, 11, 21, 0, 0, null, 1, '2024-09-06 10:00:00')")
        bd.Correr("NotificacaoDeRegistosDuplicadosNosHorarios", "Run")
        bd.Correr("NotificacaoDeRegistosDuplicadosNosHorarios", "Run")
        Dim mail = Assert.Single(Bd.Mails())
        Assert.Contains("<table border=""1""><tr><th>Dia</th><th>HoraInicio</th>", mail)
        Assert.Contains("<td>08:30</td><td>09:20</td><td>1</td><td>A</td><td>5</td><td>10</td><td>20</td><td>0</td><td>0</td><td>3</td><td>1</td></tr>", mail)
        ' NULL values print as empty cells, and this group is the last row of the table.
        Assert.Contains("<td>10:00</td><td>10:50</td><td>0</td><td></td><td>6</td><td>11</td><td>21</td><td>0</td><td>0</td><td></td><td>1</td></tr></table>", mail)
        bd.Correr("NotificacaoDeRegistosDuplicadosNosHorarios", "RunCleaning")
        ' Row 2 (created 09-03) wins over rows 1 and 3, and row 4 over row 5. Row 7 is newer yet
        ' survives beside row 4, so '' does not match NULL.
        Assert.Equal("2,4,6,7", bd.Valor("select group_concat(PK_Horario) from (select PK_Horario from H_Horario order by 1)"))
    End Sub

End Class
