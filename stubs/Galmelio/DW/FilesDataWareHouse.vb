' Stand-in for the framework's data-warehouse store: one JSON row per year in table Ficheiros, id DataWareHouse#<year>.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared

Namespace DW

    Public Class FilesDataWareHouse

        Public Shared Sub Delete(ano As Integer)
            SQL.X(BdItem.Imagens, "delete from Ficheiros where Id = @id", SQL.Parameter("@id", "DataWareHouse#" & ano))
        End Sub

        Public Shared Sub SaveDB(ano As Integer, json As String)
            SQL.X(BdItem.Imagens, "insert into Ficheiros (Id, Dados) values (@id, @dados)", SQL.Parameter("@id", "DataWareHouse#" & ano), SQL.Parameter("@dados", json))
        End Sub

    End Class

End Namespace
