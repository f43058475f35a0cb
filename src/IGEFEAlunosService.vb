' Builds IGEFE student export packages for a school, sends them through AlunosManager and records
' each attempt. EnviarFicheiros is the main path: it takes data from an Exportacao object, checks
' identification and duplicate NIFs, posts each selected file, and appends every reply to one
' message buffer. It returns those messages, an overall success flag and an in-memory ZIP of what
' was sent. GerarZip builds the same kind of ZIP without sending anything. The finalist path
' merges rows from the regular database and, when that subsystem exists, the professional one
' through GetFinalistasSecundario, then sends them and stores the outcome in an
' ExportacaoFinalistasIGEFELog row.
Imports System.IO
Imports IgefeLIB.Models.AlunosFinalistas
Imports InovarServices.DALDTOsPESSOAL
Imports SubSonic
Imports InovarDal.DALENSINOBASICO
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Text
Imports IgefeLIB
Imports Newtonsoft.Json
Imports InovarServices.EXP_Pessoal_IGEFE
Imports InovarDal
Imports ServiceStack.OrmLite
Imports System.Data
Imports InovarDal.AlunosOrmModel
Imports InovarServices.EnsinoBasico
Imports InovarMais.Core.SQL
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data
Imports ServiceStack.Text
Imports InovarServices.GLOBAL_

