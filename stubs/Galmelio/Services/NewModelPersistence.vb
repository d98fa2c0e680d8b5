' Stand-in for the framework's model store: a model is kept as JSON in table Ficheiros of the Imagens database.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports ServiceStack

Namespace GalmelioServices

    Public Class NewModelPersistence

        ''' <summary>
        ''' Stores the model under its key, replacing what was stored there.
        ''' </summary>
        Public Shared Sub SerializeModel(Of T)(modelo As T, chave As String)
            SQL.X(BdItem.Imagens, "delete from Ficheiros where Id = @id; insert into Ficheiros (Id, Dados) values (@id, @dados)",
                  SQL.Parameter("@id", chave), SQL.Parameter("@dados", modelo.ToJson()))
        End Sub

    End Class

End Namespace
