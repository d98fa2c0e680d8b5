' Stand-in for SubSonic 2 (not served): a data provider is the connection string of one database.
Namespace SubSonic

    Public Class DataProvider

        Public Property Name As String

        Public ReadOnly Property DefaultConnectionString As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Sub SetDefaultConnectionString(ligacao As String)
            _DefaultConnectionString = ligacao
        End Sub

    End Class

End Namespace
