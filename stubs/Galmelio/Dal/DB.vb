' Stand-in for the data-access layer's DB classes: each namespace's queries go to its own SubSonic provider.
Imports GalmelioDal.SubSonicHelper.Provider

Namespace GalmelioDal.DALIDENT
    Public Class DB
        Public Shared Function [Select](ParamArray columns() As String) As SubSonic.SqlQuery
            Return New SubSonic.SqlQuery(SubsonicProviderHelpers.Ident, columns)
        End Function

        Public Shared Function [Select](aggregate As SubSonic.Aggregate) As SubSonic.SqlQuery
            Return New SubSonic.SqlQuery(SubsonicProviderHelpers.Ident, {aggregate.ToString()})
        End Function

        Public Shared Function Delete() As SubSonic.SqlQuery
            Return New SubSonic.SqlQuery(SubsonicProviderHelpers.Ident, {}, True)
        End Function
    End Class
End Namespace

Namespace GalmelioDal.DALENSINOBASICO
    Public Class DB
        Public Shared Function [Select](ParamArray columns() As String) As SubSonic.SqlQuery
            Return New SubSonic.SqlQuery(SubsonicProviderHelpers.Basico, columns)
        End Function
    End Class
End Namespace

Namespace GalmelioDal.DALPESSOAL
    Public Class DB
        Public Shared Function [Select](ParamArray columns() As String) As SubSonic.SqlQuery
            Return New SubSonic.SqlQuery(SubsonicProviderHelpers.Pessoal, columns)
        End Function
    End Class
End Namespace

Namespace GalmelioDal.DALMISI
    Public Class DB
        Public Shared Function [Select](ParamArray columns() As String) As SubSonic.SqlQuery
            Return New SubSonic.SqlQuery(SubsonicProviderHelpers.Misi, columns)
        End Function
    End Class
End Namespace

Namespace GalmelioDal.DALSASE
    Public Class DB
        Public Shared Function [Select](ParamArray columns() As String) As SubSonic.SqlQuery
            Return New SubSonic.SqlQuery(SubsonicProviderHelpers.Sase, columns)
        End Function
    End Class
End Namespace

Namespace GalmelioDal.DALPROFISSIONAL
    Public Class DB
        Public Shared Function [Select](ParamArray columns() As String) As SubSonic.SqlQuery
            Return New SubSonic.SqlQuery(SubsonicProviderHelpers.Profissional, columns)
        End Function
    End Class
End Namespace

Namespace GalmelioDal.DALRECORRENTE
    Public Class DB
        Public Shared Function [Select](ParamArray columns() As String) As SubSonic.SqlQuery
            Return New SubSonic.SqlQuery(SubsonicProviderHelpers.Recorrente, columns)
        End Function
    End Class
End Namespace

Namespace GalmelioDal.DALFORMACAOMODULAR
    Public Class DB
        Public Shared Function [Select](ParamArray columns() As String) As SubSonic.SqlQuery
            Return New SubSonic.SqlQuery(SubsonicProviderHelpers.FModulares, columns)
        End Function
    End Class
End Namespace
