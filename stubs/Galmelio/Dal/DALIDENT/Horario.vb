' Stand-in for the data-access layer's timetable event record (H_Horario in the Ident database).
Namespace GalmelioDal.DALIDENT

    Public Class Horario
        Inherits SubSonic.ActiveRecord(Of Horario)

        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table(Tables.Horario, SubSonicHelper.Provider.SubsonicProviderHelpers.Ident,
            Columns.Pk_Horario, Columns.Dia, Columns.HoraInicio, Columns.HoraTermo, Columns.NumeroTurno, Columns.GrupoApoio, Columns.Fk_Professor,
            Columns.Fk_Turma, Columns.Fk_Disciplina, Columns.Fk_GrupoOpcaoDisciplinar, Columns.Fk_ActividadeNaoLectiva,
            Columns.Fk_ProfessorActividadeNaoLectiva, Columns.Fk_Sala, Columns.Fk_TipoDisciplina,
            Columns.CreatedOn, Columns.CreatedBy, Columns.ModifiedOn, Columns.ModifiedBy)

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
            Public Const Fk_ProfessorActividadeNaoLectiva As String = "FK_ProfessorActividadeNaoLectiva"
            Public Const Fk_Sala As String = "FK_Sala"
            Public Const Fk_TipoDisciplina As String = "FK_TipoDisciplina"
            Public Const CreatedOn As String = "CreatedOn"
            Public Const CreatedBy As String = "CreatedBy"
            Public Const ModifiedOn As String = "ModifiedOn"
            Public Const ModifiedBy As String = "ModifiedBy"
        End Class

        Public Sub New()
        End Sub

        Public Sub New(keyID As Object)
            LoadByKey(keyID)
        End Sub

        Public Sub New(columnName As String, columnValue As Object)
            LoadByParam(columnName, columnValue)
        End Sub

        Public Shared ReadOnly Property Fk_SalaColumn As SubSonic.TableSchema.TableColumn
            Get
                Return Schema.GetColumn(Columns.Fk_Sala)
            End Get
        End Property

        Public ReadOnly Property Dia As Date
            Get
                Return GetColumnValue(Of Date)(Columns.Dia)
            End Get
        End Property

        Public ReadOnly Property HoraInicio As String
            Get
                Return GetColumnValue(Of String)(Columns.HoraInicio)
            End Get
        End Property

        Public ReadOnly Property HoraTermo As String
            Get
                Return GetColumnValue(Of String)(Columns.HoraTermo)
            End Get
        End Property

        Public ReadOnly Property NumeroTurno As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.NumeroTurno)
            End Get
        End Property

        Public Property Fk_Professor As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Fk_Professor)
            End Get
            Set(value As Integer)
                SetColumnValue(Columns.Fk_Professor, value)
            End Set
        End Property

        Public ReadOnly Property Fk_Turma As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Fk_Turma)
            End Get
        End Property

        Public ReadOnly Property Fk_Disciplina As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Fk_Disciplina)
            End Get
        End Property

        Public ReadOnly Property Fk_GrupoOpcaoDisciplinar As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Fk_GrupoOpcaoDisciplinar)
            End Get
        End Property

        Public ReadOnly Property Fk_TipoDisciplina As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Fk_TipoDisciplina)
            End Get
        End Property

    End Class

End Namespace
