' Stand-in for SubSonic 2's table schema (not served): a table's name, provider and columns; the first column is the key.
Namespace SubSonic

    Public Class TableSchema

        Public Class Table

            Friend ReadOnly Name As String
            Friend ReadOnly Provider As DataProvider
            Friend ReadOnly Columns As New List(Of TableColumn)

            Public Sub New(tableName As String, provider As DataProvider, ParamArray columnNames() As String)
                Name = tableName
                Me.Provider = provider
                For Each c In columnNames
                    Columns.Add(New TableColumn(Me, c))
                Next
            End Sub

            ''' <summary>
            ''' A name that matches no column makes First throw in this stub, whereas SubSonic's
            ''' GetColumn returns Nothing.
            ''' </summary>
            Public Function GetColumn(columnName As String) As TableColumn
                Return Columns.First(Function(c) String.Equals(c.ColumnName, columnName, StringComparison.OrdinalIgnoreCase))
            End Function

        End Class

        Public Class TableColumn

            Friend ReadOnly Table As Table
            Friend ReadOnly ColumnName As String

            Friend Sub New(table As Table, columnName As String)
                Me.Table = table
                Me.ColumnName = columnName
            End Sub

            Friend ReadOnly Property Nome As String
                Get
                    Return Table.Name & "." & ColumnName
                End Get
            End Property

        End Class

    End Class

End Namespace
