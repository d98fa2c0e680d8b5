' Stand-in for the framework's SubSonic providers: one per database, holding its connection string.
Namespace GalmelioDal.SubSonicHelper.Provider

    Public Class SubsonicProviderHelpers
        Public Shared ReadOnly Property Basico As New SubSonic.DataProvider("Basico")
        Public Shared ReadOnly Property Ident As New SubSonic.DataProvider("Ident")
        Public Shared ReadOnly Property Efa As New SubSonic.DataProvider("Efa")
        Public Shared ReadOnly Property FModulares As New SubSonic.DataProvider("FModulares")
        Public Shared ReadOnly Property Imagens As New SubSonic.DataProvider("Imagens")
        Public Shared ReadOnly Property Misi As New SubSonic.DataProvider("Misi")
        Public Shared ReadOnly Property Pessoal As New SubSonic.DataProvider("Pessoal")
        Public Shared ReadOnly Property Profissional As New SubSonic.DataProvider("Profissional")
        Public Shared ReadOnly Property Recorrente As New SubSonic.DataProvider("Recorrente")
        Public Shared ReadOnly Property Sase As New SubSonic.DataProvider("Sase")
    End Class

End Namespace

Namespace GalmelioDal.SubSonicHelper.ConnString

    ''' <summary>
    ''' Each provider's connection string, for the SQL helper.
    ''' </summary>
    Public Class SubsonicProviderHelpers
        Public Shared ReadOnly Property Ident As String
            Get
                Return Provider.SubsonicProviderHelpers.Ident.DefaultConnectionString
            End Get
        End Property
    End Class

End Namespace
