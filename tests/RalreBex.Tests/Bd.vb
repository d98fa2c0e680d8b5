' Test helper: a fresh SQLite file made from src/Schema.sql, joined to the tasks the way RunTask joins them.
Imports GalmelioMais.Core.Shared

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each instance is one isolated database, because the file name carries a new GUID; the assembly
''' turns off test parallelization since the mail folder is shared by all instances.
''' </summary>
Public Class Bd

    ''' <summary>
    ''' Every BdItem maps to the same connection string, so the tasks' separate databases all land
    ''' in this one file.
    ''' </summary>
    Public ReadOnly Ligacoes As New Dictionary(Of BdItem, String)
    Public ReadOnly Ficheiro As String

    Public Shared ReadOnly PastaMail As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mail")

    Public Sub New()
        Ficheiro = IO.Path.Combine(IO.Path.GetTempPath(), "ralrebex_" & Guid.NewGuid().ToString("N") & ".db")
        For Each bd As BdItem In [Enum].GetValues(GetType(BdItem))
            Ligacoes(bd) = "Data Source=" & Ficheiro
        Next
        ' Schema.sql is read from the output directory and the whole script goes to X as a single
        ' command text.
        X(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql")))
        RunTask.Program.Preparar(Ligacoes)
        ' The mail folder is deleted after Preparar, so Mails returns only what the test itself
        ' sends.
        If IO.Directory.Exists(PastaMail) Then IO.Directory.Delete(PastaMail, True)
    End Sub

    ''' <summary>
    ''' Runs a task's method as RunTask does.
    ''' </summary>
    Public Function Correr(classe As String, metodo As String, ParamArray args() As Object) As Object
        Return RunTask.Program.Correr(Ligacoes, classe, metodo, args)
    End Function

    Public Sub X(sql As String)
        ' X and Q open their own connection and skip Servidor, so their SQL must already be
        ' SQLite; no T-SQL translation happens here.
        Using conn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Ficheiro)
            conn.Open()
            Using cmd As New Mono.Data.Sqlite.SqliteCommand(sql, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Q(sql As String) As DataTable
        Using conn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Ficheiro)
            conn.Open()
            Using cmd As New Mono.Data.Sqlite.SqliteCommand(sql, conn)
                Dim dt As New DataTable
                dt.Load(cmd.ExecuteReader())
                Return dt
            End Using
        End Using
    End Function

    Public Function Valor(sql As String) As Object
        ' An empty result throws, because Rows(0) does not exist.
        Return Q(sql).Rows(0)(0)
    End Function

    ''' <summary>
    ''' The mails sent since this database was made, each as its headers and decoded body.
    ''' </summary>
    Public Shared Function Mails() As List(Of String)
        If Not IO.Directory.Exists(PastaMail) Then Return New List(Of String)
        ' Ordered by last write time, so the mails come back in the order they were written.
        Return IO.Directory.GetFiles(PastaMail).OrderBy(Function(f) IO.File.GetLastWriteTimeUtc(f)).Select(AddressOf Ler).ToList()
    End Function

    Private Shared Function Ler(ficheiro As String) As String
        ' Headers and body are split at the first blank line; a file with no blank line gives only
        ' one part, and reading partes(1) then fails.
        Dim partes = IO.File.ReadAllText(ficheiro).Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)
        ' Only encoded words in the utf-8 charset are decoded, B as base64 and Q through Palavra;
        ' words in other charsets stay as they are.
        Dim cabecalho = Text.RegularExpressions.Regex.Replace(partes(0), "=\?utf-8\?([BQ])\?(.*?)\?=", AddressOf Palavra, Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' The body is base64-decoded whenever "base64" appears anywhere in the decoded headers.
        Dim corpo = If(cabecalho.Contains("base64"), Text.Encoding.UTF8.GetString(Convert.FromBase64String(partes(1).Trim())), partes(1))
        Return cabecalho & vbCrLf & vbCrLf & corpo
    End Function

    Private Shared Function Palavra(m As Text.RegularExpressions.Match) As String
        If m.Groups(1).Value.ToUpper() = "B" Then Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(m.Groups(2).Value))
        Dim bytes As New List(Of Byte)
        ' In Q encoding an underscore stands for a space and =XX for one hex byte; for example
        ' "Ol=C3=A1" gives the bytes 4F 6C C3 A1, which read as UTF-8 are "Olá".
        Dim q = m.Groups(2).Value.Replace("_", " ")
        Dim i = 0
        While i < q.Length
            If q(i) = "="c Then bytes.Add(Convert.ToByte(q.Substring(i + 1, 2), 16)) : i += 3 Else bytes.Add(CByte(AscW(q(i)))) : i += 1
        End While
        Return Text.Encoding.UTF8.GetString(bytes.ToArray())
    End Function

End Class
