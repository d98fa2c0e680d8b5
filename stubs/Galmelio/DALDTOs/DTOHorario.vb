' Stand-in for the framework's timetable transfer objects: one lesson row with its names, and the rows merged into it.
Namespace GalmelioServices.DALDTOs

    Public Class DTOHorario

        Public Property PK_Horario As Integer
        Public Property Dia As Date
        Public Property HoraInicio As String
        Public Property HoraTermo As String
        Public Property NumeroTurno As Integer
        Public Property GrupoApoio As String
        Public Property FK_Professor As Integer
        Public Property FK_Turma As Integer
        Public Property FK_Disciplina As Integer
        Public Property FK_GrupoOpcaoDisciplinar As Integer
        Public Property FK_ActividadeNaoLectiva As Integer
        Public Property FK_Sala As Integer
        Public Property Disciplina As String
        Public Property Sala As String
        Public Property Professor As String
        Public Property ActividadeNaoLectiva As String
        Public Property DisciplinaNomeExtenso As String
        Public Property FK_TipoDisciplina As Integer
        Public Property NomeAnoTurma As String
        Public Property Turma As String
        Public Property FK_ProfessorActividadeNaoLectiva As Integer
        Public Property Agrupado As New List(Of DTOHorarioAgrupado)

        ' The two values between the room and the teacher's name are 0 in every caller and are not kept.
        Public Sub New(pkHorario As Integer, dia As Date, horaInicio As String, horaTermo As String, numeroTurno As Integer, grupoApoio As String,
                       fkProfessor As Integer, fkTurma As Integer, fkDisciplina As Integer, fkGrupoOpcaoDisciplinar As Integer, fkActividadeNaoLectiva As Integer,
                       fkSala As Integer, disciplina As String, sala As String, outro1 As Integer, outro2 As Integer, professor As String,
                       actividadeNaoLectiva As String, disciplinaNomeExtenso As String, fkTipoDisciplina As Integer, nomeAnoTurma As String, turma As String,
                       fkProfessorActividadeNaoLectiva As Integer)
            Me.PK_Horario = pkHorario
            Me.Dia = dia
            Me.HoraInicio = horaInicio
            Me.HoraTermo = horaTermo
            Me.NumeroTurno = numeroTurno
            Me.GrupoApoio = grupoApoio
            Me.FK_Professor = fkProfessor
            Me.FK_Turma = fkTurma
            Me.FK_Disciplina = fkDisciplina
            Me.FK_GrupoOpcaoDisciplinar = fkGrupoOpcaoDisciplinar
            Me.FK_ActividadeNaoLectiva = fkActividadeNaoLectiva
            Me.FK_Sala = fkSala
            Me.Disciplina = disciplina
            Me.Sala = sala
            Me.Professor = professor
            Me.ActividadeNaoLectiva = actividadeNaoLectiva
            Me.DisciplinaNomeExtenso = disciplinaNomeExtenso
            Me.FK_TipoDisciplina = fkTipoDisciplina
            Me.NomeAnoTurma = nomeAnoTurma
            Me.Turma = turma
            Me.FK_ProfessorActividadeNaoLectiva = fkProfessorActividadeNaoLectiva
        End Sub

    End Class

    Public Class DTOHorarioAgrupado

        Public Property PK_Horario As Integer
        Public Property FK_Professor As Integer
        Public Property Professor As String

        ' As in DTOHorario, the two values every caller passes as 0 are not kept.
        Public Sub New(pkHorario As Integer, fkProfessor As Integer, outro1 As Integer, professor As String, outro2 As Integer)
            Me.PK_Horario = pkHorario
            Me.FK_Professor = fkProfessor
            Me.Professor = professor
        End Sub

    End Class

End Namespace
