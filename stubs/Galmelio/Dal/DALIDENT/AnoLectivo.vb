' Stand-in for the data-access layer's school-year record (D_AnoLectivo in the Ident database).
Namespace GalmelioDal.DALIDENT

    Public Class AnoLectivo
        Inherits SubSonic.ActiveRecord(Of AnoLectivo)

        Public Shared ReadOnly Schema As New SubSonic.TableSchema.Table("D_AnoLectivo", SubSonicHelper.Provider.SubsonicProviderHelpers.Ident,
            Columns.Pk_AnoLectivo, Columns.Ano, Columns.Activo, Columns.P1DataInicio, Columns.P1DataFim, Columns.P2DataInicio, Columns.P2DataFim, Columns.P3DataInicio, Columns.P3DataFim)

        Public Class Columns
            Public Const Pk_AnoLectivo As String = "PK_AnoLectivo"
            Public Const Ano As String = "Ano"
            Public Const Activo As String = "Activo"
            Public Const P1DataInicio As String = "P1DataInicio"
            Public Const P1DataFim As String = "P1DataFim"
            Public Const P2DataInicio As String = "P2DataInicio"
            Public Const P2DataFim As String = "P2DataFim"
            Public Const P3DataInicio As String = "P3DataInicio"
            Public Const P3DataFim As String = "P3DataFim"
        End Class

        Public Sub New()
        End Sub

        Public Sub New(columnName As String, columnValue As Object)
            LoadByParam(columnName, columnValue)
        End Sub

        Public ReadOnly Property Ano As Integer
            Get
                Return GetColumnValue(Of Integer)(Columns.Ano)
            End Get
        End Property

        Public ReadOnly Property P1DataInicio As Date
            Get
                Return GetColumnValue(Of Date)(Columns.P1DataInicio)
            End Get
        End Property

        Public ReadOnly Property P1DataFim As Date
            Get
                Return GetColumnValue(Of Date)(Columns.P1DataFim)
            End Get
        End Property

        Public ReadOnly Property P2DataInicio As Date
            Get
                Return GetColumnValue(Of Date)(Columns.P2DataInicio)
            End Get
        End Property

        Public ReadOnly Property P2DataFim As Date
            Get
                Return GetColumnValue(Of Date)(Columns.P2DataFim)
            End Get
        End Property

        Public ReadOnly Property P3DataInicio As Date
            Get
                Return GetColumnValue(Of Date)(Columns.P3DataInicio)
            End Get
        End Property

        Public ReadOnly Property P3DataFim As Date
            Get
                Return GetColumnValue(Of Date)(Columns.P3DataFim)
            End Get
        End Property

    End Class

End Namespace
