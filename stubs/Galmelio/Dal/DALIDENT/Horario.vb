' Stand-in for the framework's data-access class of table H_Horario (Ident database).
Imports GalmelioDal.SubSonicHelper.Provider
Namespace GalmelioDal.DALIDENT
    Public Class Horario
        Inherits SubSonic.ActiveRecord(Of Horario)
        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("H_Horario", SubsonicProviderHelpers.Ident, Columns.Pk_Horario, Columns.Dia, Columns.HoraInicio, Columns.HoraTermo,
            Columns.NumeroTurno, Columns.GrupoApoio, Columns.Fk_Professor, Columns.Fk_Turma, Columns.Fk_Disciplina, Columns.Fk_GrupoOpcaoDisciplinar, Columns.Fk_ActividadeNaoLectiva,
            Columns.Fk_Sala, Columns.Fk_TipoDisciplina, Columns.Fk_ProfessorActividadeNaoLectiva, Columns.CreatedOn)
        Public Class Columns
            Public Const Pk_Horario As String = "PK_Horario"
            Public Const Dia As String = "Dia"
            Public Const HoraInicio As String = "HoraInicio"
            Public Const HoraTermo As String = "HoraTermo"
            Public Const NumeroTurno As String = "NumeroTurno"
            Public Const GrupoApoio As String = "GrupoApoio"
            Public Const Fk_Professor As String = "FK_Professor"
            Public Const Fk_Turma As String = "FK_Turma"
            Public Const Fk_Disciplina As String = "FK_Disciplina"
            Public Const Fk_GrupoOpcaoDisciplinar As String = "FK_GrupoOpcaoDisciplinar"
            Public Const Fk_ActividadeNaoLectiva As String = "FK_ActividadeNaoLectiva"
            Public Const Fk_Sala As String = "FK_Sala"
            Public Const Fk_TipoDisciplina As String = "FK_TipoDisciplina"
            Public Const Fk_ProfessorActividadeNaoLectiva As String = "FK_ProfessorActividadeNaoLectiva"
            Public Const CreatedOn As String = "CreatedOn"
        End Class
        Public Sub New()
        End Sub
        Public Sub New(columnName As String, columnValue As Object)
            LoadByParam(columnName, columnValue)
        End Sub
        Public Shared ReadOnly Property Fk_SalaColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Fk_Sala)
            End Get
        End Property
    End Class
End Namespace
