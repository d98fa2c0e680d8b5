' Stand-in for the framework's shared types: the databases, the applications and the task contract.
Namespace GalmelioMais.Core.Shared

    Public Enum BdItem
        Basico
        Ident
        Efa
        FModulares
        Imagens
        Misi
        Pessoal
        Profissional
        Recorrente
        Sase
        ContaAnalitica
        Galmelio
        Gestao_Alunos = Basico
        Alunos = Basico
        Cloud = Basico
        DB2 = Basico
        MACROICE = Basico
        Identificadores = Ident
        DB9 = Ident
        DPM = Ident
        ProvaEfa = Efa
        Escola_Profissional = Efa
        FormacaoModular = FModulares
        Formacao_Modular = FModulares
        Formacao = FModulares
        FichasDeModulos = FModulares
        SMS = Misi
        Gestao_Pessoal = Pessoal
        Profissionais = Profissional
        Rede_Recorrente = Recorrente
        CursosSegundaOportunidade = Recorrente
        Notas = Sase
    End Enum

    Public Enum AppItem
        Basico
        EnsinoBasico
        Pessoal
        Galmelio
        I
        Ensino_Basico = EnsinoBasico
    End Enum

    Public Interface ITaskGalmelio
        ReadOnly Property Application As AppItem
        ReadOnly Property Description As String
        ReadOnly Property TaskName As String
        Sub Run()
        Sub SetupDataConnections(connections As Dictionary(Of BdItem, String))
    End Interface

End Namespace