''' <summary>
''' Every member is Shared and there are no fields, so calls share nothing except the entry-name
''' constants.
''' </summary>
Public Class IGEFEAlunosService
#Region "Envio Alunos Secundario"
    ''' <summary>
    ''' These names become the entry names inside the ZIP, so a package has the same layout whether
    ''' GerarZip or EnviarFicheiros built it.
    ''' </summary>
    Private Const NOMEFICHEIRO_Alunos As String = "Alunos.json"
    Private Const NOMEFICHEIRO_PlanoCurricular As String = "PlanoCurricular.json"
    Private Const NOMEFICHEIRO_Professor As String = "Professor.json"
    Private Const NOMEFICHEIRO_TurmaSala As String = "TurmaSala.json"
    Private Const NOMEFICHEIRO_AlunosFinalistas As String = "AlunosFinalistas.json"

    ''' <summary>
    ''' An empty list returns at once, with no log line and no UPDATE, because there are no process
    ''' numbers to build an IN clause from. The log line is written before the UPDATE runs, so it
    ''' stays even if the UPDATE then fails.
    ''' </summary>
    Public Shared Sub DeleteIDIGEFE(LProcessos As List(Of Integer), PKExportacaoIGEFELog As Integer, User As String, IP As String)
        If LProcessos.Count <> 0 Then
            Dim LServ As New InovarServices.EnsinoBasico.LogService(User, IP)
            LServ.SetLog("DeleteIDIGEFE", "Apagou PKExportacaoIGEFELog: " & PKExportacaoIGEFELog, Nothing, "")
            ' ID_IGEFE is set to an empty string, not NULL. Such rows still pass the "Is Not Null"
            ' filter in the finalist queries, but GetFinalistasSecundario then skips them when it
            ' checks for an empty id.
            Dim Command As String = "UPDATE I_IdentAluno SET ID_IGEFE = '' WHERE (NumeroProcesso in " & InovarServices.GLOBAL_.UtilService.BuildIN(LProcessos, "") & ")"
            X(BdItem.Ident, Command, EmptyParam)
        End If
    End Sub
    ''' <summary>
    ''' Builds the DTO for one school and year: the stored export record if there is one, the
    ''' school's own code as a fallback, and the send history newest first.
    ''' </summary>
    Public Shared Function DaDadosExportacaoIGEFE(IDEscola As Integer, Ano As Integer) As DTOExpPessoalIGEFE
        ' Builds the school-year label from the numeric year. For example, Ano 2023 gives "2023" +
        ' "-" + "2024".Substring(2), which is "2023-24".
        Dim alt As String = Ano.ToString + "-" + (Ano + 1).ToString.Substring(2)
        Dim CodEscola As String = ""
        Dim idExportacao As Integer = 0
        ' Only the first matching row is read. With no row, idExportacao stays 0 and CodEscola
        ' stays "".
        Dim dtAux As DataTable = DB.Select(InovarDal.DALENSINOBASICO.ExportacaoIGEFE.Columns.Pk_ExportacaoIGEFE, InovarDal.DALENSINOBASICO.ExportacaoIGEFE.Columns.CodigoEscolaAgrupamento).From(InovarDal.DALENSINOBASICO.ExportacaoIGEFE.Schema).Where(InovarDal.DALENSINOBASICO.ExportacaoIGEFE.Columns.Fk_Escola).IsEqualTo(IDEscola).And(InovarDal.DALENSINOBASICO.ExportacaoIGEFE.Columns.Ano).IsEqualTo(Ano).ExecuteDataSet.Tables(0)
        If dtAux.Rows.Count > 0 Then
            idExportacao = dtAux.Rows(0).Try(InovarDal.DALENSINOBASICO.ExportacaoIGEFE.Columns.Pk_ExportacaoIGEFE, 0)
            ' A missing code value reads as "0", which the check below treats the same as having
            ' no row.
            CodEscola = dtAux.Rows(0).Try(InovarDal.DALENSINOBASICO.ExportacaoIGEFE.Columns.CodigoEscolaAgrupamento, "0")
        End If

        Dim Escola As New InovarDal.DALIDENT.Escola(IDEscola)
        'Ver se existe Codigo Escola e Codigo Agrupamento
        If CodEscola = "" OrElse CodEscola = "0" Then
            ' The export record stores no usable code, so the code from the school's
            ' identification record is used instead.
            CodEscola = Escola.CodigoEscola
        End If

        ' When no export record exists, the log query still runs, with 0 as the foreign key.
        Dim LogAplicacoes As List(Of DTOExpPessoalIGEFELOG) = DaLOGExpIGEFE(idExportacao)

        ' The date passed is today's short date in the current culture, not the date of any stored
        ' export.
        Return New DTOExpPessoalIGEFE(idExportacao, CodEscola, Date.Now.ToShortDateString, Ano, alt, 0, LogAplicacoes)
    End Function

    ''' <summary>
    ''' Does the same lookup as DaDadosExportacaoIGEFE but returns only the key. It returns 0 when
    ''' no record exists, and GravaExportacaoIGEFE relies on that 0 to create a new record.
    ''' </summary>
    Private Shared Function DaIdExportacaoIGEFE(IDEscola As Integer, Ano As Integer) As Integer
        Dim dtAux As DataTable = DB.Select(InovarDal.DALENSINOBASICO.ExportacaoIGEFE.Columns.Pk_ExportacaoIGEFE).From(InovarDal.DALENSINOBASICO.ExportacaoIGEFE.Schema).Where(InovarDal.DALENSINOBASICO.ExportacaoIGEFE.Columns.Fk_Escola).IsEqualTo(IDEscola).And(InovarDal.DALENSINOBASICO.ExportacaoIGEFE.Columns.Ano).IsEqualTo(Ano).ExecuteDataSet.Tables(0)
        If dtAux.Rows.Count <> 0 Then
            Return dtAux.Rows(0).Try(InovarDal.DALENSINOBASICO.ExportacaoIGEFE.Columns.Pk_ExportacaoIGEFE, 0)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Reads only the Ficheiro blob of a single log row. DaLOGExpIGEFE skips this column, so the
    ''' ZIP is fetched only when it is downloaded.
    ''' </summary>
    Public Shared Function GetFicheiroLog(pkExportacaoIGEFELog As Integer) As Byte()
        Return DB.Select(ExportacaoIGEFELog.Columns.Ficheiro).From(ExportacaoIGEFELog.Schema).Where(ExportacaoIGEFELog.Columns.Pk_ExportacaoIGEFELog).IsEqualTo(pkExportacaoIGEFELog).ExecuteScalar(Of Byte())()
    End Function

    ''' <summary>
    ''' Reads only the error-report blob of a log row, on demand like GetFicheiroLog.
    ''' </summary>
    Public Shared Function GetFicheiroLogErros(pkExportacaoIGEFELog As Integer) As Byte()
        Return DB.Select(ExportacaoIGEFELog.Columns.RelatorioErros).From(ExportacaoIGEFELog.Schema).Where(ExportacaoIGEFELog.Columns.Pk_ExportacaoIGEFELog).IsEqualTo(pkExportacaoIGEFELog).ExecuteScalar(Of Byte())()
    End Function

    ''' <summary>
    ''' Lists the send attempts of one export, newest first. The two blob columns are not selected;
    ''' CASE expressions report only whether each one is present, which keeps the list query light.
    ''' </summary>
    Public Shared Function DaLOGExpIGEFE(idExportacao As Integer) As List(Of DTOExpPessoalIGEFELOG)
        Dim LstExpIGEFELOG As New List(Of DTOExpPessoalIGEFELOG)

        Dim dtLogIgefe As DataTable = DB.Select(ExportacaoIGEFELog.Columns.Pk_ExportacaoIGEFELog,
                                                ExportacaoIGEFELog.Columns.Fk_ExportacaoIGEFE,
                                                ExportacaoIGEFELog.Columns.VersaoSoftware,
                                                ExportacaoIGEFELog.Columns.NomeFicheiro,
                                                ExportacaoIGEFELog.Columns.EnderecoIP,
                                                ExportacaoIGEFELog.Columns.Utilizador,
                                                ExportacaoIGEFELog.Columns.EnviouFicheiro,
                                                ExportacaoIGEFELog.Columns.EnvioComSucesso,
                                                ExportacaoIGEFELog.Columns.RelatorioEnvioFicheiro,
                                                ExportacaoIGEFELog.Columns.CreatedOn,
                                                "CASE WHEN RelatorioErros IS NULL THEN 0 ELSE 1 END AS TemRelatorioErros", "CASE WHEN Ficheiro IS NULL THEN 0 ELSE 1 END AS TemFicheiro").From(ExportacaoIGEFELog.Schema).
                Where(ExportacaoIGEFELog.Columns.Fk_ExportacaoIGEFE).IsEqualTo(idExportacao).
                OrderDesc(ExportacaoIGEFELog.Columns.CreatedOn).ExecuteDataSet().Tables(0)

        For Each R As DataRow In dtLogIgefe.Rows
            ' Each CASE yields 0 or 1, so comparing with 1 turns it into a Boolean. A missing
            ' value falls back to 0, which means False.
            Dim TemRelErros As Boolean = R.Try("TemRelatorioErros", 0) = 1
            Dim TemFicheiro As Boolean = R.Try("TemFicheiro", 0) = 1
            Dim NomeFicheiro As String = R.Try(ExportacaoIGEFELog.Columns.NomeFicheiro)
            ' A NULL CreatedOn is replaced by 1 Jan 1900 before formatting, so the formatter
            ' always receives a date.
            Dim DataDoEnvio As String = R.Try(Of Date)(ExportacaoIGEFELog.Columns.CreatedOn, New Date(1900, 1, 1)).To_ddmmyyyyhhmmss
            Dim EnviouFicheiro As Boolean = R.Try(Of Boolean)(ExportacaoIGEFELog.Columns.EnviouFicheiro, False)
            Dim EnvioSucesso As Boolean = R.Try(Of Boolean)(ExportacaoIGEFELog.Columns.EnvioComSucesso, False)

            ' Blob contents are not loaded here. Nothing is passed next to each presence flag, and
            ' an empty list is passed as the last argument.
            LstExpIGEFELOG.Add(New DTOExpPessoalIGEFELOG(R.Try(ExportacaoIGEFELog.Columns.Pk_ExportacaoIGEFELog, 0),
                                                    R.Try(ExportacaoIGEFELog.Columns.VersaoSoftware),
                                                    EnviouFicheiro, EnvioSucesso, TemRelErros, Nothing, TemFicheiro, Nothing,
                                                    NomeFicheiro, DataDoEnvio,
                                                    R.Try(ExportacaoIGEFELog.Columns.EnderecoIP),
                                                    R.Try(ExportacaoIGEFELog.Columns.Utilizador),
                                                    R.Try(ExportacaoIGEFELog.Columns.RelatorioEnvioFicheiro),
                                                           New List(Of DTOExpPIGEFELogPessoalEnviado)))
        Next

        Return LstExpIGEFELOG
    End Function

    ''' <summary>
    ''' Inserts or updates the single export record for a school and year, and returns its primary
    ''' key.
    ''' </summary>
    Public Shared Function GravaExportacaoIGEFE(IDEscola As Integer, Ano As Integer, CodigoEscolaAgrup As String, LogUtilizadorIP As String) As Integer
        Dim idExportacao As Integer = DaIdExportacaoIGEFE(IDEscola, Ano)
        ' With key 0 from DaIdExportacaoIGEFE the record object starts as new, so Save inserts.
        ' Otherwise it is loaded from the existing row and Save updates it.
        Dim Exportacao As New InovarDal.DALENSINOBASICO.ExportacaoIGEFE(idExportacao)
        Exportacao.Fk_Escola = IDEscola
        Exportacao.Ano = Ano
        Exportacao.CodigoEscolaAgrupamento = CodigoEscolaAgrup
        If Exportacao.IsNew Then

        End If
        Exportacao.Save(LogUtilizadorIP)
        ' When the object reports that it is not new after saving, a separate UPDATE by key stamps
        ' ModifiedOn as a "yyyyMMdd HH:mm:ss.fff" string, together with ModifiedBy.
        If Not Exportacao.IsNew Then
            DB.Update(Of InovarDal.DALENSINOBASICO.ExportacaoIGEFE)().Set(InovarDal.DALENSINOBASICO.ExportacaoIGEFE.Columns.ModifiedOn).EqualTo(Now.ToString("yyyyMMdd HH:mm:ss.fff")).Set(InovarDal.DALENSINOBASICO.ExportacaoIGEFE.Columns.ModifiedBy).EqualTo(LogUtilizadorIP _
                 ).Where(InovarDal.DALENSINOBASICO.ExportacaoIGEFE.Columns.Pk_ExportacaoIGEFE).IsEqualTo(Exportacao.Pk_ExportacaoIGEFE).Execute()


        End If
        Return Exportacao.Pk_ExportacaoIGEFE
    End Function
    ''' <summary>
    ''' Always inserts a new log row, because the object is created with key 0, and returns its key.
    ''' Each send attempt therefore adds a row rather than replacing one.
    ''' </summary>
    Public Shared Function GravaExportacaoIGEFELOG(IDExportacao As Integer, VersaoSoftware As String,
                                                EnviouFicheiro As Boolean, FicheiroEnviadoComSucesso As Boolean,
                                                PDFErros As Byte(), RelatorioEnvioFicheiro As String,
                                                FicheiroZIP As Byte(), NomeFicheiroZIP As String,
                                                EnderecoIP As String, Utilizador As String, LogUtilizadorIP As String) As Integer
        Dim logExportacao As New InovarDal.DALENSINOBASICO.ExportacaoIGEFELog(0)
        logExportacao.Fk_ExportacaoIGEFE = IDExportacao
        logExportacao.VersaoSoftware = VersaoSoftware
        logExportacao.EnviouFicheiro = EnviouFicheiro
        logExportacao.EnvioComSucesso = FicheiroEnviadoComSucesso
        ' The blobs are assigned only when provided. Otherwise their columns stay NULL, and
        ' DaLOGExpIGEFE then reports TemRelatorioErros or TemFicheiro as False.
        If PDFErros IsNot Nothing Then
            logExportacao.RelatorioErros = PDFErros
        End If
        logExportacao.RelatorioEnvioFicheiro = RelatorioEnvioFicheiro
        If FicheiroZIP IsNot Nothing Then
            logExportacao.Ficheiro = FicheiroZIP
        End If
        logExportacao.NomeFicheiro = NomeFicheiroZIP
        logExportacao.EnderecoIP = EnderecoIP
        logExportacao.Utilizador = Utilizador
        logExportacao.Save(LogUtilizadorIP)
        Return logExportacao.Pk_ExportacaoIGEFELog
    End Function
    ''' <summary>
    ''' Builds the package straight from Exportacao's JSON getters. Unlike EnviarFicheiros, it runs
    ''' no student identification or NIF checks and calls no remote service.
    ''' </summary>
    Public Shared Function GerarZip(IDEscola As Integer, dataExp As Date, versaoSoftware As String, codigoEscola As Integer, anoEconomico As Integer,
                                    anoLetivoText As String, FichAlunos As Boolean, FichPlano As Boolean,
                                    FichTurmaSala As Boolean, FichProfessor As Boolean, FichAlunosFinalistas As Boolean, LogUtilizadorIP As String, SW As String) As Byte()
        Dim UploadIGEFEService As New FicheiroIGEFEService
        Dim export As New ExportacaoIGEFE.Exportacao(anoEconomico, codigoEscola.ToString, Now, versaoSoftware, InovarServices.SubSistema.TemProfissional(False), InovarServices.SubSistema.TemRecorrente, InovarServices.SubSistema.TemEfa, SW)
        If (FichAlunos Or FichPlano Or FichProfessor Or FichTurmaSala) Then
            Dim valida As Boolean = String.IsNullOrWhiteSpace(ValidaEscolasAExportar(export))
        End If
        'Cria o pacote(ficheiro/ZIP)
        Using outputStream As New System.IO.MemoryStream()
            Using zip = New ZipOutputStream(outputStream)
                'Set the output stream to not close after the using block
                zip.IsStreamOwner = False
                ' Define the level of compression: 0 means storage only
                ' whereas 9 means maximum compression.
                zip.SetLevel(9)
                'Get Ficheiro em JSON

                If (FichAlunos) Then
                    ' Each flag adds its entry independently, so any combination of files,
                    ' including none, yields a valid ZIP.
                    AddAsJsonToZip(zip, export.GetAluno_JSON, NOMEFICHEIRO_Alunos)
                End If
                If (FichPlano) Then
                    AddAsJsonToZip(zip, export.GetPlanoCurricular_JSON, NOMEFICHEIRO_PlanoCurricular)
                End If
                If (FichProfessor) Then
                    AddAsJsonToZip(zip, export.GetProfessor_JSON, NOMEFICHEIRO_Professor)
                End If
                If (FichTurmaSala) Then
                    AddAsJsonToZip(zip, export.GetTurmaSala_JSON, NOMEFICHEIRO_TurmaSala)
                End If
                If (FichAlunosFinalistas) Then
                    ' The first four characters of anoLetivoText are taken as the start year and
                    ' converted implicitly to Integer. For example, "2023/2024" gives 2023.
                    Dim alunosFinalistas As List(Of PEsc) = GetFinalistasSecundario(Left(anoLetivoText, 4))
                    ' Right(…, 2) keeps the last two digits of the start year, so "2023" gives
                    ' anoCurto 23.
                    Dim anoCurto As Integer = Right(Left(anoLetivoText, 4), 2)
                    ' Concatenation, not addition: 23 & 24 gives the text "2324".
                    Dim AnoLetivoTxt As String = anoCurto & (anoCurto + 1)
                    ' A school code whose text starts with 8 or 9 is zeroed and then written as
                    ' "000000". For example, 912345 becomes "000000" and 401234 is kept.
                    ' codigoEscola is ByVal, so only this call sees the change.
                    If codigoEscola.ToString.StartsWith("8") OrElse codigoEscola.ToString.StartsWith("9") Then
                        codigoEscola = 0
                    End If
                    Dim finalistasJs As New IgefeLIB.Models.AlunosFinalistas(Now, versaoSoftware, SW, If(codigoEscola = 0, "000000", codigoEscola.ToString), AnoLetivoTxt, alunosFinalistas)
                    AddAsJsonToZip(zip, finalistasJs.ToJson, NOMEFICHEIRO_AlunosFinalistas)
                End If
                ' Finish writes the ZIP central directory. The archive in the MemoryStream is not
                ' readable until this has run.
                zip.Finish()

            End Using
            ' ToArray still works on a closed MemoryStream, so reading the bytes after Close
            ' returns the complete archive.
            outputStream.Close()
            Return outputStream.ToArray()
        End Using
    End Function
    ''' <summary>
    ''' A Nothing string adds no entry. UTF8Encoding.GetBytes emits no byte-order mark, so each
    ''' entry starts directly with the JSON text.
    ''' </summary>
    Private Shared Sub AddAsJsonToZip(zip As ZipOutputStream, json As String, filename As String)

        If (Not json Is Nothing) Then
            'Get Bytes de json
            Dim arrayfile As Byte() = New UTF8Encoding().GetBytes(json)
            AddFileToZip(zip, arrayfile, filename)
        End If
    End Sub
    ''' <summary>
    ''' Returns a tuple of (all messages joined by new lines, overall success, ZIP bytes). Both
    ''' validation failures return early with success False and Nothing for the bytes, before
    ''' anything is sent.
    ''' </summary>
    Public Shared Function EnviarFicheiros(ID_Escola As Integer, dataExp As Date, versaoSoftware As String, codigoEscola As Integer,
                                           anoEconomico As Integer, anoLetivoText As String,
                                           FichAlunos As Boolean, FichPlano As Boolean, FichProfessor As Boolean,
                                           FichTurmaSala As Boolean, FichAlunosFinalistas As Boolean,
                                           NomeFicheiroZIP As String, utilizadorLog As String, software As String) As Tuple(Of String, Boolean, Byte())
        Dim result As Tuple(Of String, Boolean, Byte())
        Dim Mensagens As New StringBuilder()
        Dim igefeMngr As New IgefeLIB.Services.AlunosManager()
        Dim Msg As String = ""
        ' Enviado controls the plan, teacher and class/room sends. It becomes True only inside the
        ' student block, so when FichAlunos is False those three files are neither sent nor
        ' zipped.
        Dim Enviado As Boolean = False
        ' Sucesso starts True and each reply can only turn it False. Once it is False, later
        ' replies are not checked, so the first failing send decides the result.
        Dim Sucesso As Boolean = True


        Dim export As New Exportacao(anoEconomico, codigoEscola.ToString, Now, versaoSoftware, InovarServices.SubSistema.TemProfissional(False), InovarServices.SubSistema.TemRecorrente, InovarServices.SubSistema.TemEfa, software)

        'Cria o pacote(ficheiro/ZIP)
        Using outputStream As New System.IO.MemoryStream()
            Using zip = New ZipOutputStream(outputStream)

                'Set the output stream to not close after the using block
                zip.IsStreamOwner = False
                ' Define the level of compression: 0 means storage only
                ' whereas 9 means maximum compression.
                zip.SetLevel(9)
                If (FichAlunos) Then
                    Dim alunosJs As ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Aluno = export.GetAluno()
                    ' Flattens every school's students and keeps those whose p_dis list is empty,
                    ' meaning they have no identification document or NIF. Any such student stops
                    ' the export and is listed as "n_proc - nome".
                    Dim alunosSemIdent = alunosJs.p_esc.SelectMany(Function(x) x.p_alns).ToList.FindAll(Function(x) Not x.p_dis.Any)
                    If alunosSemIdent.Count > 0 Then
                        Mensagens.AppendLine("Não é possível gerar o ficheiro devido ao(s) seguinte(s) aluno(s) não terem tipo/número de identificação ou NIF preenchido:")
                        alunosSemIdent.ForEach(Sub(x) Mensagens.AppendLine(x.n_proc & " - " & x.nome))
                        result = New Tuple(Of String, Boolean, Byte())(Mensagens.ToString(), False, Nothing)
                        Return result
                    End If

                    ' Maps student name to NIF. Students who share a name overwrite one another,
                    ' so the duplicate check below compares names, not individual students.
                    Dim dict As New Dictionary(Of String, String)
                    alunosJs.p_esc.SelectMany(Function(x) x.p_alns).ToList.ForEach(Sub(x)
                                                                                       Dim nif As EXP_Aluno_IGEFE.PDi = x.p_dis.FirstOrDefault(Function(f) f.di = "NIF")
                                                                                       If Not nif Is Nothing Then
                                                                                           dict(x.nome) = nif.n_di
                                                                                       End If
                                                                                   End Sub)
                    Dim nifsDistintos = dict.Values.Distinct()
                    ' Fewer distinct NIFs than names means two names share a NIF. For example,
                    ' {A:111, B:111, C:222} has three keys but two distinct values.
                    If dict.Count <> nifsDistintos.Count Then
                        Dim listDup As New List(Of String)
                        Dim alunosNifRepetido As New List(Of String)
                        ' A name is reported only when its NIF has already been seen, and then
                        ' every holder of that NIF is appended. With A, B and C all on 111, A only
                        ' records 111, then B and C each append all three pairs, giving six lines.
                        For Each key In dict.Keys
                            If listDup.Contains(dict(key)) Then
                                Dim alunosComNif = dict.Where(Function(x) x.Value = dict(key)).ToList()
                                For Each x As KeyValuePair(Of String, String) In alunosComNif
                                    alunosNifRepetido.Add(x.Key & " » " & x.Value)
                                Next
                            End If
                            listDup.Add(dict(key))
                        Next
                        Mensagens.AppendLine("Foram detetados alunos diferentes com o mesmo NIF.")
                        Mensagens.AppendLine("A lista desses alunos pode ser consultada em Validações » Validação de NIF do Aluno." + vbNewLine)
                        If alunosNifRepetido.Count > 0 Then
                            Mensagens.AppendLine(String.Join(vbNewLine, alunosNifRepetido))
                        End If
                        result = New Tuple(Of String, Boolean, Byte())(Mensagens.ToString(), False, Nothing)
                        Return result
                    End If

                    ' Preparation returns the student set that is actually sent, which replaces
                    ' alunosJs. Its errors go into the messages but do not stop the send.
                    Dim resAl = ExportacaoIGEFE.EXP_Aluno_IGEFE_Preparacao.PreExportacao.SendNewStudents(alunosJs)
                    alunosJs = resAl.alunos
                    If Not String.IsNullOrEmpty(resAl.erroNoTry) Then
                        Mensagens.AppendLine("Erros de preparação de envio de alunos:")
                        Mensagens.AppendLine(resAl.erroNoTry)
                    ElseIf resAl.erros.Any Then
                        Mensagens.AppendLine("Erros de preparação de envio de alunos:")
                        resAl.erros.ForEach(Sub(x) Mensagens.AppendLine(x))
                    End If
                    ' Set unconditionally once preparation returns, so the following If is always
                    ' entered on this path.
                    Enviado = True

                    If (Enviado) Then
                        Dim alJsonToFile As String = alunosJs.ToJson

                        Try
                            ' Informative only: it counts distinct n_proc values across schools,
                            ' so a student listed in two schools counts once. Any exception is
                            ' swallowed so that counting can never block the send.
                            Dim alCount = alunosJs.p_esc.SelectMany(Function(esc) esc.p_alns, Function(esc, a) a.n_proc).Distinct.Count
                            Mensagens.AppendLine("Ficheiro gerado com " & alCount & " alunos.")
                        Catch ex As Exception
                        End Try

                        ' The reply text in Msg is appended, and success means that text contains
                        ' "STATUS: OK".
                        igefeMngr.EnviarAlunos(alJsonToFile, Msg)
                        Mensagens.AppendLine(Msg)
                        If Sucesso Then
                            Sucesso = Msg.Contains("STATUS: OK")
                        End If
                        ' The JSON is added to the ZIP even when the reply is not OK, so the
                        ' package holds exactly what was posted.
                        AddAsJsonToZip(zip, alJsonToFile, NOMEFICHEIRO_Alunos)
                    End If


                End If

                If (FichPlano) Then

                    If (Enviado) Then
                        ' Plan data is read only at this point, after the student send, and is
                        ' counted by distinct course code across all schools and cycles.
                        Dim plncrrJs As ExportacaoIGEFE.EXP_PlanoCurricular_IGEFE.JS_PlanoCurricular = export.GetPlanoCurricular()
                        Dim planoJsonToFile As String = plncrrJs.ToJson

                        Try
                            Dim planCount = plncrrJs.p_esc.SelectMany(Function(esc) esc.p_ccl, Function(esc, c) New With {esc, c}).SelectMany(Function(a) a.c.p_crs, Function(a, cc) cc.cod_crs).Distinct.Count
                            Mensagens.AppendLine("Ficheiro gerado com " & planCount & " planos curriculares.")
                        Catch ex As Exception
                        End Try

                        ' Msg is reset so that the earlier student reply is not reported, or
                        ' tested, a second time.
                        Msg = ""
                        igefeMngr.EnviarPlanosCurriculares(planoJsonToFile, Msg)
                        Mensagens.AppendLine(Msg)
                        If Sucesso Then
                            Sucesso = Msg.Contains("STATUS: OK")
                        End If
                        AddAsJsonToZip(zip, planoJsonToFile, NOMEFICHEIRO_PlanoCurricular)
                    End If
                End If
                If (FichProfessor) Then
                    If (Enviado) Then
                        Dim profJs = export.GetProfessor()
                        Dim profJsonToFile As String = profJs.ToJson

                        Try
                            ' Teachers are counted by distinct NIF across all schools.
                            Dim profCount = profJs.p_esc.SelectMany(Function(esc) esc.p_prfs, Function(esc, p) p.nif).Distinct.Count
                            Mensagens.AppendLine("Ficheiro gerado com " & profCount & " professores.")
                        Catch ex As Exception
                        End Try

                        Msg = ""
                        igefeMngr.EnviarProfessores(profJsonToFile, Msg)
                        Mensagens.AppendLine(Msg)
                        If Sucesso Then
                            Sucesso = Msg.Contains("STATUS: OK")
                        End If
                        AddAsJsonToZip(zip, profJsonToFile, NOMEFICHEIRO_Professor)
                    End If
                End If
                If (FichTurmaSala) Then
                    If (Enviado) Then
                        Dim tsJs = export.GetTurmaSala()
                        Dim tsJsonToFile As String = tsJs.ToJson

                        Try
                            ' Classes/rooms are counted by their distinct c_trm_sl code.
                            Dim tsCount = tsJs.p_esc.SelectMany(Function(esc) esc.p_trm_sl, Function(esc, t) t.c_trm_sl).Distinct.Count
                            Mensagens.AppendLine("Ficheiro gerado com " & tsCount & " turmas/salas.")
                        Catch ex As Exception
                        End Try

                        Msg = ""
                        igefeMngr.EnviarTurmasSalas(tsJsonToFile, Msg)
                        Mensagens.AppendLine(Msg)
                        If Sucesso Then
                            Sucesso = Msg.Contains("STATUS: OK")
                        End If
                        AddAsJsonToZip(zip, tsJsonToFile, NOMEFICHEIRO_TurmaSala)
                    End If
                End If
                If (FichAlunosFinalistas) Then
                    ' When the student file was not sent, preparation still runs so its errors
                    ' reach the messages. Its returned students are discarded, because finalists
                    ' come from GetFinalistasSecundario.
                    If Not Enviado Then
                        Dim resAl = ExportacaoIGEFE.EXP_Aluno_IGEFE_Preparacao.PreExportacao.SendNewStudents(export.GetAluno())
                        If Not String.IsNullOrEmpty(resAl.erroNoTry) Then
                            Mensagens.AppendLine("Erros de preparação de envio de alunos:")
                            Mensagens.AppendLine(resAl.erroNoTry)
                        ElseIf resAl.erros.Any Then
                            Mensagens.AppendLine("Erros de preparação de envio de alunos:")
                            resAl.erros.ForEach(Sub(x) Mensagens.AppendLine(x))
                        End If
                    End If

                    ' Same year and school-code handling as in GerarZip. For example, "2023/2024"
                    ' gives start year 2023 and AnoLetivoTxt "2324", and a code starting with 8 or
                    ' 9 is sent as "000000".
                    Dim alunosFinalistas As List(Of PEsc) = GetFinalistasSecundario(Left(anoLetivoText, 4))
                    Dim anoCurto As Integer = Right(Left(anoLetivoText, 4), 2)
                    Dim AnoLetivoTxt As String = anoCurto & (anoCurto + 1)
                    If codigoEscola.ToString.StartsWith("8") OrElse codigoEscola.ToString.StartsWith("9") Then
                        codigoEscola = 0
                    End If

                    Dim finalistasJs As New IgefeLIB.Models.AlunosFinalistas(Now, versaoSoftware, software, If(codigoEscola = 0, "000000", codigoEscola.ToString), AnoLetivoTxt, alunosFinalistas)
                    Dim finalistasJsToFile As String = finalistasJs.ToJson

                    Try
                        ' Finalists are counted by distinct cod_al_me across all schools.
                        Dim finalistasCount = alunosFinalistas.SelectMany(Function(esc) esc.p_alns, Function(esc, a) a.cod_al_me).Distinct.Count
                        Mensagens.AppendLine("Ficheiro gerado com " & finalistasCount & " alunos.")
                    Catch ex As Exception
                    End Try

                    ' A separate AlunosManager instance sends the finalists. Besides "STATUS: OK",
                    ' the finalist-specific confirmation text also counts as success.
                    Msg = New IgefeLIB.Services.AlunosManager().SetAlunosFinalistas(finalistasJs, False).Msg
                    Mensagens.AppendLine(Msg)
                    If Sucesso Then
                        Sucesso = Msg.Contains("STATUS: OK") OrElse Msg.Contains("Alunos finalistas processados com sucesso")
                    End If
                    AddAsJsonToZip(zip, finalistasJsToFile, NOMEFICHEIRO_AlunosFinalistas)
                End If

                zip.Finish()

            End Using
            outputStream.Close()
            ' School-code validation runs after all sends. Its text is appended at the end and
            ' never changes Sucesso or the ZIP.
            If FichAlunos OrElse FichPlano OrElse FichProfessor OrElse FichTurmaSala OrElse FichAlunosFinalistas Then
                Msg = ""
                Msg = ValidaEscolasAExportar(export)
                If Not String.IsNullOrWhiteSpace(Msg) Then
                    Mensagens.AppendLine(Msg)
                End If
            End If
            ' The bytes are read after Finish and Close, so they form the complete archive.
            result = New Tuple(Of String, Boolean, Byte())(Mensagens.ToString(), Sucesso, outputStream.ToArray())
        End Using
        Return result

    End Function

    ''' <summary>
    ''' Builds an Exportacao for the current time with the shared version and software values, then
    ''' delegates to the other overload.
    ''' </summary>
    Public Shared Function ValidaEscolasAExportar(codigoEscola As Integer, anoEconomico As Integer) As String

        Return ValidaEscolasAExportar(New ExportacaoIGEFE.Exportacao(anoEconomico, codigoEscola.ToString, Now, SharedVars.Versao, InovarServices.SubSistema.TemProfissional(False), InovarServices.SubSistema.TemRecorrente, InovarServices.SubSistema.TemEfa, SharedVars.Software))

    End Function
    ''' <summary>
    ''' Returns "" when there is nothing to report, so callers can test the result with
    ''' IsNullOrWhiteSpace. Otherwise it prefixes a heading line.
    ''' </summary>
    Public Shared Function ValidaEscolasAExportar(exportador As ExportacaoIGEFE.Exportacao) As String
        Dim msg As String = exportador.ValidaCodigosEscola
        If Not String.IsNullOrWhiteSpace(msg) Then
            Return String.Concat("Validação de escolas IGEFE:", Environment.NewLine, msg)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Always returns a ValidationResult constructed with True. Whether the send worked shows only
    ''' in the message text and in the stored log row.
    ''' </summary>
    Public Shared Function EnviarFinalistasSecundario(idEscola As Integer, codEscola As String, anoLetivo As Integer, nomeSoftware As String, versaoSoftware As String, utilizadorParaLog As String, user As String, ip As String) As InovarServices.ValidationResult

        Dim enviou As Boolean = False
        Dim sucesso As Boolean = False

        Dim bDados As Byte() = Nothing
        Dim bRelatorio As Byte() = Nothing

        Dim _log As New ExportacaoFinalistasIGEFELog()

        ' Two-digit start year followed by two-digit end year. For example, 2023 gives "23" +
        ' "24", which is "2324".
        Dim anoLetivoTxt As String = $"{anoLetivo.ToString().Substring(2, 2)}{(anoLetivo + 1).ToString().Substring(2, 2)}"

        Dim finalistas As List(Of PEsc) = GetFinalistasSecundario(anoLetivo)

        Dim relatorio As New List(Of String)

        'CONSTROEM O FICHEIRO JSON
        Dim finalistasJs As New IgefeLIB.Models.AlunosFinalistas(Now, versaoSoftware, nomeSoftware, codEscola, anoLetivoTxt, finalistas)

        'ENVIO DOS DADOS PARA A IGEFE
        Try
            Dim alunosManager As New IgefeLIB.Services.AlunosManager()
            ' enviou comes from the result's Success flag, while sucesso is decided by finding
            ' "STATUS: OK" in the reply text.
            Dim respostaAlunos As Models.Resultado(Of Models.RespostaEnvio) = alunosManager.SetAlunosFinalistas(finalistasJs, False)
            enviou = respostaAlunos.Success
            sucesso = respostaAlunos.Msg.Contains("STATUS: OK")
            relatorio.Add(respostaAlunos.Msg)
            ' On success, a line with the number of distinct cod_al_me values is added to the
            ' report.
            If sucesso Then
                Dim nAlunos = finalistasJs.p_esc.SelectMany(Function(esc) esc.p_alns, Function(esc, a) a.cod_al_me).Distinct.Count
                relatorio.Add($"Dados enviados com {nAlunos} alunos.")
                relatorio.Add(respostaAlunos.Msg)
            End If

            ' The whole reply is serialized with Newtonsoft.Json and kept as UTF-8 bytes in
            ' RelatorioEnvio.
            If respostaAlunos IsNot Nothing Then
                Dim strJson As String = JsonConvert.SerializeObject(respostaAlunos)
                If Not String.IsNullOrEmpty(strJson) Then
                    bRelatorio = Text.Encoding.UTF8.GetBytes(strJson)
                End If
            End If
        Catch ex As Exception
            ' Any exception marks the attempt as neither sent nor successful and stores the full
            ' exception text, but the log row is still written below.
            enviou = False
            sucesso = False
            _log.Erro = $"ERRO LOG: {ex.ToString()}"
        End Try
        _log.IdEscola = idEscola
        _log.AnoLetivo = anoLetivo
        _log.VersaoSoftware = versaoSoftware
        _log.Enviou = enviou
        _log.EnviouComSucesso = sucesso
        Dim relatorioStr As String = String.Join(vbNewLine, relatorio)
        _log.RelatorioEnvioFicheiro = relatorioStr

        ' bDados first holds the raw JSON and is then replaced by a ZIP with a single entry, so
        ' the log stores the compressed package, not the plain JSON.
        If finalistasJs IsNot Nothing Then
            Dim strJson As String = JsonConvert.SerializeObject(finalistasJs)
            If Not String.IsNullOrEmpty(strJson) Then
                bDados = Text.Encoding.UTF8.GetBytes(strJson)

                Using outputStream As New System.IO.MemoryStream()
                    Using zip = New ZipOutputStream(outputStream)
                        'Set the output stream to not close after the using block
                        zip.IsStreamOwner = False
                        ' Define the level of compression: 0 means storage only
                        ' whereas 9 means maximum compression.
                        zip.SetLevel(9)
                        AddFileToZip(zip, bDados, NOMEFICHEIRO_AlunosFinalistas)
                        zip.Finish()
                    End Using
                    outputStream.Close()
                    bDados = outputStream.ToArray()
                End Using
            End If
        End If
        _log.Dados = bDados

        _log.RelatorioEnvio = bRelatorio

        ' criadoPor is built from user and ip and is passed to Insert as the creator stamp.
        Dim criadoPor As String = InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, ip, 250)
        _log.Utilizador = utilizadorParaLog
        _log.IP = ip
        ' Insert failures are swallowed, so the caller gets the same result whether or not the log
        ' row was stored.
        Using dbAlunos As IDbConnection = AlunosDataConnection.DBFactory.OpenDbConnection()
            Try
                dbAlunos.Insert(_log, criadoPor)
            Catch ex As Exception
            End Try
        End Using

        ' The message says "erros" whenever the reply lacked "STATUS: OK", including after an
        ' exception.
        Dim sucessoParaMsg As String = $"Operação concluída com {If(Not sucesso, "erros", "sucesso")}"
        Return New InovarServices.ValidationResult(True, sucessoParaMsg)
    End Function

    ''' <summary>
    ''' Merges the regular rows with the professional rows, the latter only when that subsystem
    ''' exists, and returns one PEsc per school code, each with its finalist entries.
    ''' </summary>
    Public Shared Function GetFinalistasSecundario(anoLectivo As Integer) As List(Of PEsc)
        Dim listaRet As New List(Of PEsc)

        Dim listaAlunos As New List(Of FinalistaSecundario)
        listaAlunos.AddRange(GetAlunosRegular(anoLectivo))
        If InovarServices.SubSistema.TemProfissional(False) Then listaAlunos.AddRange(GetAlunosProfissional(anoLectivo))
        If listaAlunos Is Nothing Then Return listaRet

        ' Grouping happens after the merge, so a school code present in both databases yields a
        ' single PEsc.
        For Each g In listaAlunos.GroupBy(Function(x) x.CodigoEscola)
            Dim finalistas As List(Of PAln) = New List(Of PAln)
            Dim escola As String = g.FirstOrDefault().CodigoEscola
            Dim idsConcluidos As New List(Of String)
            For Each a In g.OrderByDescending(Function(x) x.Concluiu)
                Dim codIgefe As String = a.IdIgefe
                ' Empty ids, such as those cleared by DeleteIDIGEFE, pass the SQL NULL filter and
                ' are dropped here.
                If codIgefe = "" Then Continue For
                Dim concluiu As Boolean = a.Concluiu = 1
                ' Concluded rows come first, and only a concluded row blocks later rows for the
                ' same id. For example, rows (X,0),(X,1),(X,0) give one concluded entry.
                If idsConcluidos.Contains(codIgefe) Then Continue For
                If concluiu Then idsConcluidos.Add(codIgefe)
                ' Rows that are not concluded are never deduplicated. With no concluded row,
                ' (X,0),(X,0) produce two non-concluded entries for X.
                finalistas.Add(New PAln(codIgefe, concluiu))
            Next
            ' A school whose rows all have empty ids still gets a PEsc, with an empty student
            ' list.
            listaRet.Add(New PEsc With {.esc = escola, .p_alns = finalistas})
        Next

        Return listaRet
    End Function
    ''' <summary>
    ''' The property names match the column aliases of both queries, so ToTypedList can map the
    ''' rows. Concluiu holds the 0 or 1 produced by each query's CASE.
    ''' </summary>
    Private Class FinalistaSecundario
        Public Property CodigoEscola As String
        Public Property IdIgefe As String
        Public Property Concluiu As Integer
        Public Property NumeroProcesso As Integer
        Public Property IdAluno As Integer
    End Class
    ''' <summary>
    ''' Reads regular-track candidates for one school year and FK_Ano values 14, 15 and 16. Concluiu
    ''' is 1 only when the matching evaluation row has FK_AvaliacaoMatricula 3.
    ''' </summary>
    Private Shared Function GetAlunosRegular(anoLetivo As Integer) As List(Of FinalistaSecundario)
        Dim listaRet As New List(Of FinalistaSecundario)

        Dim cmd As String
        ' The identification and school tables sit in another database whose name GetBdName
        ' supplies, so the query joins across databases. DISTINCT removes repeats that come from
        ' multiple enrolment lines.
        cmd = "select distinct e.CodigoEscola CodigoEscola, a.id_igefe IdIgefe, " &
                "(case when av.FK_AvaliacaoMatricula = 3 then 1 else 0 end) Concluiu, a.NumeroProcesso NumeroProcesso, a.PK_IdentAluno IdAluno " &
                "from M_Matricula m " &
                "join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " &
                "join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
                "join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
                "join M_Turma t on oc.FK_Turma = PK_Turma " &
                "join M_AvaliacaoMatriculaTurma av on oc.FK_Turma = av.FK_Turma and PK_Matricula = av.FK_Matricula " &
                "join " & GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno a on FK_Aluno = PK_IdentAluno " &
                "join " & GetBdName(BdItem.Ident) & ".dbo.D_EscolasAgrupamento e on t.FK_Escola = PK_EscolaAgrupamento " &
                "where AnoLectivo = @anoLetivo " &
                "and t.FK_Ano in (14, 15, 16) " &
                "and a.id_igefe Is Not Null "

        ' The year is passed as a SQL parameter. A Nothing table yields an empty list, not an
        ' exception.
        Dim dt = Q(BdItem.Regular, cmd, Parameter("anoLetivo", anoLetivo))
        If dt Is Nothing Then Return listaRet

        Return dt.ToTypedList(Of FinalistaSecundario)()
    End Function

    ''' <summary>
    ''' Reads professional-track candidates for FK_Ano 16 only. A student counts as concluded when
    ''' MediaCurso is above 0, and a NULL MediaCurso is treated as 0.
    ''' </summary>
    Private Shared Function GetAlunosProfissional(anoLectivo As Integer) As List(Of FinalistaSecundario)
        Dim listaRet As New List(Of FinalistaSecundario)

        Dim cmd As String
        ' Joining M_Habilitacao keeps only enrolments that have a habilitation row. This query
        ' reaches the school through t.FK_EscolaAgrupamento, whereas the regular query uses
        ' t.FK_Escola.
        cmd = "select distinct e.CodigoEscola CodigoEscola, a.id_igefe IdIgefe, " &
                "(case when ISNULL(MediaCurso, 0) > 0 then 1 else 0 end) Concluiu, a.NumeroProcesso NumeroProcesso, a.PK_IdentAluno IdAluno " &
                "from M_Turma t " &
                "join M_OfertaCurricular oc on FK_Turma = PK_Turma " &
                "join M_OfertaTurno ot on FK_OfertaCurricular = PK_OfertaCurricular " &
                "join M_LinhaMatricula lm on FK_OfertaTurno = PK_OfertaTurno " &
                "join M_Matricula m on PK_Matricula = lm.FK_Matricula " &
                "join M_Habilitacao on PK_Matricula = M_Habilitacao.FK_Matricula " &
                "join " & GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno a on m.FK_Aluno = PK_IdentAluno " &
                "join " & GetBdName(BdItem.Ident) & ".dbo.D_EscolasAgrupamento e on t.FK_EscolaAgrupamento = PK_EscolaAgrupamento " &
                "where AnoLectivo = @anoLectivo " &
                "and t.FK_Ano = 16 " &
                "and a.id_igefe Is Not Null "

        ' Runs against the professional database with its own parameter name. A Nothing table
        ' yields an empty list.
        Dim dt = Q(BdItem.Profissional, cmd, Parameter("anoLectivo", anoLectivo))
        If dt Is Nothing Then Return listaRet

        Return dt.ToTypedList(Of FinalistaSecundario)()
    End Function

    ''' <summary>
    ''' Returns the finalist send logs for one school and year, excluding rows with a DeletedOn
    ''' value. The connection is opened and disposed per call.
    ''' </summary>
    Public Shared Function GetLogEnvioFinalistasSecundario(idEscola As Integer, anoLetivo As Integer) As List(Of ExportacaoFinalistasIGEFELog)
        Using dbAlunos As IDbConnection = AlunosDataConnection.DBFactory.OpenDbConnection()
            Return dbAlunos.SqlList(Of ExportacaoFinalistasIGEFELog)(dbAlunos.CreateExpression(Of ExportacaoFinalistasIGEFELog)().Select().Where(Function(x) x.DeletedOn = Nothing AndAlso x.AnoLetivo = anoLetivo AndAlso x.IdEscola = idEscola).ToSelectStatement())
        End Using
    End Function
    ''' <summary>
    ''' Writes one entry stamped with the current time, at the compression level the caller set.
    ''' Nothing bytes add no entry, and CloseEntry finishes the entry so the next PutNextEntry
    ''' starts cleanly.
    ''' </summary>
    Private Shared Sub AddFileToZip(zip As ZipOutputStream, bfile As Byte(), filename As String)
        If (bfile IsNot Nothing) Then

            Dim fileEntry As New ZipEntry(filename)
            fileEntry.DateTime = DateTime.Now

            zip.PutNextEntry(fileEntry)

            zip.Write(bfile, 0, bfile.Length)
            zip.CloseEntry()

        End If
    End Sub
#End Region
End Class
