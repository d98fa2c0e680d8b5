' Stand-in for the framework's subsystem check: the school runs the professional courses when the Profissional database holds a class.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared

Namespace DW

    Public Class SubSistema

        ''' <summary>
        ''' usarCache: this stand-in keeps no cache, so it always reads the database.
        ''' </summary>
        Public Shared Function TemProfissional(usarCache As Boolean) As Boolean
            Return CInt(SQL.Q(BdItem.Profissional, "select count(*) from PF_Turma", SQL.EmptyParam).Rows(0)(0)) > 0
        End Function

    End Class

End Namespace
