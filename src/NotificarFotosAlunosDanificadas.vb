' Scans every stored student photo in the Imagens database and emails a list of the students whose
' photo is missing, empty or made only of zero bytes. Run puts ForceRun behind
' LogService.CanRunTask and records TaskID afterwards, and ForceRun can also be called directly
' without that check. ForceRun first collects the student keys of bad images, then looks each
' student up through IdentAluno to build the lines. It sends one email only when at least one line
' exists.
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions.Data
Imports System.Linq
Imports GalmelioDal.DALIDENT

Public Class NotificarFotosAlunosDanificadas
    Implements GalmelioMais.Core.Shared.ITaskGalmelio

    Public ReadOnly Property Application As GalmelioMais.Core.Shared.AppItem Implements GalmelioMais.Core.Shared.ITaskGalmelio.Application
        Get
            Return AppItem.EnsinoBasico
        End Get
    End Property

    Public ReadOnly Property Description As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.Description
        Get
            Return "Notificar fotos de alunos danificadas"
        End Get
    End Property

    ''' <summary>
    ''' Fixed identifier used both for the CanRunTask check and for the completion record.
    ''' </summary>
    Public ReadOnly Property TaskID As String
        Get
            Return "2874A4B0-62A1-4A91-8CA5-537DC3F801B1"
        End Get
    End Property

    Public Sub Run() Implements GalmelioMais.Core.Shared.ITaskGalmelio.Run
        Dim log As New GalmelioServices.EnsinoBasico.LogService(TaskID, "")

        ' ForceRun and SetLog run only when CanRunTask allows it, and an exception thrown inside
        ' ForceRun leaves SetLog unreached.
        If log.CanRunTask(TaskID, 30) Then
            ForceRun()

            log.SetLog(TaskID)
        End If
    End Sub

    Public Sub ForceRun()
        ' Holds the keys of students with a bad image; a student with two bad images is added
        ' twice and so appears twice in the email.
        Dim alunosIds As New List(Of Integer)

        ' Every row of the Imagem table is read in one query, image bytes included.
        Using dt As System.Data.DataTable = SQL.Q(GalmelioMais.Core.Shared.BdItem.Imagens, "SELECT * FROM Imagem", SQL.EmptyParam)
            For Each dr As System.Data.DataRow In dt.Rows
                Dim pk = dr.Try("PK_Imagem", 0)
                ' FK_Aluno is the value that gets reported for a bad image.
                Dim fk = dr.Try("FK_Aluno", 0)

                ' Each failed check throws a bare Exception so that control jumps to the Catch,
                ' which records the student; any error raised while reading the Imagem column also
                ' ends up there.
                Try
                    Dim img As Byte() = dr.Try("Imagem", CType(Nothing, Byte()))

                    If img Is Nothing Then
                        Throw New Exception()
                    End If

                    If img.Length = 0 Then
                        Throw New Exception()
                    End If

                    ' An image counts as damaged when every byte is zero. Example: {0, 0, 0} has
                    ' three zeros out of length 3 and is reported, while {0, 7} has one zero out
                    ' of two and passes.
                    If img.Where(Function(x) x = 0).Count = img.Length Then
                        Throw New Exception()
                    End If

                Catch
                    alunosIds.Add(fk)

                End Try
            Next
        End Using

        Dim linhas As New List(Of String)

        ' Each collected key is loaded as an IdentAluno, and only keys that match an existing
        ' record (IsNew False) add a line of process number and name, separated by a space.
        For Each alunoID In alunosIds
            Dim aluno As IdentAluno = New IdentAluno(alunoID)

            If aluno.IsNew = False Then
                linhas.Add(String.Join(" ", aluno.NumeroProcesso, aluno.Nome))
            End If
        Next

        ' With no lines nothing is sent; otherwise the lines are joined with HTML line breaks into
        ' one email, with TaskName as the first argument and a fixed recipient from Email.EMAILS.
        If linhas.Count = 0 Then
            'nada
        Else
            Email.Send(TaskName, String.Join("<br />", linhas), Email.EMAILS.RenneRix)
        End If

    End Sub

    ''' <summary>
    ''' Registers all ten connection strings with the SubSonic helpers and with the SQL helper.
    ''' ForceRun queries Imagens through SQL and loads IdentAluno through the DALIDENT classes.
    ''' Every BdItem key must be present, because Dictionary.Item throws on a missing one.
    ''' </summary>
    Public Sub SetupDataConnections(ByVal connections As System.Collections.Generic.Dictionary(Of GalmelioMais.Core.Shared.BdItem, String)) Implements GalmelioMais.Core.Shared.ITaskGalmelio.SetupDataConnections
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Basico.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Basico), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Ident.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Ident), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Efa.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Efa), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.FModulares.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.FormacaoModular), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Imagens.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Imagens), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Misi.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.MISI), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Pessoal.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Pessoal), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Profissional.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Profissional), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Recorrente.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Recorrente), String))
        GalmelioDal.SubSonicHelper.Provider.SubsonicProviderHelpers.Sase.SetDefaultConnectionString(CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Sase), String))

        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Basico, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Basico), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Ident, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Ident), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Efa, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Efa), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.FormacaoModular, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.FormacaoModular), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Imagens, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Imagens), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.MISI, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.MISI), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Pessoal, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Pessoal), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Profissional, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Profissional), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Recorrente, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Recorrente), String))
        GalmelioMais.Core.SQL.SetConnectionString(GalmelioMais.Core.Shared.BdItem.Sase, CType(connections.Item(GalmelioMais.Core.Shared.BdItem.Sase), String))
    End Sub

    Public ReadOnly Property TaskName As String Implements GalmelioMais.Core.Shared.ITaskGalmelio.TaskName
        Get
            Return "Notificar fotos de alunos danificadas"
        End Get
    End Property
End Class
