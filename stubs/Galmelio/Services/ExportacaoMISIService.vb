' Stand-in for the framework's MISI export service: the log of stored exports, table D_ExpRegularMISILOG.
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioServices.DALDTOs

Namespace GalmelioServices.EnsinoBasico

    Public Class ExportacaoMISIService

        ''' <summary>
        ''' The stored exports of that moment and school year, newest first.
        ''' </summary>
        Public Function DaLOGExpMISI(momento As Integer, anoLectivo As Integer) As List(Of DTOExpRegularMISILOG)
            Using dt = SQL.Q(BdItem.Misi, "select FicheiroXML from D_ExpRegularMISILOG where Momento = @momento and AnoLectivo = @ano order by CreatedOn desc, PK_ExpRegularMISILOG desc",
                             SQL.Parameter("@momento", momento), SQL.Parameter("@ano", anoLectivo))
                Return dt.Rows.Cast(Of DataRow)().Select(Function(r) New DTOExpRegularMISILOG With {.FicheiroXML = TryCast(r("FicheiroXML"), Byte())}).ToList()
            End Using
        End Function

    End Class

End Namespace

Namespace GalmelioServices.DALDTOs

    Public Class DTOExpRegularMISILOG
        ''' <summary>
        ''' The export as it was stored: a zip holding the XML file.
        ''' </summary>
        Public Property FicheiroXML As Byte()
    End Class

End Namespace
