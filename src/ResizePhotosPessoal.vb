' Resizes the staff photos by running the inherited ResizePhotos.Resize against the
' Imagens_Pessoal table. Only the Imagens and Basico databases are registered. They come either
' from the supplied dictionary or, through the parameterless overload, from the strings already
' held by the SubSonic helpers.
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core


Public Class ResizePhotosPessoal
    Inherits ResizePhotos
    Implements ITaskGalmelio

    Public ReadOnly Property Application As GalmelioMais.Core.Shared.AppItem Implements GalmelioMais.Core.Shared.ITaskGalmelio.Application
        Get
            Return AppItem.Pessoal
        End Get
    End Property

    Public ReadOnly Property Description As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.Description
        Get
            Return "Redimensiona as fotos do pessoal"
        End Get
    End Property

    Public Sub Run() Implements GalmelioMais.Core.Shared.ITaskGalmelio.Run
        ' The arguments are a fixed identifier, the key column, the image column and the table
        ' name, followed by False; the resizing itself happens in the base class.
        Resize("2BC5A234-1222-4BBE-B16A-70F258700EE8", "PK_ImagensPessoal", "Imagem", "Imagens_Pessoal", False)
    End Sub

    ''' <summary>
    ''' Only the Imagens and Basico keys are read, so the dictionary needs just those two.
    ''' </summary>
    Public Sub SetupDataConnections(ByVal connections As System.Collections.Generic.Dictionary(Of GalmelioMais.Core.Shared.BdItem, String)) Implements GalmelioMais.Core.Shared.ITaskGalmelio.SetupDataConnections
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Imagens.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Imagens), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Basico.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Basico), String))

        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Imagens, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Imagens), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Basico, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Basico), String))
    End Sub


    ''' <summary>
    ''' Copies the Imagens and Basico strings already set on the SubSonic helpers into the SQL
    ''' helper, without taking a dictionary.
    ''' </summary>
    Public Sub SetupDataConnections()
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Imagens, GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Imagens.DefaultConnectionString)
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Basico, GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Basico.DefaultConnectionString)
    End Sub

    Public ReadOnly Property TaskName As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.TaskName
        Get
            Return "Redimensionar fotos"
        End Get
    End Property

    Public Sub New()
        'empty
    End Sub
End Class
