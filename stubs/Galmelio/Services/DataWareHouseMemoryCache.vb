' Plain stand-in for the framework's in-memory data-warehouse cache: one warehouse per year, each step logged in D_Log.
Imports DW
Imports GalmelioServices.EnsinoBasico
Imports ServiceStack

Namespace GalmelioServices

    Public Interface IResetable
        Sub Init(ano As Integer, acores As Boolean, nif As String)
        Sub Reset()
    End Interface

    Public Class DataWareHouseMemoryCache
        Implements IResetable

        Private Shared ReadOnly _armazens As New Dictionary(Of Integer, Dictionary(Of String, Object))
        Private Shared _nif As String
        Private _ano As Integer
        Private _acores As Boolean

        ''' <summary>
        ''' Builds the year's warehouse into the cache unless it is there already (or forcar).
        ''' </summary>
        Public Shared Sub Init(ano As Integer, acores As Boolean, nif As String, forcar As Boolean)
            _nif = nif
            If forcar OrElse Not _armazens.ContainsKey(ano) Then _armazens(ano) = New DataWareHouseLoader(ano, acores, nif, Nothing).GetWareHouse()
            Registar("Init " & ano)
        End Sub

        ''' <summary>
        ''' Builds the year's warehouse again, in the cache and in Ficheiros.
        ''' </summary>
        Public Shared Sub Reset(acores As Boolean, ano As Integer)
            _armazens(ano) = New DataWareHouseLoader(ano, acores, _nif, Nothing).GetWareHouse()
            FilesDataWareHouse.Delete(ano)
            FilesDataWareHouse.SaveDB(ano, _armazens(ano).ToJson())
            Registar("Reset " & ano)
        End Sub

        Public Shared Sub ClearAllWareHouses()
            _armazens.Clear()
            Registar("ClearAllWareHouses")
        End Sub

        Private Sub IniciarAno(ano As Integer, acores As Boolean, nif As String) Implements IResetable.Init
            _ano = ano
            _acores = acores
            Init(ano, acores, nif, False)
        End Sub

        Private Sub RecalcularAno() Implements IResetable.Reset
            Reset(_acores, _ano)
        End Sub

        Private Shared Sub Registar(passo As String)
            Call New LogService("DataWareHouseMemoryCache").SetLog("DataWareHouseMemoryCache", passo)
        End Sub

    End Class

End Namespace
