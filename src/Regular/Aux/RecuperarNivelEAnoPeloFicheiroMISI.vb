' Reads a stored zipped MISI export and uses it to set the level (`Fk_Nivel`) on matching 2013
' enrolments. `Run` first checks the task gate. It then takes the export bytes from
' `ListarUltimoFicheiroMISIMomento0` and unzips them into a private temp folder. `ListarAlunos`
' turns each basic-education student in the first XML file into an `Aluno` pair, using the
' cycle-to-year table and two database lookups. `GravarNivelNasMatriculas` then writes each year
' onto its existing enrolment. Students that fail any lookup are dropped silently.
Imports System.IO
Imports Ionic.Zip
Imports System.Xml.Linq
Imports System.Linq
Imports GalmelioServices.GLOBAL_
Imports GalmelioServices.EnsinoBasico
Imports GalmelioDal
Imports GalmelioDal.DALENSINOBASICO
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Shared
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Data
Imports System.Data
Imports GalmelioServices.DALDTOs

Namespace Regular.Aux
Public Class RecuperarNivelEAnoPeloFicheiroMISI
    ''' <summary>
    ''' One record per matched student, pairing the year key to write with the enrolment row that
    ''' receives it.
    ''' </summary>
    Private Class Aluno
        Property FK_Ano As Integer
        Property PK_Matricula As Integer
    End Class

    Public ReadOnly Property TaskID As String
        Get
            Return "20F89B3D-6A89-4CBE-8A9B-3CA4F9E2EDFB"
        End Get
    End Property

    Public Sub Run()
        Dim taskLog As New GalmelioServices.EnsinoBasico.LogService("", "")
        If (taskLog.CanRunTask("102FFFF4-5D8C-4472-8BD2-62BCC96EC75A") = False) Then Return

        Dim xmlDoUltimoFicheiro As Byte() = Me.ListarUltimoFicheiroMISIMomento0
        If xmlDoUltimoFicheiro Is Nothing Then Return
        ' A GUID-named folder keeps concurrent runs from extracting into the same place.
        Dim tempFolder As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, Guid.NewGuid.ToString)
        If Not IO.Directory.Exists(tempFolder) Then IO.Directory.CreateDirectory(tempFolder)
        ' The folder holds the export's decrypted files, so it is deleted however the run ends.
        Try
            Using myStream As New MemoryStream(xmlDoUltimoFicheiro)
                Using zip As ZipFile = ZipFile.Read(myStream)
                    zip.Password = "ZIP_PASSWORD_PLACEHOLDER"
                    zip.ExtractAll(tempFolder, ExtractExistingFileAction.OverwriteSilently)
                End Using
                Dim files() As String = Directory.GetFiles(tempFolder, "*.xml")
                ' Returning here still runs the Finally block, so the folder is removed even when
                ' the archive holds no XML.
                If files.Count = 0 Then Return

                ' Only the first XML file found is read; any others in the archive are ignored.
                Dim xml As XDocument = XDocument.Load(files.First)
                Dim alunos = Me.ListarAlunos(xml)
                Me.GravarNivelNasMatriculas(alunos)
            End Using
        Finally
            IO.Directory.Delete(tempFolder, True)
        End Try

    End Sub

    Private Function ListarUltimoFicheiroMISIMomento0() As Byte()
        Dim exportacaoMISIService As New ExportacaoMISIService
        ' Only the first log entry is used, and an empty list makes `Run` stop before touching the
        ' file system.
        Dim log As List(Of GalmelioServices.DALDTOs.DTOExpRegularMISILOG) = exportacaoMISIService.DaLOGExpMISI(0, 2013)
        If log.Count = 0 Then Return Nothing
        Return log.First.FicheiroXML
    End Function

    Private Function ListarAlunos(xml As XDocument) As List(Of Aluno)
        Dim retorno As New List(Of Aluno)
        Dim utilServ As New UtilService
        Dim ns As XNamespace = ""
        ' With an empty namespace the names match unqualified elements, which is also why `a.Name
        ' = "Basico"` below compares correctly.
        For Each x As XElement In xml.Descendants(ns + "InformacaoAlunos").Elements(ns + "Alunos").Elements(ns + "Aluno")
            Dim nome As String = utilServ.CString(x.Elements(ns + "Identificacao").Elements(ns + "Nome").Value)
            Dim bi As String = utilServ.CString(x.Elements(ns + "Identificacao").Elements(ns + "BI").Value)
            Dim informacaoEscolar = x.Elements(ns + "InformacaoEscolar").Elements(ns + "EnsinoMatricula")

            If informacaoEscolar.Elements.Where(Function(a) a.Name = "Basico").Count = 0 Then Continue For

            Dim nivel As Integer = utilServ.CInteger(informacaoEscolar.Elements(ns + "Basico").Elements(ns + "RegularEB").Elements(ns + "AnoEB").Value)
            Dim fkAno As Integer = Me.ListarFKAnoPeloNivelMISI(nivel)
            ' For example, `AnoEB` 3 maps to 7; a missing or out-of-range value gives 0 and the
            ' student is skipped.
            If fkAno = 0 Then Continue For
            Dim pkMatricula As Integer = Me.ListarPKMatricula(nome, bi)
            If pkMatricula = 0 Then Continue For

            retorno.Add(New Aluno() With {.FK_Ano = fkAno, .PK_Matricula = pkMatricula})
        Next
        Return retorno
    End Function

    Private Sub GravarNivelNasMatriculas(alunos As List(Of Aluno))
        For Each a As Aluno In alunos
            ' Only enrolments that already exist are updated; a key with no stored row leaves
            ' nothing written.
            Dim registo As New Matricula(a.PK_Matricula)
            If registo.IsNew Then
            Else
                registo.Fk_Nivel = a.FK_Ano
                registo.Save(Me.TaskID)
            End If
        Next

    End Sub

    Private Function ListarPKMatricula(nome As String, docID As String) As Integer
        Dim pkAluno As Integer = Me.ListarPKAluno(nome, docID)
        ' The search is limited to 2013 enrolments in years 5–8 created by the class move.
        ' Ordering by situation makes the first row the one with the lowest situation value when a
        ' student has several.
        Using dt As DataTable = Q(BdItem.Cloud, "select pk_matricula, * from m_matricula join m_turma on fk_turma=pk_turma" & _
        " where anolectivo=2013 and fk_ano in (5,6,7,8) and m_turma.createdby='MoverTurmasPriCiclo2013ParaNovoDecretoLei'" & _
        " and fk_aluno= " & pkAluno & _
        " order by fk_situacaodamatricula")
            Dim log As New LogService("", "")
            ' The whole result table is logged, giving a record of every candidate enrolment
            ' considered.
            log.SetLog("3C6F2B8A-F67A-407D-9064-105A5E71A9F1", dt)
            ' The caller treats 0 as no enrolment found.
            Return dt.FirstCell(Of Integer)(0)
        End Using
    End Function

    Private Function ListarPKAluno(nome As String, docID As String) As Integer
        ' The XML `BI` value is matched against `OutroDocIdent`, and both strings are escaped
        ' before being formatted into the query.
        Using dt As DataTable = Q(BdItem.Galmelio, "select pk_identaluno from i_identaluno where nome = '{0}' and OutroDocIdent = '{1}'".FormatWith(nome.EscapeToSql, docID.EscapeToSql))
            Return dt.FirstCell(Of Integer)(0)
        End Using
    End Function

    ''' <summary>
    ''' Cycles 1–4 map to 5–8, the same `fk_ano` values the enrolment query filters on.
    ''' </summary>
    Private Function ListarFKAnoPeloNivelMISI(nivel As Integer) As Integer
        '1 - 1º ciclo do Ensino Básico
        '2 - 2º ciclo do Ensino Básico
        '3 - 3º ciclo do Ensino Básico
        '4 - Secundário
        If nivel = 1 Then
            Return 5
        ElseIf nivel = 2 Then
            Return 6
        ElseIf nivel = 3 Then
            Return 7
        ElseIf nivel = 4 Then
            Return 8
        Else
            Return 0
        End If

    End Function

End Class
End Namespace
