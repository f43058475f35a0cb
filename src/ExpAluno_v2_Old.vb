' Builds the two export payloads for one school year: a student identity document (JS_Aluno_v2)
' and an enrolment document grouped by school (JS_Matricula_v2). GetDataSource first flattens
' regular enrolments (App 2) into registo objects, one per enrolment line and discipline, and adds
' professional ones (App 1) when SharedVars.temProfissional is set. Each row carries guardian
' data, situation codes and grades gathered from several queries into dictionaries and lookups
' keyed by ids or by '#'-joined strings. Generate then preloads student, postal, nationality,
' class-code and consent lookups and walks the rows school by school and student by student,
' emitting each student at most once. Both methods read SharedVars, so its year, dates and flags
' must be set before Generate runs.
Imports ExportacaoIGEFE.EXP_Aluno_IGEFE
Imports IgefeLIB
Imports IgefeLIB.Services
Imports InovarDal
Imports InovarDal.DALIDENT
Imports InovarDal.DataAcessFactorys
Imports InovarDal.IdentOrmModel
Imports InovarMais.Core
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Shared
Imports InovarProfissionalDAL.DAL
Imports InovarServices
Imports InovarServices.DALDTOs
Imports InovarServices.EnsinoBasico
Imports InovarServices.GLOBAL_
Imports ServiceStack.Text
Imports SubSonic

Public Class ExpAluno_v2_Old

    ''' <summary>
    ''' Type codes for the contact entries. TelefoneResidencia and Telemovel tag both student and
    ''' guardian phones, and Email tags only the student's address.
    ''' </summary>
    Private TelefoneResidencia As String = "TLF_RES"
    Private TelefoneEmprego As String = "TLF_EMP"
    Private Telemovel As String = "TLM"
    Private Email As String = "EML"
    ''' <summary>
    ''' Evaluation type codes. Every grade in this class gets Quantitativa when IsNumeric accepts
    ''' its text and Qualitativa otherwise, so "14" becomes QTA and "Bom" becomes QLA.
    ''' </summary>
    Private Qualitativa As String = "QLA"
    Private Quantitativa As String = "QTA"


    ''' <summary>
    ''' Returns the student document and the enrolment document, in that order, with the same header
    ''' values. A student reaches either list only after passing the identification-document check
    ''' and having at least one class with a discipline, and is then added to both lists in the same
    ''' pass.
    ''' </summary>
    Public Function Generate() As Tuple(Of JS_Aluno_v2, JS_Matricula_v2)
        ' Every cessation date sent below is 31 August of the year after AnoLetivo, so AnoLetivo
        ' 2023 gives 31/08/2024.
        Dim dataReferencia_ddmmyyyy = To_ddmmyyyy_ZeroPadded(SharedVars.DataExportacao)
        Dim DataCessacao As String = To_ddmmyyyy_ZeroPadded(New Date(SharedVars.AnoLetivo + 1, 8, 31))

        ' Two-digit suffixes of the year and the next year are concatenated, so AnoLetivo 2023
        ' gives "23" & "24" = "2324".
        Dim mdl As String = SharedVars.AnoLetivo.ToString().Substring(2, 2)
        mdl &= (SharedVars.AnoLetivo + 1).ToString().Substring(2, 2)

        ' One registo per student, enrolment, class and discipline. Everything below is grouped or
        ' looked up from this list.
        Dim datasource = GetDataSource()

        Dim hashEscola = UtilService.HashEscolaAgrupamento((From x In datasource Select x.FK_Escola).Distinct().ToList())

        ' DaAlunosLite adds an empty AlunoLite for every requested id it cannot find, so indexing
        ' hashAlunoLite with an FK_IdentAluno from datasource does not throw.
        Dim hashAlunoLite = DaAlunosLite((From x In datasource Select x.FK_IdentAluno).Distinct().ToList())

        ' The postal lookup is seeded with both student and guardian postal ids, so the same
        ' instance serves GetCodigoPostal for both addresses.
        Dim CodigoPostalServices As New LookupCodigoPostal_v2((From x In hashAlunoLite.Values Select x.Id_Codigo_Postal).Concat(From x In datasource Select x.id_cp_ee).Distinct().ToList())
        Dim CodNacionalidadeServices As New LookupNacionalidade_v2()

        ' Class codes are preloaded per (IdTurma, App) pair. App is stored as Integer in registo
        ' and cast to AppItem here and at each lookup.
        Dim dtTurmaMEServices As New LookupCodigoTurmaME_v2((From x In datasource Select Tuple.Create(x.IdTurma, CType(x.App, AppItem))).Distinct().ToList())

        ' Cache of parsed discipline JSON, keyed by the raw JSON text, so each distinct text is
        ' deserialised only once across all schools.
        Dim HashParametrosIgefe As New Dictionary(Of String, Models.Disciplina)

        ' Guardian ids are split by application. Regular and EFA rows are later queried under
        ' AppItem 2 and professional rows under AppItem 1, matching the appAgregar chosen for each
        ' student.
        Dim lIdEE As List(Of Integer) = (From x In datasource.FindAll(Function(x) x.regular OrElse x.efa) Select x.IdEE).ToList()
        Dim lIdEEProfissional As List(Of Integer) = (From x In datasource.FindAll(Function(x) x.profissional) Select x.IdEE).ToList()
        Dim HashConsentimentos = GetConsentimentos(lIdEE, lIdEEProfissional)

        ' Rows are processed per school. A student with rows in several schools is still emitted
        ' only once, because PreExportados lives outside this loop.
        Dim GroupByEscola = datasource.ToLookup(Function(x) x.FK_Escola)

        Dim PreEscolasRegular As New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.PEsc_v2)
        Dim ListaPAln_V2 As New List(Of EXP_Aluno_IGEFE.PAln_v2)
        ' Ids of students already written to both documents. It is filled only after a student's
        ' entries are added, so a student skipped for missing data can still be emitted from a
        ' later enrolment or school.
        Dim PreExportados As New HashSet(Of Integer)

        For Each Grp In GroupByEscola

            ' Enrolment entries for the current school only. They become one PEsc_v2 when the
            ' school loop ends.
            Dim PreAlunos As New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.PAln_v2)

            Dim lresult As List(Of registo) = Grp.ToList

            Dim esc As InovarDal.DALIDENT.EscolasAgrupamento = Nothing

            ' Schools missing from hashEscola are skipped silently, together with all their rows.
            If hashEscola.TryGetValue(Grp.Key, esc) Then

                Dim cod_escola As String = esc.CodigoEscolaMISI

                ' CodEscolaFallback is set only on professional rows in GetDataSource. For a
                ' school whose first row is regular it stays Nothing.
                If String.IsNullOrEmpty(cod_escola) Then
                    cod_escola = lresult.First().CodEscolaFallback
                End If


                ' All rows of each student in this school, across every enrolment and class. These
                ' feed the class list built per student.
                Dim dictMatriculaAluno = lresult.ToLookup(Function(x) x.FK_IdentAluno)
                ' The Key modifiers make the anonymous key compare by value. The key built per
                ' class below uses the same names, order and Key modifiers, so it is the same
                ' anonymous type and finds these groups.
                Dim GroupByTurma = lresult.ToLookup(Function(x) New With {Key x.CodigoTurma, Key x.IdMatricula, Key x.App})
                ' One representative row per enrolment and application: the row with the highest
                ' FK_AnoAluno, and on ties the highest FK_Ano. For rows with (FK_AnoAluno, FK_Ano)
                ' of (9, 8) and (9, 9), the second is kept.
                Dim dtTurma = lresult.GroupBy(Function(x) New With {Key x.IdMatricula, Key x.App}).
                                      Select(Function(g) g.OrderByDescending(Function(x) x.FK_AnoAluno).ThenByDescending(Function(x) x.FK_Ano).First()).ToList()

                ' Higher FK_AnoAluno first, so when one student has two enrolments here, the
                ' header fields (situation, dates, profiles) come from the higher one. The classes
                ' of both enrolments still appear, because they are drawn from dictMatriculaAluno.
                For Each grpAluno In dtTurma.OrderByDescending(Function(x) x.FK_AnoAluno)

                    If PreExportados.Contains(grpAluno.FK_IdentAluno) Then
                        Continue For
                    End If

                    Dim aluno = hashAlunoLite(grpAluno.FK_IdentAluno)

                    ' Returns a three-item tuple used as the three postal fields of the student's
                    ' address further down.
                    Dim ResultCodigoPostal = CodigoPostalServices.GetCodigoPostal(aluno.Id_Codigo_Postal)
                    ' preencher escalao
                    Dim Escalao As String = ""
                    ' Only the last character matters: "2A" gives ASE_A and "B" gives ASE_B. Any
                    ' other ending leaves Escalao empty, and then no ASE profile is sent.
                    If Not String.IsNullOrEmpty(grpAluno.Escalao) Then
                        If grpAluno.Escalao.EndsWith("A") Then
                            Escalao = "ASE_A"
                        ElseIf grpAluno.Escalao.EndsWith("B") Then
                            Escalao = "ASE_B"
                        ElseIf grpAluno.Escalao.EndsWith("C") Then
                            Escalao = "ASE_C"
                        End If
                    End If

                    Dim Pdi As List(Of PDi_v2) = Nothing
                    Dim tipoDoc As String = ""
                    ' A Nothing value becomes "" before the spaces are stripped, so the Replace
                    ' call never runs on Nothing.
                    Dim numero As String = CStr(If(aluno.OutroDocIdent Is Nothing, "", aluno.OutroDocIdent)).Replace(" ", "").Trim()
                    Dim serie As String = ""   ' mandar em branco
                    ' Only these five document type ids produce a tipoDoc. For any other id
                    ' tipoDoc stays empty, and the student is skipped below.
                    If ({3, 4, 5, 6, 55}.Contains(aluno.Id_TipoDocIdent)) Then
                        tipoDoc = SharedFunctions.GetTipoIdent(aluno.Id_TipoDocIdent)

                        ' A stored number of "0" is sent as an empty number.
                        If Trim(numero) = "0" Then
                            numero = ""
                        End If

                        'Se o tipo do documento for CC (5) e o número for de 12 digitos
                        If (aluno.Id_TipoDocIdent = 5 And numero.Length = 12) Then
                            'se o número do documento ter 12 dígitos, os últimos 4 são utilizados para a série 
                            serie = numero.Substring(8, 4)
                            ' Example: a 12-character card number such as "12345678AB90" gives
                            ' serie "AB90" (Substring from index 8, length 4) and numero
                            ' "12345678".
                            numero = numero.Replace(serie, "")
                        End If

                    End If
                    ' A student with no document type, including when GetTipoIdent returns empty,
                    ' gets no PDi_v2 and is skipped entirely for this enrolment.
                    If Not String.IsNullOrEmpty(tipoDoc) Then
                        Dim PaisEmissor As String = "PT"
                        ' For AUT the issuing country stays "PT". Every other type takes the code
                        ' of the student's nationality.
                        If tipoDoc <> "AUT" Then
                            PaisEmissor = CodNacionalidadeServices.GetNacionalidade(aluno.Id_Nacionalidade)
                        End If
                        ' The tax number is sent only when the column was not null, so a stored 0
                        ' is sent as "0" while a null is sent as "".
                        Dim NoUtente As String = If(aluno.NFiscalHasValue, aluno.NFiscal.ToString(), "")
                        Pdi = {New PDi_v2(tipoDoc, numero, serie, NoUtente, Nz(aluno.SubsidioNumero), Nz(aluno.N_Benef), To_ddmmyyyy_ZeroPadded(aluno.ValidadeDocIdent), PaisEmissor)}.ToList()
                    Else
                        Continue For
                    End If

                    ' The distinct classes of this student in this school. They can span several
                    ' enrolments, each paired with its own IdMatricula and App.
                    Dim PME = (From tt In dictMatriculaAluno(grpAluno.FK_IdentAluno) Select tt.CodigoTurma, tt.FK_Ano, tt.NomeTurma, tt.PK_NivelEnsino, tt.regular, tt.profissional, tt.efa, tt.recorrente, tt.PK_Curso, tt.tp_crs, tt.IdMatricula, tt.IdTurma, tt.App).Distinct()

                    Dim TrmPAlu As New List(Of JS_Matricula_v2.TrmPAlu_v2)
                    For Each oTurma In PME
                        Dim DcssPln As New List(Of JS_Matricula_v2.DscplsTrm_v2)

                        Dim chaveTurma = New With {Key oTurma.CodigoTurma, Key oTurma.IdMatricula, Key oTurma.App}
                        ' The disciplines of one class within one enrolment and application, taken
                        ' through the grouping keyed by class code, enrolment and app.
                        Dim disciplinas = (From dta In GroupByTurma(chaveTurma) Select dta.DisciplinaIgefe, dta.DataSituacao, dta.Situacao, dta.ParametroDisciplinaMISI, dta.FormacaoSecundario, dta.lAvaliacao, dta.lAvaliacaoModulos, dta.lUFCD).Distinct()

                        For Each oDisc In disciplinas

                            ' Rows whose discipline JSON is empty or "{}" produce no discipline
                            ' entry.
                            If Not String.IsNullOrEmpty(oDisc.DisciplinaIgefe) AndAlso oDisc.DisciplinaIgefe <> "{}" Then
                                Dim disc As Models.Disciplina = Nothing

                                ' On a cache miss, ServiceStack's FromJson deserialises the JSON
                                ' text and the result is stored under that text.
                                If Not HashParametrosIgefe.TryGetValue(oDisc.DisciplinaIgefe, disc) Then
                                    disc = oDisc.DisciplinaIgefe.FromJson(Of Models.Disciplina)()
                                    HashParametrosIgefe(oDisc.DisciplinaIgefe) = disc
                                End If

                                ' A discipline whose code equals DisciplinaPorModulos is expanded
                                ' into one entry per UFCD code in lUFCD. Each code is resolved
                                ' with SearchUFCD("UFCD" & code), so "6651" is searched as
                                ' "UFCD6651", and codes with no match are dropped.
                                If disc.cod_disciplina = IGEFEAlunosService_v2.DisciplinaPorModulos.cod_disciplina Then
                                    For Each Ufcd In oDisc.lUFCD
                                        ' TipoAval stays Nothing when no module grade matches, so
                                        ' such entries carry Nothing rather than an empty list.
                                        Dim TipoAval As List(Of JS_Matricula_v2.DscplsTrmAvl_v2) = Nothing
                                        If oDisc.lAvaliacaoModulos IsNot Nothing Then
                                            ' Module grades were tagged with their module code in
                                            ' GetDataSource, so the filter keeps only the grades
                                            ' of this UFCD.
                                            For Each ModNota In oDisc.lAvaliacaoModulos.FindAll(Function(x) x.UFCD = Ufcd)
                                                If TipoAval Is Nothing Then
                                                    TipoAval = New List(Of JS_Matricula_v2.DscplsTrmAvl_v2)
                                                End If
                                                TipoAval.Add(New JS_Matricula_v2.DscplsTrmAvl_v2(ModNota.Data, ModNota.TipoAval, ModNota.Nota))
                                            Next
                                        End If

                                        Dim matches As List(Of Models.Disciplina) = DisciplinasManager.SearchUFCD("UFCD" & Ufcd)

                                        If matches.Any() Then
                                            DcssPln.Add(New JS_Matricula_v2.DscplsTrm_v2(matches.First.cod_disciplina, To_ddmmyyyy_ZeroPadded(oDisc.DataSituacao), oDisc.Situacao, oDisc.ParametroDisciplinaMISI, oDisc.FormacaoSecundario, TipoAval))
                                        End If
                                    Next

                                Else

                                    ' Ordinary disciplines get one entry holding every grade in
                                    ' lAvaliacao, in the order GetDataSource added them.
                                    Dim TipoAval As List(Of JS_Matricula_v2.DscplsTrmAvl_v2) = Nothing
                                    If oDisc.lAvaliacao IsNot Nothing Then
                                        For Each ModNota In oDisc.lAvaliacao
                                            If TipoAval Is Nothing Then
                                                TipoAval = New List(Of JS_Matricula_v2.DscplsTrmAvl_v2)
                                            End If
                                            TipoAval.Add(New JS_Matricula_v2.DscplsTrmAvl_v2(ModNota.Data, ModNota.TipoAval, ModNota.Nota))
                                        Next
                                    End If

                                    DcssPln.Add(New JS_Matricula_v2.DscplsTrm_v2(disc.cod_disciplina, To_ddmmyyyy_ZeroPadded(oDisc.DataSituacao), oDisc.Situacao, oDisc.ParametroDisciplinaMISI, oDisc.FormacaoSecundario, TipoAval))


                                End If
                            End If

                        Next

                        ' A class is sent only when at least one discipline was produced for it.
                        If DcssPln.Any() Then
                            ' Negative results from RetificaAnoParaExportacao are clamped to 0, so
                            ' -1 is sent as "0".
                            Dim ano As Integer = SharedFunctions.RetificaAnoParaExportacao(oTurma.FK_Ano)
                            If ano < 0 Then
                                ano = 0
                            End If
                            Dim cod_me As String = dtTurmaMEServices.GetCodigoTurmaME(oTurma.IdTurma, CType(oTurma.App, AppItem))

                            ' The course block mixes sources: level and modality flags come from
                            ' the representative row grpAluno, while FK_Ano and the course id come
                            ' from the class being processed.
                            TrmPAlu.Add(New JS_Matricula_v2.TrmPAlu_v2(oTurma.CodigoTurma, oTurma.NomeTurma, To_ddmmyyyy_ZeroPadded(grpAluno.DataMatriculaSituacaoGlobal),
                                                                       DataCessacao, {New JS_Matricula_v2.TrmPCrs_v2(SharedFunctions.GetCCL(grpAluno.PK_NivelEnsino), ano.ToString(), SharedFunctions.GetMdl(grpAluno.PK_NivelEnsino, grpAluno.profissional, grpAluno.recorrente, grpAluno.efa), SharedFunctions.Get_tp_crs(oTurma.FK_Ano, grpAluno.regular, grpAluno.profissional), oTurma.PK_Curso)}.ToList(),
                                                                       DcssPln, cod_me))
                        End If
                    Next


                    ' A student is exported only when at least one class carries disciplines.
                    ' Otherwise nothing is added for them and they stay out of PreExportados.
                    If TrmPAlu.Any(Function(x) x.dscpls_trm.Any()) Then

                        Dim ano As Integer = SharedFunctions.RetificaAnoParaExportacao(grpAluno.FK_AnoAluno)
                        If ano < 0 Then
                            ano = 0
                        End If

                        ' Profiles start at the enrolment date and end on 31 August of the next
                        ' year. ASE is added when Escalao was mapped and EIC when the row is
                        ' flagged NEE; with neither, PrfPAlu stays Nothing.
                        Dim PrfPAlu As List(Of JS_Matricula_v2.PrfPAlu_v2) = Nothing
                        If Not String.IsNullOrEmpty(Escalao) Then
                            PrfPAlu = {New JS_Matricula_v2.PrfPAlu_v2("ASE", Escalao, To_ddmmyyyy_ZeroPadded(grpAluno.DataMatriculaSituacaoGlobal), To_ddmmyyyy_ZeroPadded(New Date(SharedVars.AnoLetivo + 1, 8, 31)))}.ToList()
                        End If

                        If grpAluno.NEE Then
                            Dim tmp As New JS_Matricula_v2.PrfPAlu_v2("EIC", "EIC_EIC", To_ddmmyyyy_ZeroPadded(grpAluno.DataMatriculaSituacaoGlobal), To_ddmmyyyy_ZeroPadded(New Date(SharedVars.AnoLetivo + 1, 8, 31)))
                            If PrfPAlu Is Nothing Then
                                PrfPAlu = New List(Of JS_Matricula_v2.PrfPAlu_v2)
                            End If
                            PrfPAlu.Add(tmp)
                        End If

                        ' When the global situation is TR, the enrolment entry is sent without any
                        ' class list.
                        If grpAluno.SituacaoGlobal = "TR" Then TrmPAlu = Nothing

                        ' The level-5 branch can replace the default modality with override_mdl
                        ' (EAE or PIP) and send area_rch. Both are set only for regular level-5
                        ' rows in GetDataSource.
                        Dim mdl2 = SharedFunctions.GetMdl(grpAluno.PK_NivelEnsino, grpAluno.profissional, grpAluno.recorrente, grpAluno.efa)
                        Dim area_rch As String = Nothing
                        If grpAluno.PK_NivelEnsino = 5 Then
                            If Not String.IsNullOrEmpty(grpAluno.area_rch) Then
                                area_rch = grpAluno.area_rch
                            End If
                            If Not String.IsNullOrEmpty(grpAluno.override_mdl) Then
                                mdl2 = grpAluno.override_mdl
                            End If
                        End If

                        ' The enrolment entry for this student in this school. Its situation and
                        ' dates come from the representative row, and the classes built above are
                        ' attached.
                        PreAlunos.Add(New JS_Matricula_v2.PAln_v2(Nz(aluno.Id_Igefe), grpAluno.SituacaoGlobal, To_ddmmyyyy_ZeroPadded(grpAluno.DataMatriculaSituacaoGlobal), DataCessacao,
                                                                  SharedFunctions.GetCCL(grpAluno.PK_NivelEnsino), ano.ToString(), mdl2, "",
                                                                  "", grpAluno.tp_crs, "", area_rch,
                                                                  PrfPAlu, TrmPAlu))


                        ' The guardian's document number goes through the same space stripping and
                        ' 12-character card split as the student's, but the type is mapped for
                        ' every id, not only for a fixed set.
                        Dim OutroDocEEeSerie = CStr(If(grpAluno.OutroDocIdent_EE Is Nothing, "", grpAluno.OutroDocIdent_EE)).Replace(" ", "").Trim()
                        Dim numFimDeSerie = ""
                        Dim tipoDocEE = SharedFunctions.GetTipoIdentEE(grpAluno.idTipoDocEE)
                        'Se o tipo do documento for CC (5) e o número for de 12 digitos
                        If (grpAluno.idTipoDocEE = 5 And OutroDocEEeSerie.Length = 12) Then
                            'se o número do documento ter 12 dígitos, os últimos 4 são utilizados para a série 
                            numFimDeSerie = OutroDocEEeSerie.Substring(8, 4)
                            OutroDocEEeSerie = OutroDocEEeSerie.Replace(numFimDeSerie, "")
                        End If

                        ' The guardian's postal tuple comes from the same preloaded lookup. Its
                        ' three items fill the guardian address.
                        Dim MorEE = CodigoPostalServices.GetCodigoPostal(grpAluno.id_cp_ee)


                        Dim CnA As List(Of PConEe_v2) = Nothing
                        Dim CnsEe As List(Of PCnsEe_v2) = Nothing

                        ' GetDataSource fills at most one of the two guardian phones, preferring
                        ' the mobile, so CnA has one entry at most. With neither phone it stays
                        ' Nothing.
                        If grpAluno.ContactoTelefonico_EE IsNot Nothing OrElse grpAluno.ContactoTelemovel_EE IsNot Nothing Then
                            CnA = New List(Of PConEe_v2)()

                            If grpAluno.ContactoTelefonico_EE IsNot Nothing Then
                                CnA.Add(New PConEe_v2(TelefoneResidencia, grpAluno.ContactoTelefonico_EE.ToString()))
                            End If
                            If grpAluno.ContactoTelemovel_EE IsNot Nothing Then
                                CnA.Add(New PConEe_v2(Telemovel, grpAluno.ContactoTelemovel_EE.ToString()))
                            End If
                        End If

                        ' Consents were stored under AppItem 2 for regular and EFA guardians and
                        ' under 1 for professional ones, so the key must use the same split.
                        Dim appAgregar As AppItem = CType(2, AppItem)
                        If grpAluno.profissional Then
                            appAgregar = CType(1, AppItem)
                        End If

                        Dim ltmp1 As List(Of String) = Nothing
                        ' One consent entry per stored code. Each is stamped with the guardian's
                        ' platform, the enrolment date and the cessation date. With no consent
                        ' row, CnsEe stays Nothing.
                        If HashConsentimentos.TryGetValue(Tuple.Create(grpAluno.IdEE, appAgregar), ltmp1) Then

                            CnsEe = New List(Of PCnsEe_v2)()
                            For Each s1 In ltmp1
                                CnsEe.Add(New PCnsEe_v2(grpAluno.PlataformaConsentimento, s1, To_ddmmyyyy_ZeroPadded(grpAluno.DataMatriculaSituacaoGlobal), DataCessacao))
                            Next
                        End If


                        ' The guardian's start date is never earlier than 1 September of
                        ' AnoLetivo. For AnoLetivo 2023, an enrolment dated 15/07/2023 gives
                        ' 01/09/2023, and one dated 10/10/2023 is kept.
                        Dim DEE As Date = If(grpAluno.DataMatriculaSituacaoGlobal < New Date(SharedVars.AnoLetivo, 9, 1), New Date(SharedVars.AnoLetivo, 9, 1), grpAluno.DataMatriculaSituacaoGlobal)

                        ' The guardian block reuses the guardian's nationality as the document
                        ' issuing country and as the address country. The address is always sent
                        ' with type "1".
                        Dim PEe = {New PEe_v2(grpAluno.nome_ee,
                                              To_ddmmyyyy_ZeroPadded(grpAluno.dt_nasc_ee),
                                              grpAluno.sexo_ee,
                                              CodNacionalidadeServices.GetNacionalidade(grpAluno.NaturalidadeEE),
                                              CodNacionalidadeServices.GetNacionalidade(grpAluno.NacionalidadeEE),
                                              To_ddmmyyyy_ZeroPadded(DEE),
                                              DataCessacao,
                                              SharedFunctions.GetParentesco(grpAluno.tipoEE), "", {New PDisEe_v2(tipoDocEE, OutroDocEEeSerie, numFimDeSerie, grpAluno.NIF_EE, grpAluno.NISSEE, grpAluno.SNSEE, "", CodNacionalidadeServices.GetNacionalidade(grpAluno.NacionalidadeEE))}.ToList(),
                                              {New PMorEe_v2("1", CodNacionalidadeServices.GetNacionalidade(grpAluno.NacionalidadeEE), grpAluno.morada_ee, MorEE.Item1, MorEE.Item2, MorEE.Item3)}.ToList(),
                                              CnA, CnsEe)}.ToList()

                        ' The student's address is always sent, using the postal tuple fetched
                        ' earlier and "" when Residencia is Nothing.
                        Dim Mor = {
                                New PMor_v2("1", CodNacionalidadeServices.GetNacionalidade(aluno.Id_Nacionalidade), Nz(aluno.Residencia), ResultCodigoPostal.Item1, ResultCodigoPostal.Item2, ResultCodigoPostal.Item3)}.ToList()


                        ' Only non-empty contacts are listed. When phone, mobile and email are all
                        ' empty, Con stays Nothing instead of becoming an empty list.
                        Dim Con As List(Of PCon_v2) = Nothing
                        If Not String.IsNullOrEmpty(aluno.TELEFONE1) OrElse Not String.IsNullOrEmpty(aluno.Telemovel) OrElse Not String.IsNullOrEmpty(aluno.Email) Then
                            Con = New List(Of PCon_v2)
                            If Not String.IsNullOrEmpty(aluno.TELEFONE1) Then
                                Con.Add(New PCon_v2(TelefoneResidencia, aluno.TELEFONE1))
                            End If
                            If Not String.IsNullOrEmpty(aluno.Telemovel) Then
                                Con.Add(New PCon_v2(Telemovel, aluno.Telemovel))
                            End If
                            If Not String.IsNullOrEmpty(aluno.Email) Then
                                Con.Add(New PCon_v2(Email, aluno.Email))
                            End If

                        End If

                        ' The identity entry. The AnonimizarIgefe flag is sent as "S" or "N".
                        ListaPAln_V2.Add(New EXP_Aluno_IGEFE.PAln_v2(Nz(aluno.Id_Igefe), aluno.NumeroProcesso.ToString(), Nz(aluno.Nome), To_ddmmyyyy_ZeroPadded(aluno.Nascimento), Nz(aluno.Sexo), CodNacionalidadeServices.GetNacionalidade(aluno.Id_NaturalidadePais), CodNacionalidadeServices.GetNacionalidade(aluno.Id_Nacionalidade), If(aluno.AnonimizarIgefe, "S", "N"), Pdi, PEe, Mor, Con))

                        ' The student is marked only after both the enrolment entry and the
                        ' identity entry exist, so the two documents list the same students.
                        PreExportados.Add(grpAluno.FK_IdentAluno)

                    End If
                Next

                ' AQUI SÓ VAI A MATRICULA

                If PreAlunos.Any Then
                    ' A school is sent only when at least one of its students produced an
                    ' enrolment entry.
                    PreEscolasRegular.Add(New JS_Matricula_v2.PEsc_v2(cod_escola, PreAlunos))
                End If
            End If

        Next

        ' Both documents get the same reference date, software, version, organic unit and year
        ' code. Only the lists differ.
        Return Tuple.Create(New JS_Aluno_v2(dataReferencia_ddmmyyyy, SharedVars.Software, SharedVars.Versao, SharedVars.CodUnidadeOrganica, mdl, ListaPAln_V2), New JS_Matricula_v2(dataReferencia_ddmmyyyy, SharedVars.Software, SharedVars.Versao, SharedVars.CodUnidadeOrganica, mdl, PreEscolasRegular))
    End Function


    ''' <summary>
    ''' Turns Nothing into "" and returns any other string unchanged.
    ''' </summary>
    Private Shared Function Nz(s As String) As String
        Return If(s, "")
    End Function

    ''' <summary>
    ''' Copies one guardian's data onto a row. Both the regular and the professional branches call
    ''' it, so the fields Generate reads are filled the same way for both applications.
    ''' </summary>
    Private Shared Sub AplicarDadosEE(r As registo, idEE As Integer, sns As String, codigoEnquadramento As String, plataformaConsentimento As String, niss As String, idTipoDoc As Integer, tipo As Integer, nome As String, dataNascimento As Date, sexo As String, naturalidade As Integer, nacionalidade As Integer, morada As String, idCodigoPostal As Integer)
        r.IdEE = idEE
        r.SNSEE = Nz(sns)
        r.CodigoEnquadramento = Nz(codigoEnquadramento)
        r.PlataformaConsentimento = Nz(plataformaConsentimento)
        ' A guardian with no consent platform gets the literal default below, so the consent
        ' entries in Generate always carry a platform value.
        If String.IsNullOrEmpty(r.PlataformaConsentimento) Then
            r.PlataformaConsentimento = "INOVARALUNOS"
        End If


        r.NISSEE = Nz(niss)
        r.idTipoDocEE = idTipoDoc
        r.tipoEE = tipo
        r.nome_ee = Nz(nome)
        r.dt_nasc_ee = dataNascimento
        r.sexo_ee = Nz(sexo)
        r.NaturalidadeEE = naturalidade
        r.NacionalidadeEE = nacionalidade
        r.morada_ee = Nz(morada)
        r.id_cp_ee = idCodigoPostal
    End Sub

    ''' <summary>
    ''' Indexes the per-class parameter DTOs by (turma, enrolment, matrix). On duplicate keys the
    ''' first item in the list wins and later ones are ignored.
    ''' </summary>
    Private Shared Function HashDtoParametroAlunos(l As List(Of DTODisciplinaTurmaMISIAluno_Simple)) As Dictionary(Of Tuple(Of Integer, Integer, Integer), DTODisciplinaTurmaMISIAluno_Simple)

        Dim result As New Dictionary(Of Tuple(Of Integer, Integer, Integer), DTODisciplinaTurmaMISIAluno_Simple)

        For Each oIter In l
            Dim key As Tuple(Of Integer, Integer, Integer) = Tuple.Create(oIter._FKTurma, oIter._FKMatricula, oIter._PKMatriz)
            If Not result.ContainsKey(key) Then
                result(key) = oIter
            End If
        Next

        Return result

    End Function


#Region "ALUNOS LITE"

    ''' <summary>
    ''' Light student record. Its defaults ("" for strings, 1900-01-01 for dates, 0 for ids) are
    ''' what an id missing from the database gets.
    ''' </summary>
    Private Class AlunoLite
        Property Nome As String = ""
        Property Sexo As String = ""
        Property Id_Nacionalidade As Integer
        Property Id_Codigo_Postal As Integer
        Property NumeroProcesso As Integer
        Property Id_TipoDocIdent As Integer
        Property OutroDocIdent As String = ""
        Property Nascimento As Date = New Date(1900, 1, 1)
        Property NFiscal As Integer
        ''' <summary>
        ''' Set from whether the NFiscal column is null, so a null tax number and a stored 0 stay
        ''' distinct.
        ''' </summary>
        Property NFiscalHasValue As Boolean
        Property Id_Igefe As String = ""
        Property Id_NaturalidadePais As Integer
        Property N_Benef As String = ""
        Property SubsidioNumero As String = ""
        Property ValidadeDocIdent As Date = New Date(1900, 1, 1)

        Property TELEFONE1 As String = ""
        Property Email As String = ""
        Property Telemovel As String = ""
        Property Residencia As String = ""

        Property AnonimizarIgefe As Boolean

    End Class

    ''' <summary>
    ''' Adds or replaces one AlunoLite per row, keyed by PK_IdentAluno. A repeated id keeps the
    ''' values of its last row.
    ''' </summary>
    Private Shared Sub PreencherAlunosLite(dt As DataTable, result As Dictionary(Of Integer, AlunoLite))

        For Each oRow As DataRow In dt.Rows

            Dim id As Integer = oRow.Try("PK_IdentAluno", 0)

            result(id) = New AlunoLite() With {.Nome = oRow.Try("NOME"), .Sexo = oRow.Try("SEXO"),
                                               .Id_Nacionalidade = oRow.Try("ID_Nacionalidade", 0),
                                               .Id_Codigo_Postal = oRow.Try("ID_Codigo_Postal", 0),
                                               .NumeroProcesso = oRow.Try("NumeroProcesso", 0),
                                               .Id_TipoDocIdent = oRow.Try("ID_TipoDocIdent", 0),
                                               .OutroDocIdent = oRow.Try("OutroDocIdent"),
                                               .Nascimento = oRow.Try(Of Date)("NASCIMENTO", New Date(1900, 1, 1)),
                                               .NFiscal = oRow.Try("NFiscal", 0),
                                               .NFiscalHasValue = Not oRow.IsNull("NFiscal"),
                                               .Id_Igefe = oRow.Try("ID_IGEFE"),
                                               .Id_NaturalidadePais = oRow.Try("ID_NaturalidadePais", 0),
                                               .N_Benef = oRow.Try("N_BENEF"),
                                               .SubsidioNumero = oRow.Try("SubsidioNumero"),
                                               .ValidadeDocIdent = oRow.Try(Of Date)("ValidadeDocIdent", New Date(1900, 1, 1)),
                                               .TELEFONE1 = oRow.Try("TELEFONE1"),
                                               .Email = oRow.Try("EMAIL"),
                                               .Telemovel = oRow.Try("Telemovel"),
                                               .Residencia = oRow.Try("RESIDENCIA"),
                                               .AnonimizarIgefe = oRow.Try(Of Boolean)("AnonimizarIgefe", False)}
        Next

    End Sub

    ''' <summary>
    ''' Loads students in batches of 2000 ids, with each batch's ids joined into the IN list. The
    ''' result is then padded so that every requested id, and the id 0, has an entry.
    ''' </summary>
    Private Shared Function DaAlunosLite(idsAlunos As List(Of Integer)) As Dictionary(Of Integer, AlunoLite)

        Dim result As New Dictionary(Of Integer, AlunoLite)

        For Each lids As List(Of Integer) In InovarDal.Utils.UtilService.GetSplittedList(idsAlunos, 2000)
            Dim dt As DataTable = SQL.Q(SharedVars.MaxBdIdent, "select PK_IdentAluno, NOME, SEXO, ID_Nacionalidade, ID_Codigo_Postal, NumeroProcesso, ID_TipoDocIdent, OutroDocIdent, NASCIMENTO, NFiscal, ID_IGEFE, ID_NaturalidadePais, N_BENEF, SubsidioNumero, ValidadeDocIdent, TELEFONE1, EMAIL, Telemovel, RESIDENCIA, AnonimizarIgefe from I_IdentAluno where PK_IdentAluno in (" & String.Join(", ", lids) & ")")

            PreencherAlunosLite(dt, result)
        Next

        ' Ids with no row in I_IdentAluno get a default AlunoLite, so lookups by them never fail.
        For Each k In From x In idsAlunos Where Not result.ContainsKey(x)
            result(k) = New AlunoLite()
        Next


        ' Key 0 always maps to an empty AlunoLite, covering rows whose student id fell back to 0.
        result(0) = New AlunoLite

        Return result

    End Function

#End Region

    ''' <summary>
    ''' Returns consent codes keyed by (guardian id, AppItem). Regular guardians are read with 2 and
    ''' professional guardians with 1. An empty list skips its query, and a guardian with no
    ''' consents has no key.
    ''' </summary>
    Private Function GetConsentimentos(lIdEEAlunos As List(Of Integer), lIdEEProf As List(Of Integer)) As Dictionary(Of Tuple(Of Integer, AppItem), List(Of String))

        Dim result As New Dictionary(Of Tuple(Of Integer, AppItem), List(Of String))

        If lIdEEAlunos.Any() Then

            Dim lEEAlunos As List(Of EEConsentimento) = ConsentimentoFactory.GetByEEs(lIdEEAlunos, 2)

            For Each g In lEEAlunos.GroupBy(Function(x) x.IdEE)

                ' All consent codes of one guardian are collected into a single list, in the order
                ' they were returned.
                result(Tuple.Create(g.Key, CType(2, AppItem))) = (From x In g Select x.CodigoConsentimento).ToList()
            Next
        End If

        If lIdEEProf.Any() Then

            Dim lEEAlunos As List(Of EEConsentimento) = ConsentimentoFactory.GetByEEs(lIdEEProf, 1)

            For Each g In lEEAlunos.GroupBy(Function(x) x.IdEE)

                result(Tuple.Create(g.Key, CType(1, AppItem))) = (From x In g Select x.CodigoConsentimento).ToList()
            Next
        End If


        Return result
    End Function

    ''' <summary>
    ''' Builds the flat row list. It first loads the regular enrolments, then the professional ones
    ''' when temProfissional is set. From AnoLetivo 2019 onward it then drops each multi-row
    ''' student's rows that belong to neither the newest class nor the newest enrolment date.
    ''' </summary>
    Private Function GetDataSource() As List(Of registo)

        ' Maps each PK_Turma to a pair. Item1 becomes IdTurma and the class-code stem, and Item2
        ' becomes the class name.
        Dim hash_Ano As Dictionary(Of Integer, Tuple(Of Integer, String)) = New SharedFunctions().GetDicionarioDeAgrupacoesRegular()
        Dim result As New List(Of registo)

        Dim dtParam As New Dictionary(Of Tuple(Of Integer, Integer), String)

        ' Per-line parameters keyed by (IdLinhaMatricula, App). When several rows share a key, the
        ' last one read wins. Non-empty values override every other source of
        ' ParametroDisciplinaMISI.
        Dim dtSqlParam As DataTable = SQL.Q(SharedVars.MaxBdIdent, "select IdLinhaMatricula, App, Parametro from M_ParametroMega")
        For Each dtRow As DataRow In dtSqlParam.Rows
            dtParam(Tuple.Create(Of Integer, Integer)(dtRow.Try("IdLinhaMatricula", 0), dtRow.Try("App", 0))) = dtRow.Try("Parametro")
        Next

        Dim hashDTipoDiscSec As New Dictionary(Of Integer, Integer)
        ' Curricular matrix to secondary discipline type. Together with the next map it yields the
        ' type designation passed to GetFormacaoSecundario.
        Dim DTipoDiscSec As DataTable = SQL.Q(SharedVars.MaxBdPortal, "select Fk_MatrizCurricular, Fk_TipoDisciplina from C_CorrespondenciaTipoDisciplinasSecundario")
        For Each r As DataRow In DTipoDiscSec.Rows
            hashDTipoDiscSec.Item(r.Try("Fk_MatrizCurricular", 0)) = r.Try("Fk_TipoDisciplina", 0)
        Next

        Dim hashTipoDiscSec As New Dictionary(Of Integer, String)
        Dim tipoDiscSec As DataTable = SQL.Q(SharedVars.MaxBdPortal, "select Pk_TipoDisciplina, Designacao from C_TipoDisciplinaSecundario")
        For Each r As DataRow In tipoDiscSec.Rows
            hashTipoDiscSec.Item(r.Try("Pk_TipoDisciplina", 0)) = r.Try("Designacao")
        Next

        ' For classes outside FK_Ano 14 to 16 whose enrolment situation is not 1, 6 or 8, the CASE
        ' takes the enrolment-level situation and date. Otherwise it takes the line-level ones.
        ' tp_crs is derived from FK_Ano, so 21 gives 'CEF2' and 30 gives 'REG'.
        Dim StrQuery As String = "select t.fk_escola FK_Escola, c.Codigo_Interno, c.PK_Curso, t.PK_Turma, t.FK_Ano, t.Designacao, d.PK_Disciplina, c.FK_NivelEnsino, m.FK_Aluno pk_identaluno, m.AlunoComNEE, m.EscalaoAse,  m.IDMatriculaMISI, DataMatricula, m.FK_SituacaoDaMatricula, m.DataSituacaoDaMatricula, " &
"CASE WHEN (t.fk_ano not in (14, 15, 16) AND m.FK_SituacaoDaMatricula NOT IN (1, 6, 8)) THEN m.FK_SituacaoDaMatricula ELSE lm.FK_SituacaoMatricula END AS FK_SituacaoMatricula, " &
"CASE WHEN (t.fk_ano not in (14, 15, 16) AND m.FK_SituacaoDaMatricula NOT IN (1, 6, 8)) THEN m.DataSituacaoDaMatricula ELSE lm.DataSituacao END AS DataSituacao, " &
"m.FK_EncarregadoEducacao, m.FK_Nivel, m.pk_matricula, lm.Pk_LinhaMatricula, m.TransitaExtenso, PK_MatrizCurricular, dtmisi.Igefe, dtmisi.CodigoMISI, dtmisi.ParametroDisciplinaMISI," &
"case when (isnull(t.FK_Ano, 0) in (18, 19, 20)) then 'CEF1' when (isnull(t.FK_Ano, 0) in (21, 22)) then 'CEF2' when (isnull(t.FK_Ano, 0) = 23) then 'CEF3' when (isnull(t.FK_Ano, 0) = 47) then 'CEF4' when (isnull(t.FK_Ano, 0) in (42, 43)) then 'CEF5' when (isnull(t.FK_Ano, 0) in (44)) then 'CEF6' else 'REG' end COLLATE database_default [tp_crs], FK_GrupoOpcaoDisciplinar, NivelPIEF, AlunoPIEF" &
" from M_Matricula m" &
" join M_LinhaMatricula lm on PK_Matricula = FK_Matricula" &
" join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno" &
" join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular" &
" join M_Turma t on oc.FK_Turma = PK_Turma" &
" join C_MatrizCurricular on oc.fk_matrizcurricular = PK_MatrizCurricular" &
" join C_Curso c on FK_Curso = PK_Curso" &
" join C_Disciplina d on FK_Disciplina = PK_Disciplina" &
" join D_DisciplinaTurmaMISI dtmisi on PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and PK_Turma = dtmisi.FK_Turma and dtmisi.AppItem = 2 and (dtmisi.fk_nivel = m.fk_nivel or isnull(dtmisi.fk_nivel, 0) = 0)" &
" where AnoLectivo = @AnoLetivo and dtmisi.ExportarParaMISI = 1 and m.ExportaAlunoMISI = 1"

        Dim dt As DataTable = SQL.Q(SharedVars.MaxBdPortal, StrQuery, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo))

        If dt.Rows.Count > 0 Then

            ' With no enrolment ids there is nothing to enrich, and the regular part returns the
            ' empty list before the professional part runs.
            Dim oLPkMatriculas As List(Of Integer) = dt.Distinct("pk_matricula")
            If Not oLPkMatriculas.Any() Then Return result


            Dim LPKTurmasFilhoMISI As List(Of Integer) = dt.Distinct("PK_Turma")

            Dim LpkLinMat As List(Of Integer) = dt.Distinct("Pk_LinhaMatricula")

            ' FK_Nivel, NivelPIEF and FK_Ano are pooled because any of them can become the level
            ' id used for the class code. This way hashNomesAnos holds each value that can later
            ' be looked up.
            Dim dtUnidades = dt.Distinct("FK_Nivel")
            dtUnidades.AddRange(dt.Distinct("NivelPIEF"))
            dtUnidades.AddRange(dt.Distinct("FK_Ano"))

            Dim hashNomesAnos = UtilService.HashNomeAnoEscolar(dtUnidades.Distinct().ToList())


            ' Per-class discipline parameters for the regular application (AppItem 2), later
            ' indexed by turma, enrolment and matrix.
            Dim dtFinalAppMISI = (New MISIService()).GetParametroDisciplinaTurmaMISIAluno(LPKTurmasFilhoMISI, CType(2, AppItem))

            Dim hashFinalAppMISI As Dictionary(Of Tuple(Of Integer, Integer, Integer), DTODisciplinaTurmaMISIAluno_Simple) = HashDtoParametroAlunos(dtFinalAppMISI)

            ' Highest FK_Avaliacao per enrolment line among this year's secondary grades. It is
            ' mapped to CO, NC or PA once the third term has ended.
            Dim hashClassificacaoFinal As Dictionary(Of Integer, Integer) = SQL.Q(SharedVars.MaxBdPortal, "select FK_LinhaMatricula, max(FK_Avaliacao) AS FK_Avaliacao from M_LinhaMatriculaNotasSecundario join M_LinhaMatriculaNotas on Fk_LinhaMatriculaNotas = PK_LinhaMatriculaNota join m_linhamatricula on fk_linhamatricula = pk_linhamatricula where fk_matricula  in (" & String.Join(", ", oLPkMatriculas) & ") group by FK_LinhaMatricula", SQL.EmptyParam).ToDictionary(Of Integer, Integer)("FK_LinhaMatricula", "FK_Avaliacao")

            ' End of the third term. A result of 1900-01-01, the fallback passed to FirstCell, is
            ' earlier than Now, so the final-situation step then runs.
            Dim dataFimP3P As Date = SQL.Q(SharedVars.MaxBdIdent, "select max(p3datafim) from d_anoLectivo where fk_escola = 1 and Ano = @AnoLetivo", SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).FirstCell(Of Date)(New Date(1900, 1, 1))

            Dim hashNotas As New Dictionary(Of Integer, NotaLinha)

            Dim dtNota As DataTable = SQL.Q(SharedVars.MaxBdPortal, "select lm.PK_LinhaMatricula, Nota1P, Nota2P, Nota3P, NotaCF, Nota_CFD from M_Matricula m join M_LinhaMatricula lm on PK_Matricula = FK_Matricula join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular join M_Turma t on oc.FK_Turma = PK_Turma join M_LinhaMatriculaNotas on lm.PK_LinhaMatricula = FK_LinhaMatricula left join M_LinhaMatriculaNotasSecundario on PK_LinhaMatriculaNota = Fk_LinhaMatriculaNotas where AnoLectivo = @AnoLetivo", SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo))
            ' Keeps the first grade row per enrolment line. Later rows for the same line are
            ' ignored.
            For Each r As DataRow In dtNota.Rows
                Dim x = r.Try("PK_LinhaMatricula", 0)
                If Not hashNotas.ContainsKey(x) Then
                    hashNotas(x) = New NotaLinha() With {.Nota1P = r.Try("Nota1P"), .Nota2P = r.Try("Nota2P"), .Nota3P = r.Try("Nota3P"), .NotaCF = r.Try("NotaCF"), .Nota_CFD = r.Try("Nota_CFD")}
                End If
            Next

            ' Semester grades keyed by "Disciplina#Aluno#Turma". The Disciplina column holds a
            ' JSON-like text, matched later against the string built in cc.
            Dim rNotasSemestre = (From r As DataRow In SQL.Q(SharedVars.MaxBdPortal, "select Disciplina, Aluno, Turma, Momento, Valor from Avaliacao join AvaliacaoNotas n on NotaId = n.Id  where Actividade = 'Avaliacao' and AnoLectivo = " & SharedVars.AnoLetivo & " And AplicacaoOrigem = 2").Rows
                                  Select New NotaSemestre() With {.Disciplina = r.Try("Disciplina"), .Aluno = r.Try("Aluno"), .Turma = r.Try("Turma"), .Momento = r.Try("Momento", 0), .Valor = r.Try("Valor")}
                                  ) _
                                    .ToLookup(Function(x) x.Disciplina & "#" & x.Aluno & "#" & x.Turma)

            'PM & CEF
            Dim ExServices As New ExamesService

            ' Enrolment line to vocational module pairs for the year. They drive both the UFCD
            ' codes and the module grades of each row.
            Dim LModuloVocacionalLinha As New List(Of ModuloVocacionalLinha)

            Dim DModuloVocacional As New List(Of InovarDal.DALENSINOBASICO.MatrizModuloVocacional)


            Dim HasPMeCEF As ILookup(Of String, NotaCEF) = Nothing

            If LpkLinMat.Any Then

                ' The join limits the pairs to enrolment lines of this school year.
                Dim dtemp As DataTable = SQL.Q(SharedVars.MaxBdPortal, "select lm.PK_LinhaMatricula FK_LinhaMatricula, lmv.FK_MatrizModuloVocacional from M_Matricula m join M_LinhaMatricula lm on m.PK_Matricula = lm.FK_Matricula join M_OfertaTurno on lm.FK_OfertaTurno = PK_OfertaTurno join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular join M_Turma t on oc.FK_Turma = PK_Turma join V_LinhaMatriculaModuloVocacional lmv on lm.PK_LinhaMatricula = lmv.FK_LinhaMatricula where AnoLectivo = @AnoLetivo", SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo))
                For Each r As DataRow In dtemp.Rows
                    LModuloVocacionalLinha.Add(New ModuloVocacionalLinha() With {.Fk_LinhaMatricula = r.Try("FK_LinhaMatricula", 0), .Fk_MatrizModuloVocacional = r.Try("FK_MatrizModuloVocacional", 0)})
                Next
                If LModuloVocacionalLinha.Any() Then

                    ' Module definitions are loaded through SubSonic in batches of 2000 ids, using
                    ' an In comparison.
                    For Each lids As List(Of Integer) In InovarDal.Utils.UtilService.GetSplittedList(LModuloVocacionalLinha.Select(Function(x) x.Fk_MatrizModuloVocacional).ToList(), 2000)
                        DModuloVocacional.AddRange(New InovarDal.DALENSINOBASICO.MatrizModuloVocacionalCollection().Where(InovarDal.DALENSINOBASICO.MatrizModuloVocacional.Columns.Pk_MatrizModuloVocacional, SubSonic.Comparison.In, lids).Load().GetList())
                    Next

                    If DModuloVocacional.Any() Then

                        Dim ccp As String = ", "
                        ' The matrix ids and module ids are quoted and comma-joined, so for
                        ' example two modules give "'31', '32'" in the IN clause of the next
                        ' query.
                        Dim strFkMatCur As String = String.Join(ccp, (From x In DModuloVocacional Select String.Format("'{0}'", x.Fk_MatrizCurricular)).ToList())
                        Dim strFkModVoc As String = String.Join(", ", (From x In DModuloVocacional Select String.Format("'{0}'", x.Pk_MatrizModuloVocacional)).ToList())

                        ' Module grades keyed by "Disciplina#Modulo#Aluno". Each row later builds
                        ' this key from the module's matrix id, its own id and the student id.
                        Dim rNotasProfissional = (From r As DataRow In SQL.Q(SharedVars.MaxBdPortal, "select Disciplina, Modulo, Aluno, Turma, Data, Valor" & vbCrLf _
                                                                             & "from Avaliacao" & vbCrLf _
                                                                             & "join AvaliacaoNotas n on NotaId = n.Id" & vbCrLf _
                                                                             & "where Modulo in (" & strFkModVoc & ") And Disciplina in (" & strFkMatCur & ") And AnoLectivo = " & SharedVars.AnoLetivo & " And AplicacaoOrigem = 2").Rows
                                                  Select New NotaCEF() With {.Disciplina = r.Try("Disciplina"), .Modulo = r.Try("Modulo"), .Aluno = r.Try("Aluno"), .Data = r.Try(Of Date)("Data", New Date(1900, 1, 1)), .Valor = r.Try("Valor")}
                                                 ) _
                                                    .ToLookup(Function(x) x.Disciplina & "#" & x.Modulo & "#" & x.Aluno)
                        ' HasPMeCEF stays Nothing when no module definitions were loaded, and the
                        ' module-grade step then adds no module grades.
                        HasPMeCEF = rNotasProfissional


                    End If

                End If

            End If

            ' A missing line id returns an empty sequence from the lookup, so rows without modules
            ' simply keep empty module lists.
            Dim GBLinMatModVoc As ILookup(Of Integer, ModuloVocacionalLinha) = LModuloVocacionalLinha.ToLookup(Function(x) x.Fk_LinhaMatricula)

            Dim DModVocPK As Dictionary(Of Integer, InovarDal.DALENSINOBASICO.MatrizModuloVocacional) = DModuloVocacional.ToDictionary(Function(x) x.Pk_MatrizModuloVocacional)


            ' Guardians indexed by id. Every FK_EncarregadoEducacao in the rows must be present,
            ' or the indexer further down throws KeyNotFoundException.
            Dim result_hashEncEdc As Dictionary(Of Integer, InovarDal.DALIDENT.EncarregadoEducacao) = UtilService.HashEncEdc(dt.Distinct("FK_EncarregadoEducacao"))

            For Each row As DataRow In dt.Rows


                Dim idSituacao As Integer = row.Try("FK_SituacaoDaMatricula", 0)
                Dim dataSituacao As Date = row.Try(Of Date)("DataSituacaoDaMatricula", New Date(1900, 1, 1))

                Dim idSitEfectiva As Integer = row.Try("FK_SituacaoMatricula", 0)


                ' Only rows whose effective situation is 1, 2, 3, 4, 10 or 11 become registo
                ' objects. All other rows are dropped.
                If {1, 2, 3, 4, 10, 11}.Contains(idSitEfectiva) Then

                    Dim pkTurma As Integer = row.Try("PK_Turma", 0)
                    ' The indexer requires hash_Ano to contain every PK_Turma returned by the main
                    ' query. A missing class throws KeyNotFoundException.
                    Dim tupleNomeAnoCriterio = hash_Ano(pkTurma)
                    Dim fkAluno As Integer = row.Try("pk_identaluno", 0)
                    Dim res As New registo()

                    res.IdTurma = tupleNomeAnoCriterio.Item1
                    ' App 2 marks regular rows. Generate uses it in the class-code and consent
                    ' keys and in the grouping by enrolment.
                    res.App = 2

                    Dim fkEe As Integer = row.Try("FK_EncarregadoEducacao", 0)
                    Dim eeObj As InovarDal.DALIDENT.EncarregadoEducacao = result_hashEncEdc(fkEe)

                    AplicarDadosEE(res, eeObj.Pk_EncarregadoEducacao, eeObj.Sns, eeObj.CodigoEnquadramento, eeObj.PlataformaConsentimento, eeObj.Niss, eeObj.IdTipoDoc, eeObj.Tipo, eeObj.Nome, eeObj.DataNascimento, eeObj.Sexo, eeObj.Fk_Naturalidade, eeObj.Fk_Nacionalidade, eeObj.Residencia, eeObj.Fk_CodigoPostal)

                    res.DisciplinaIgefe = row.Try("Igefe")

                    ' The student's year comes from FK_Nivel, except for PIEF students, where
                    ' NivelPIEF is read with the FK_Nivel value as its default.
                    res.FK_AnoAluno = row.Try("FK_Nivel", 0)
                    If row.Try(Of Boolean)("AlunoPIEF", False) Then
                        res.FK_AnoAluno = row.Try("NivelPIEF", res.FK_AnoAluno)
                    End If
                    res.FK_Escola = row.Try("FK_Escola", 0)
                    res.Escalao = row.Try("EscalaoAse")
                    res.FK_Ano = row.Try("FK_Ano", 0)
                    res.FK_IdentAluno = fkAluno


                    res.MatricEletronica = row.Try("IDMatriculaMISI")
                    res.NEE = row.Try(Of Boolean)("AlunoComNEE", False)
                    res.NomeTurma = tupleNomeAnoCriterio.Item2
                    ' The prefixes keep regular ids apart from professional ones, which get their
                    ' own prefixes.
                    res.PK_Curso = SharedVars.regularPrefixCurso & row.Try("PK_Curso")
                    Dim pkDisc As Integer = row.Try("PK_Disciplina", 0)

                    res.PK_Disciplina = SharedVars.regularPrefixDisciplina & pkDisc
                    res.PK_NivelEnsino = row.Try("FK_NivelEnsino", 0)
                    res.regular = True
                    res.profissional = False
                    res.recorrente = False
                    res.efa = False
                    res.tp_crs = row.Try("tp_crs")

                    res.ParametroDisciplinaMISI = row.Try(Of String)("ParametroDisciplinaMISI", "")

                    ' Level 5 only. Internal course codes choose the modality override (EAE or
                    ' PIP) and the area code. Generate reads these two fields only for level 5,
                    ' and area_rch stays Nothing when the code is in none of the lists.
                    If res.PK_NivelEnsino = 5 Then

                        Dim codInterno = row.Try("Codigo_Interno", 0)
                        Dim eae As Integer() = {340, 341, 342, 343, 344, 345, 346, 347, 639, 640, 641, 642, 643, 644, 645, 646}
                        Dim TPou332 As List(Of Integer) = {278, 200, 279, 201, 280, 202, 281, 203, 613, 614, 615, 616, 635, 636, 637, 638, 697, 698, 699, 700}.ToList()
                        If eae.Contains(codInterno) Then
                            res.override_mdl = "EAE"
                        End If

                        If codInterno = 9128 Then
                            res.override_mdl = "PIP"
                        End If

                        If {203, 281, 281, 616, 638, 700}.Contains(codInterno) Then
                            res.area_rch = "AV"
                        End If

                        If {635, 635, 613, 278, 200, 200, 278, 697}.Contains(codInterno) Then
                            res.area_rch = "CT"
                        End If

                        If {636, 636, 279, 201, 201, 279, 614, 698}.Contains(codInterno) Then
                            res.area_rch = "CS"
                        End If

                        If {637, 637, 615, 280, 202, 202, 280, 699}.Contains(codInterno) Then
                            res.area_rch = "LH"
                        End If

                    End If

                    ' From 2023 the class code is prefix, aggregated id, "-", level designation
                    ' and class name. If Item1 is 57, the designation is "7" and Item2 is "A", the
                    ' code is the prefix followed by "57-7A". Earlier years use prefix and id
                    ' only.
                    If SharedVars.AnoLetivo >= 2023 Then
                        Dim designacaoNivel As String = ""
                        Dim idNivel As Integer = res.FK_AnoAluno
                        ' Levels below 9 take the class's FK_Ano instead of the student's level.
                        If res.FK_AnoAluno < 9 Then
                            idNivel = row.Try("FK_Ano", 0)
                        End If
                        designacaoNivel = hashNomesAnos(idNivel).Designacao

                        res.CodigoTurma = SharedVars.regularPrefixTurma & tupleNomeAnoCriterio.Item1 & "-" & designacaoNivel & tupleNomeAnoCriterio.Item2
                    Else
                        res.CodigoTurma = SharedVars.regularPrefixTurma & tupleNomeAnoCriterio.Item1
                    End If

                    Dim fkMatricula As Integer = row.Try("PK_Matricula", 0)
                    Dim pkMatCurric As Integer = row.Try("PK_MatrizCurricular", 0)

                    res.IdMatricula = fkMatricula

                    Dim fkParametro As Integer = 0
                    ' tipoParametro stays "" when the matrix has no type or the type has no
                    ' designation, and GetFormacaoSecundario then receives "".
                    Dim existeParametro As Boolean = hashDTipoDiscSec.TryGetValue(pkMatCurric, fkParametro)

                    Dim tipoParametro As String = ""
                    If existeParametro Then
                        hashTipoDiscSec.TryGetValue(fkParametro, tipoParametro)
                    End If

                    If tipoParametro Is Nothing Then
                        tipoParametro = ""
                    End If

                    ' The class DTO replaces the row's parameter only when its trimmed name is
                    ' longer than three characters, and replaces the discipline JSON only when its
                    ' _Igefe is non-empty.
                    Dim dtoFinalPorAppParametro As DTODisciplinaTurmaMISIAluno_Simple = Nothing
                    hashFinalAppMISI.TryGetValue(Tuple.Create(pkTurma, fkMatricula, pkMatCurric), dtoFinalPorAppParametro)
                    If dtoFinalPorAppParametro IsNot Nothing AndAlso Trim(dtoFinalPorAppParametro._NomeParametro).Length > 3 Then
                        res.ParametroDisciplinaMISI = dtoFinalPorAppParametro._NomeParametro
                    End If


                    If dtoFinalPorAppParametro IsNot Nothing AndAlso Not String.IsNullOrEmpty(dtoFinalPorAppParametro._Igefe) Then
                        res.DisciplinaIgefe = dtoFinalPorAppParametro._Igefe
                    End If


                    Dim valParametroPorLinhaMatricula As String = Nothing
                    ' The per-line parameter from M_ParametroMega is applied last, so a non-empty
                    ' value wins over both the row and the DTO.
                    If dtParam.TryGetValue(Tuple.Create(Of Integer, Integer)(row.Try("Pk_LinhaMatricula", 0), 2), valParametroPorLinhaMatricula) AndAlso Not String.IsNullOrEmpty(valParametroPorLinhaMatricula) Then
                        res.ParametroDisciplinaMISI = valParametroPorLinhaMatricula
                    End If


                    res.FormacaoSecundario = ""

                    Dim fkLinMat As Integer = row.Try("Pk_LinhaMatricula", 0)
                    Dim dataMatricula As Date = row.Try(Of Date)("DataMatricula", New Date(1900, 1, 1))
                    Dim dataSitEfectiva As Date = row.Try(Of Date)("DataSituacao", New Date(1900, 1, 1))

                    'Secundário
                    Dim isSecundario As Boolean = {14, 15, 16}.Contains(res.FK_Ano)


                    res.DataMatriculaSituacaoGlobal = dataMatricula

                    ' DataSituacaoGlobal stays Nothing unless the enrolment-level situation date
                    ' is later than year 1900, the default used for a missing date.
                    If dataSituacao.Year > 1900 Then
                        res.DataSituacaoGlobal = dataSitEfectiva
                    End If

                    ' Secondary rows also get their training component. In both branches situation
                    ' 3 means the discipline is sent as MA, dated at enrolment, and all other ids
                    ' go through GetSituacao.
                    If isSecundario Then


                        res.FormacaoSecundario = SharedFunctions.GetFormacaoSecundario(tipoParametro, 0)


                        If idSituacao = 3 Then
                            res.Situacao = "MA"
                            res.DataSituacao = dataMatricula
                            res.SituacaoGlobal = "TR"
                        Else
                            Dim tSit = GetSituacao(idSitEfectiva, dataMatricula, dataSitEfectiva)
                            res.Situacao = tSit.Item1
                            res.DataSituacao = tSit.Item2

                        End If


                    Else

                        If idSituacao = 3 Then
                            res.Situacao = "MA"
                            res.DataSituacao = dataMatricula
                            res.SituacaoGlobal = "TR"

                        Else

                            Dim tSit = GetSituacao(idSitEfectiva, dataMatricula, dataSitEfectiva)
                            res.Situacao = tSit.Item1
                            res.DataSituacao = tSit.Item2

                        End If
                    End If


                    ' This assignment overwrites any SituacaoGlobal set above. Only the code is
                    ' used; the date in the tuple is ignored.
                    Dim situacaoGlobal As Tuple(Of String, Date) = GetSituacaoGlobal(idSituacao, dataMatricula, dataSituacao)
                    res.SituacaoGlobal = situacaoGlobal.Item1

                    res.NIF_EE = If(Not eeObj.NifHasValue, "", eeObj.Nif.ToString())


                    res.ContactoTelefonico_EE = Nothing
                    res.ContactoTelemovel_EE = Nothing
                    Dim tmpOldValueEE As Integer = 0

                    ' A mobile number that parses as Integer is preferred. The landline is stored
                    ' only when the mobile does not parse, so at most one of the two is set.
                    If Integer.TryParse(eeObj.Telemovel, tmpOldValueEE) Then
                        res.ContactoTelemovel_EE = tmpOldValueEE
                    ElseIf Integer.TryParse(eeObj.Telefone, tmpOldValueEE) Then
                        res.ContactoTelefonico_EE = tmpOldValueEE
                    End If

                    res.OutroDocIdent_EE = Nz(eeObj.DocIdent)
                    res.EMail_EE = Nz(eeObj.Email)

                    res.lAvaliacao = New List(Of registo.Avaliacao)

                    Dim nVal As NotaLinha = Nothing
                    hashNotas.TryGetValue(fkLinMat, nVal)

                    'Guardar nota dos exames para tratar de acordo com as datas de avaliacao
                    Dim NotaCFEx As String = ""
                    Dim NotaCFDEx As String = ""
                    If nVal IsNot Nothing Then
                        NotaCFEx = nVal.NotaCF
                        NotaCFDEx = nVal.Nota_CFD
                    End If

                    Dim ultimaNotaIntermedia As String = ""

                    ' In semester mode, grades come from rNotasSemestre per evaluation moment.
                    ' Otherwise they come from the three term columns of hashNotas.
                    If SharedVars.semestres = True Then

                        Dim fkGrupoOpcaoDisciplinar As Integer = row.Try("FK_GrupoOpcaoDisciplinar", 0)

                        Dim momentos = (From x In SharedVars.momentosAvaliacao Select x.Id).ToList()

                        ' Rebuilds the Disciplina text used as lookup key. Discipline 12, group 0
                        ' and type 3 give {"IdDisciplina":12,"IdGrupo":0,"IdTipo":3}, which is
                        ' then joined with "#", the student id, "#" and the class id.
                        Dim cc As String = "{""IdDisciplina"":" & pkDisc & ",""IdGrupo"":" & fkGrupoOpcaoDisciplinar & ",""IdTipo"":" & fkParametro & "}"

                        Dim rFiltradosPorDisciplinaParametroAlunoTurma As IEnumerable(Of NotaSemestre) = rNotasSemestre(cc & "#" & fkAluno & "#" & pkTurma)

                        For Each momentoAval In SharedVars.momentosAvaliacao

                            ' Interim moments are skipped. For each other moment only the first
                            ' matching grade is used.
                            If Not momentoAval.Intercalar Then

                                Dim rFinal As IEnumerable(Of NotaSemestre) = rFiltradosPorDisciplinaParametroAlunoTurma.Where(Function(x) x.Momento = momentoAval.Id)

                                If rFinal.Any() Then

                                    Dim notaSemestre As String = rFinal.First().Valor

                                    ' Moments that do not map to the third term are sent with the
                                    ' moment's end date. The third-term moment takes CFD, else CF,
                                    ' else the semester grade, always dated dataFim3P.
                                    If momentoAval.PeriodoClassico <> 3 Then
                                        If Not String.IsNullOrEmpty(notaSemestre) Then
                                            res.lAvaliacao.Add(New registo.Avaliacao(notaSemestre, To_ddmmyyyy_ZeroPadded(momentoAval.Fim), If(IsNumeric(notaSemestre), Quantitativa, Qualitativa)))
                                        End If

                                    Else

                                        If Not String.IsNullOrEmpty(NotaCFDEx) Then
                                            res.lAvaliacao.Add(New registo.Avaliacao(NotaCFDEx, To_ddmmyyyy_ZeroPadded(SharedVars.dataFim3P), If(IsNumeric(NotaCFDEx), Quantitativa, Qualitativa)))
                                        Else
                                            If Not String.IsNullOrEmpty(NotaCFEx) Then
                                                res.lAvaliacao.Add(New registo.Avaliacao(NotaCFEx, To_ddmmyyyy_ZeroPadded(SharedVars.dataFim3P), If(IsNumeric(NotaCFEx), Quantitativa, Qualitativa)))
                                            Else
                                                If Not String.IsNullOrEmpty(notaSemestre) Then
                                                    ' Remembered so that a later exam grade equal to
                                                    ' this value is not sent twice.
                                                    ultimaNotaIntermedia = notaSemestre
                                                    res.lAvaliacao.Add(New registo.Avaliacao(notaSemestre, To_ddmmyyyy_ZeroPadded(SharedVars.dataFim3P), If(IsNumeric(notaSemestre), Quantitativa, Qualitativa)))
                                                End If
                                            End If
                                        End If

                                    End If

                                End If

                            End If

                        Next

                    Else

                        If nVal IsNot Nothing Then

                            Dim NotaFR1 As String = nVal.Nota1P
                            Dim NotaFR2 As String = nVal.Nota2P
                            Dim NotaFR3 As String = nVal.Nota3P
                            ' The third-term grade is kept for the duplicate check on exam grades,
                            ' even when a CF or CFD ends up being sent instead.
                            ultimaNotaIntermedia = NotaFR3

                            If Not String.IsNullOrEmpty(NotaFR1) Then
                                res.lAvaliacao.Add(New registo.Avaliacao(NotaFR1, To_ddmmyyyy_ZeroPadded(SharedVars.dataFim1P), If(IsNumeric(NotaFR1), Quantitativa, Qualitativa)))
                            End If

                            If Not String.IsNullOrEmpty(NotaFR2) Then
                                res.lAvaliacao.Add(New registo.Avaliacao(NotaFR2, To_ddmmyyyy_ZeroPadded(SharedVars.dataFim2P), If(IsNumeric(NotaFR2), Quantitativa, Qualitativa)))
                            End If

                            'Obrigatório que as notas estejam todas alocadas ao mesmo momento
                            If Not String.IsNullOrEmpty(NotaCFDEx) Then
                                ' Exactly one final grade is sent, dated dataFim3P: CFD first,
                                ' then CF, then the third-term grade.
                                res.lAvaliacao.Add(New registo.Avaliacao(NotaCFDEx, To_ddmmyyyy_ZeroPadded(SharedVars.dataFim3P), If(IsNumeric(NotaCFDEx), Quantitativa, Qualitativa)))
                            ElseIf Not String.IsNullOrEmpty(NotaCFEx) Then
                                res.lAvaliacao.Add(New registo.Avaliacao(NotaCFEx, To_ddmmyyyy_ZeroPadded(SharedVars.dataFim3P), If(IsNumeric(NotaCFEx), Quantitativa, Qualitativa)))
                            ElseIf Not String.IsNullOrEmpty(NotaFR3) Then
                                res.lAvaliacao.Add(New registo.Avaliacao(NotaFR3, To_ddmmyyyy_ZeroPadded(SharedVars.dataFim3P), If(IsNumeric(NotaFR3), Quantitativa, Qualitativa)))
                            End If
                        End If

                    End If

                    ' Final situations are computed only after the third term has ended, and only
                    ' for disciplines still in situation MA.
                    If dataFimP3P < Now Then

                        If res.Situacao = "MA" Then
                            ' disciplinas secundarias
                            If isSecundario AndAlso hashClassificacaoFinal.ContainsKey(fkLinMat) Then
                                ' For secondary disciplines, the highest evaluation id maps to CO,
                                ' NC or PA, dated 31 July of the next year. An empty code would
                                ' leave the situation as it is.
                                Dim TupAverbemntoSec = GetAverbamentoDisciplinaSecundario(hashClassificacaoFinal(fkLinMat))
                                If Not String.IsNullOrEmpty(TupAverbemntoSec.Item1) Then
                                    res.Situacao = TupAverbemntoSec.Item1
                                    res.DataSituacao = TupAverbemntoSec.Item2
                                End If
                            End If

                            If Not isSecundario Then
                                ' Basic-level disciplines use the final score from ExamesService,
                                ' read per enrolment and discipline.
                                Dim exemeVarFinal As ExamesService.FinalScore = ExServices.GetFinalScore(fkMatricula, pkDisc)
                                Dim notaExFinal As String = exemeVarFinal.NotaFinal
                                Dim NegativaPosExam As Boolean = False
                                Dim bAdmitidoExame As Boolean = False

                                ' A numeric final score of 1 or 2 counts as a negative after the
                                ' exam, so a score of 2 makes GetAverbamentoBasico return NC.
                                If IsNumeric(notaExFinal) AndAlso CInt(notaExFinal).Between(1, 2) Then
                                    NegativaPosExam = True
                                End If

                                If String.IsNullOrEmpty(notaExFinal) Then
                                    bAdmitidoExame = True
                                End If

                                Dim transitaExtraordinario As String = row.Try("TransitaExtenso")
                                ' The TransitaExtenso text picks CO or NC. Any other text gives
                                ' PA, and a negative exam gives NC regardless of that text.
                                Dim AverbSitAluno As Tuple(Of String, Date) = GetAverbamentoBasico(transitaExtraordinario, NegativaPosExam, bAdmitidoExame)
                                If Not String.IsNullOrEmpty(AverbSitAluno.Item1) Then
                                    res.Situacao = AverbSitAluno.Item1
                                    res.DataSituacao = AverbSitAluno.Item2
                                End If

                                ' A positive numeric exam score that differs from the last interim
                                ' grade is added, dated the day after dataFim3P: a dataFim3P of
                                ' 14/06/2024 gives 15/06/2024.
                                If IsNumeric(notaExFinal) AndAlso CInt(notaExFinal) > 0 AndAlso notaExFinal <> ultimaNotaIntermedia Then
                                    res.lAvaliacao.Add(New registo.Avaliacao(notaExFinal, To_ddmmyyyy_ZeroPadded(SharedVars.dataFim3P.AddDays(1)), If(IsNumeric(notaExFinal), Quantitativa, Qualitativa)))
                                End If
                            End If


                        End If

                    End If

                    ' Module lists are always created, even when empty, because Generate iterates
                    ' lUFCD and checks lAvaliacaoModulos.
                    res.lAvaliacaoModulos = New List(Of registo.Avaliacao)
                    res.lUFCD = New List(Of String)

                    ' The vocational modules of this enrolment line, mapped to the definitions
                    ' that were actually loaded. Ids without a definition are skipped.
                    Dim lModVocLinha As List(Of ModuloVocacionalLinha) = GBLinMatModVoc(fkLinMat).ToList()
                    If lModVocLinha.Any() Then
                        Dim lIdsModVoc As List(Of Integer) = lModVocLinha.Select(Function(x) x.Fk_MatrizModuloVocacional).ToList()
                        Dim lModVoc As List(Of InovarDal.DALENSINOBASICO.MatrizModuloVocacional) = (From id In lIdsModVoc Where DModVocPK.ContainsKey(id) Select DModVocPK(id)).ToList()

                        If lModVoc IsNot Nothing Then
                            ' The module codes become the UFCD list that Generate expands into one
                            ' discipline entry each.
                            res.lUFCD = lModVoc.Select(Function(x) x.Cod).ToList()
                        End If

                        If lModVoc.Any() AndAlso HasPMeCEF IsNot Nothing Then
                            For Each oModVoc In lModVoc
                                ' The key is matrix id, module id and student id, matching the
                                ' keys built for the module grades.
                                Dim notasModulo As IEnumerable(Of NotaCEF) = HasPMeCEF(oModVoc.Fk_MatrizCurricular.ToString() & "#" & oModVoc.Pk_MatrizModuloVocacional.ToString() & "#" & fkAluno.ToString())
                                If notasModulo.Any() Then
                                    Dim valorModulo As String = notasModulo.First().Valor
                                    Dim dataModulo As Date = notasModulo.First().Data
                                    If Not String.IsNullOrEmpty(valorModulo) Then
                                        ' The four-argument constructor tags the grade with the
                                        ' module code, so Generate can filter grades by UFCD.
                                        res.lAvaliacaoModulos.Add(New registo.Avaliacao(oModVoc.Cod, valorModulo, To_ddmmyyyy_ZeroPadded(dataModulo), If(IsNumeric(valorModulo), Quantitativa, Qualitativa)))
                                    End If
                                End If
                            Next
                        End If
                    End If

                    result.Add(res)

                End If
            Next

        End If

        ' Professional rows (App 1) are read from the professional database and appended after the
        ' regular ones.
        If SharedVars.temProfissional Then

            Dim AgrupProfissional As Dictionary(Of Integer, Tuple(Of Integer, String)) = New SharedFunctions().GetDicionarioDeAgrupacoesProfissional()
            ' The school code of the first joined D_Escola row, 0 if there is none. It is stored
            ' on each professional row as CodEscolaFallback.
            Dim CodEscolaEscolas_MISI As Integer = SQL.Q(SharedVars.MaxBdProfissional, "select top(1) Cod_Escola from D_Escola join " & SQL.GetBdName(BdItem.Portal_Prof) & ".dbo.Escolas_MISI on FK_EscolaMISI = PK_EscolaMISI", SQL.EmptyParam).FirstCell(Of Integer)(0)

            ' The lowest situation id among each enrolment's lines. It becomes the global
            ' situation below. Only enrolments and classes flagged for export are included.
            Dim dictMatriculaSituacaoGlobal As Dictionary(Of Integer, Integer) = SQL.Q(SharedVars.MaxBdProfissional,
                                                    "select pk_matricula, min(fk_situacaomatricula) SituacaoGlobal" &
                                                    " from m_matricula" &
                                                    " join m_linhamatricula on PK_Matricula = FK_Matricula" &
                                                    " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno" &
                                                    " join M_OfertaCurricular on FK_OfertaCurricular = PK_OfertaCurricular" &
                                                    " join M_Turma on FK_Turma = PK_Turma" &
                                                    " where anolectivo = @AnoLetivo" &
                                                    " and ExportarMISI = 1" &
                                                    " and ExportarTurmaParaMISI = 1" &
                                                    " group by pk_matricula", SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).ToDictionary(Of Integer, Integer)("pk_matricula", "SituacaoGlobal")
            If dictMatriculaSituacaoGlobal.Any() Then

                ' Module grades of those enrolments: only modules with a positive workload, a
                ' situation that is null or 1, and a grade date.
                Dim strQueryProf As String = InovarProfissionalDAL.DAL.DB.Select(
                     LinhaMatricula.Fk_MatriculaColumn.QualifiedName & "   PK_Matricula ",
                     MatrizCurricular.Fk_DisciplinaColumn.QualifiedName & "   PK_Disciplina ",
                     MatrizCurricular.OrdemColumn.QualifiedName & " Ordem ",
                     MatrizCurricular.Fk_GrupoOpcaoDisciplinarColumn.QualifiedName & "   Fk_GrupoOpcaoDisciplinar , " & LinhaMatricula.ClassificacaoFinalColumn.QualifiedName & "   NotaDisciplina ",
                     LinhaMatriculaModulo.NotaColumn.QualifiedName & " Nota ",
                     LinhaMatriculaModulo.DataNotaColumn.QualifiedName & " DataNota ",
                     ModuloCurricular.CodigoColumn.QualifiedName & " CodigoModulo ",
                     ModuloCurricular.DesignacaoColumn.QualifiedName & " DesignacaoModulo ",
                     OfertaCurricular.Fk_TurmaColumn.QualifiedName & " PK_Turma "
                     ).From(Matricula.Schema).
                         InnerJoin(LinhaMatricula.Fk_MatriculaColumn, Matricula.Pk_MatriculaColumn).
                         InnerJoin(OfertaTurno.Pk_OfertaTurnoColumn, LinhaMatricula.Fk_OfertaTurnoColumn).
                         InnerJoin(OfertaCurricular.Pk_OfertaCurricularColumn, OfertaTurno.Fk_OfertaCurricularColumn).
                         InnerJoin(DistribuicaoCurricular.Pk_DistribuicaoCurricularColumn, OfertaCurricular.Fk_DistribuicaoCurricularColumn).
                         InnerJoin(MatrizCurricular.Pk_MatrizCurricularColumn, DistribuicaoCurricular.Fk_MatrizCurricularColumn).
                         InnerJoin(LinhaMatriculaModulo.Fk_LinhaMatriculaColumn, LinhaMatricula.Pk_LinhaMatriculaColumn).
                         InnerJoin(DistribuicaoModulo.Pk_DistribuicaoModuloColumn, LinhaMatriculaModulo.Fk_DistribuicaoModuloColumn).
                         InnerJoin(ModuloCurricular.Pk_ModuloCurricularColumn, DistribuicaoModulo.Fk_ModuloCurricularColumn).BuildSqlStatement() &
                        " where " & Matricula.Columns.Pk_Matricula & " in (" & dictMatriculaSituacaoGlobal.Keys.ToCsv() & ") " &
                        " AND " & DistribuicaoModulo.CargaHorariaColumn.QualifiedName & " > 0 " &
                        " AND IsNull(" & LinhaMatriculaModulo.Fk_SituacaoModuloColumn.QualifiedName & ",1) = 1 " &
                        " AND DataNota is not null "
                Dim dtNotasProfissional As New List(Of AvaliacaoProfissional)(
                    From r As DataRow In SQL.Q(SharedVars.MaxBdProfissional, strQueryProf).Rows
                    Select New AvaliacaoProfissional() With {.PK_Matricula = r.Try("PK_Matricula", 0), .PK_Disciplina = r.Try("PK_Disciplina", 0), .PK_Turma = r.Try("PK_Turma", 0), .Nota = r.Try("Nota"), .DataNota = r.Try(Of Date)("DataNota", New Date(1900, 1, 1)), .CodigoModulo = r.Try("CodigoModulo")}
                                                    )

                ' Module grades keyed by "PK_Matricula#PK_Disciplina#PK_Turma", matched per row
                ' below.
                Dim hashNotasProfissional = dtNotasProfissional.ToLookup(Function(x) x.PK_Matricula & "#" & x.PK_Disciplina & "#" & x.PK_Turma)

                StrQuery = "select t.FK_EscolaAgrupamento FK_Escola, c.PK_Curso, t.PK_Turma, t.FK_Ano, t.Designacao, d.PK_Disciplina, c.FK_NivelEnsino, m.FK_Aluno pk_identaluno, m.AlunoComNEE, m.EscalaoAse,   DataMatricula, FK_SituacaoMatricula, DataSituacao" &
                    ", m.EncarregadoEducacao FK_EncarregadoEducacao, d.Cod_MISI, d.ParametroDisciplinaMISI, FK_ComponenteFormacao, lm.Pk_LinhaMatricula, pk_matricula, PK_MatrizCurricular, dtmisi.Igefe, dtmisi.CodigoMISI, dtmisi.ParametroDisciplinaMISI, FK_GrupoOpcaoDisciplinar, ClassificacaoFinal" &
                    " from M_Matricula m " &
                    " join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " &
                    " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
                    " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
                    " join M_Turma t on oc.FK_Turma = PK_Turma" &
                    " join C_DistribuicaoCurricular on oc.FK_DistribuicaoCurricular = PK_DistribuicaoCurricular" &
                    " join C_MatrizCurricular on fk_matrizcurricular = PK_MatrizCurricular " &
                    " join C_Curso c on FK_Curso = PK_Curso" &
                    " join C_Disciplina d on FK_Disciplina = PK_Disciplina " &
                    " join " & SQL.GetBdName(BdItem.Portal_EscB) & ".dbo.D_DisciplinaTurmaMISI dtmisi on PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and t.PK_Turma = dtmisi.FK_Turma and dtmisi.AppItem = 1" &
                    " where AnoLectivo = @AnoLetivo and m.ExportarMISI = 1 and t.ExportarTurmaParaMISI = 1"

                Dim dtProf As DataTable = SQL.Q(SharedVars.MaxBdProfissional, StrQuery, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo))

                If dtProf.Rows.Count > 0 Then

                    Dim LPKTurmasFilhoMISI As List(Of Integer) = dtProf.Distinct("PK_Turma")
                    ' The situation id whose code is "AB", so the mapping below can recognise it
                    ' alongside the fixed ids.
                    Dim query As Integer = New InovarServices.GLOBAL_.Profissional.ProfissionalSituacaoDaMatricula().GetFKSituacaoMatricula("AB")

                    Dim hashFinalAppMISI As Dictionary(Of Tuple(Of Integer, Integer, Integer), DTODisciplinaTurmaMISIAluno_Simple) = HashDtoParametroAlunos((New MISIService()).GetParametroDisciplinaTurmaMISIAluno(LPKTurmasFilhoMISI, CType(1, AppItem)))

                    Dim result_hashEncEdc As Dictionary(Of Integer, InovarProfissionalDAL.DAL.EncarregadoEducacao) = UtilService.HashEncEdcProfissional(dtProf.Distinct("FK_EncarregadoEducacao"))

                    For Each row As DataRow In dtProf.Rows

                        Dim idSituacao As Integer = row.Try("FK_SituacaoMatricula", 0)

                        ' Only situations 1, 3 and 4 are exported for professional rows. Of these,
                        ' 4 becomes EF with the situation date, and the others become MA with the
                        ' enrolment date.
                        If {1, 3, 4}.Contains(idSituacao) Then

                            ' Despite its name, fkLinMat holds the enrolment id here. It is used
                            ' as IdMatricula and in every enrolment-keyed lookup below.
                            Dim fkLinMat As Integer = row.Try("pk_matricula", 0)
                            Dim pkTurma As Integer = row.Try("PK_Turma", 0)
                            ' The indexer requires every professional class to be in
                            ' AgrupProfissional, or it throws KeyNotFoundException.
                            Dim tupleNomeAnoCriterio = AgrupProfissional(pkTurma)
                            Dim res As New registo()
                            res.lUFCD = New List(Of String)
                            res.IdTurma = tupleNomeAnoCriterio.Item1
                            res.App = 1
                            res.IdMatricula = fkLinMat

                            Dim fkEe As Integer = row.Try("FK_EncarregadoEducacao", 0)

                            Dim eeObj As InovarProfissionalDAL.DAL.EncarregadoEducacao = result_hashEncEdc(fkEe)

                            AplicarDadosEE(res, eeObj.Pk_EncarregadoEducacao, eeObj.Sns, eeObj.CodigoEnquadramento, eeObj.PlataformaConsentimento, eeObj.Niss, eeObj.TipoDocumentoIdentificacao, eeObj.Tipo, eeObj.Nome, eeObj.DataNascimento, eeObj.Sexo, eeObj.Fk_Naturalidade, eeObj.Fk_Nacionalidade, eeObj.Residencia, eeObj.Fk_CodigoPostal)

                            res.DisciplinaIgefe = row.Try("Igefe")
                            res.FK_Escola = row.Try("FK_Escola", 0)
                            res.CodEscolaFallback = CodEscolaEscolas_MISI.ToString()

                            res.FK_IdentAluno = row.Try("pk_identaluno", 0)
                            res.Escalao = row.Try("EscalaoAse")
                            res.FK_Ano = row.Try("FK_Ano", 0)
                            ' Professional rows use the class's FK_Ano as the student's year.
                            res.FK_AnoAluno = res.FK_Ano

                            res.MatricEletronica = ""
                            res.NEE = row.Try(Of Boolean)("AlunoComNEE", False)
                            res.NomeTurma = tupleNomeAnoCriterio.Item2
                            res.PK_Curso = SharedVars.profissionalPrefixCurso & row.Try("PK_Curso")

                            Dim pkDisc As Integer = row.Try("PK_Disciplina", 0)
                            res.PK_Disciplina = SharedVars.profissionalPrefixDisciplina & pkDisc
                            res.PK_NivelEnsino = row.Try("FK_NivelEnsino", 0)

                            If SharedVars.AnoLetivo >= 2023 Then
                                Dim designacaoNivel As String = ""
                                ' Professional class codes map FK_Ano 14, 15 and 16 to "10", "11"
                                ' and "12". For any other year the designation stays "", giving
                                ' for example the prefix followed by "57-A".
                                If res.FK_AnoAluno = 14 Then designacaoNivel = "10"
                                If res.FK_AnoAluno = 15 Then designacaoNivel = "11"
                                If res.FK_AnoAluno = 16 Then designacaoNivel = "12"

                                res.CodigoTurma = SharedVars.profissionalPrefixTurma & tupleNomeAnoCriterio.Item1 & "-" & designacaoNivel & tupleNomeAnoCriterio.Item2
                            Else
                                res.CodigoTurma = SharedVars.profissionalPrefixTurma & tupleNomeAnoCriterio.Item1
                            End If

                            res.regular = False
                            res.profissional = True
                            res.recorrente = False
                            res.efa = False
                            res.tp_crs = "CP"

                            res.ParametroDisciplinaMISI = row.Try(Of String)("ParametroDisciplinaMISI", "")


                            Dim pkMatCurric As Integer = row.Try("PK_MatrizCurricular", 0)

                            Dim dtoFinalPorAppParametro As DTODisciplinaTurmaMISIAluno_Simple = Nothing
                            ' Unlike the regular branch, the DTO key uses the aggregated class id
                            ' from AgrupProfissional rather than PK_Turma.
                            hashFinalAppMISI.TryGetValue(Tuple.Create(tupleNomeAnoCriterio.Item1, fkLinMat, pkMatCurric), dtoFinalPorAppParametro)
                            If dtoFinalPorAppParametro IsNot Nothing AndAlso Trim(dtoFinalPorAppParametro._NomeParametro).Length > 3 Then
                                res.ParametroDisciplinaMISI = dtoFinalPorAppParametro._NomeParametro
                            End If

                            If dtoFinalPorAppParametro IsNot Nothing AndAlso Not String.IsNullOrEmpty(dtoFinalPorAppParametro._Igefe) Then
                                res.DisciplinaIgefe = dtoFinalPorAppParametro._Igefe
                            End If

                            Dim valParametroPorLinhaMatricula As String = Nothing

                            ' As in the regular branch, a non-empty per-line parameter stored
                            ' under App 1 overrides the row and DTO values.
                            If dtParam.TryGetValue(Tuple.Create(Of Integer, Integer)(row.Try("Pk_LinhaMatricula", 0), 1), valParametroPorLinhaMatricula) AndAlso Not String.IsNullOrEmpty(valParametroPorLinhaMatricula) Then
                                res.ParametroDisciplinaMISI = valParametroPorLinhaMatricula
                            End If


                            ' Training component ids 9 and 13 give "FG". Any other component gives
                            ' "FE".
                            res.FormacaoSecundario = "FE"
                            Dim fkComponentFormacao As Integer = row.Try("FK_ComponenteFormacao", 0)
                            If fkComponentFormacao = 9 OrElse fkComponentFormacao = 13 Then res.FormacaoSecundario = "FG"


                            res.DataMatriculaSituacaoGlobal = row.Try(Of Date)("DataMatricula", New Date(1900, 1, 1))


                            Select Case idSituacao
                                Case 2
                                    res.Situacao = "AM"
                                    res.DataSituacao = row.Try(Of Date)("DataSituacao", New Date(1900, 1, 1))
                                Case 4
                                    res.Situacao = "EF"
                                    res.DataSituacao = row.Try(Of Date)("DataSituacao", New Date(1900, 1, 1))
                                Case Else
                                    res.Situacao = "MA"
                                    res.DataSituacao = row.Try(Of Date)("DataMatricula", New Date(1900, 1, 1))
                            End Select

                            ' The enrolment's lowest line situation sets the global code. When the
                            ' enrolment is missing from that map, the discipline's own situation
                            ' is copied. An id matching no branch leaves SituacaoGlobal Nothing.
                            If dictMatriculaSituacaoGlobal.ContainsKey(fkLinMat) Then

                                Dim intSitGlobal As Integer = dictMatriculaSituacaoGlobal(fkLinMat)
                                If intSitGlobal = 1 Then
                                    res.SituacaoGlobal = "MA"
                                ElseIf intSitGlobal = 2 Then
                                    res.SituacaoGlobal = "AM"
                                ElseIf intSitGlobal = 3 Then
                                    res.SituacaoGlobal = "TR"
                                ElseIf intSitGlobal = 4 Then
                                    res.SituacaoGlobal = "EF"
                                ElseIf intSitGlobal = 6 Then
                                    res.SituacaoGlobal = "MT"
                                ElseIf intSitGlobal = 7 Then
                                    res.SituacaoGlobal = "FA"
                                ElseIf intSitGlobal = query Then
                                    res.SituacaoGlobal = "AB"
                                End If

                            Else
                                res.SituacaoGlobal = res.Situacao
                            End If

                            ' A situation date is recorded for every global situation except MA,
                            ' and only when it is later than year 1900.
                            If res.SituacaoGlobal <> "MA" Then
                                If res.DataSituacao.Year > 1900 Then
                                    res.DataSituacaoGlobal = res.DataSituacao
                                End If
                            End If

                            res.NIF_EE = If(eeObj.NifHasValue, eeObj.Nif.ToString(), "")

                            res.ContactoTelefonico_EE = Nothing
                            Dim tmpOldValueEE As Integer = 0

                            If Integer.TryParse(eeObj.Telemovel, tmpOldValueEE) Then
                                res.ContactoTelemovel_EE = tmpOldValueEE
                            ElseIf Integer.TryParse(eeObj.Telefone, tmpOldValueEE) Then
                                res.ContactoTelefonico_EE = tmpOldValueEE
                            End If

                            res.EMail_EE = Nz(eeObj.Email)
                            res.OutroDocIdent_EE = Nz(eeObj.DocIdent)

                            res.lAvaliacao = New List(Of registo.Avaliacao)

                            ' For each module grade whose code resolves through SearchUFCD, the
                            ' grade is added. The row's DisciplinaIgefe is also replaced by the
                            ' JSON of the first match, so the last resolved module decides it.
                            Dim lookupResult As IEnumerable(Of AvaliacaoProfissional) = hashNotasProfissional(fkLinMat & "#" & pkDisc & "#" & pkTurma)
                            If lookupResult.Any() Then
                                For Each oNotaDPro In lookupResult
                                    Dim lnot As String = oNotaDPro.Nota
                                    Dim dtnt As Date = oNotaDPro.DataNota
                                    If Not String.IsNullOrEmpty(lnot) Then
                                        Dim cod_modulo As String = oNotaDPro.CodigoModulo
                                        If Not String.IsNullOrEmpty(cod_modulo) Then
                                            Dim matches As List(Of Models.Disciplina) = DisciplinasManager.SearchUFCD("UFCD" & cod_modulo)
                                            If matches.Any() Then
                                                res.DisciplinaIgefe = matches.First().ToJson()
                                                res.lAvaliacao.Add(New registo.Avaliacao(lnot, To_ddmmyyyy_ZeroPadded(dtnt), If(IsNumeric(lnot), Quantitativa, Qualitativa)))
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            ' A positive final classification is added as a quantitative grade
                            ' dated dataFim3P.
                            Dim nivelClassFinal As Integer = row.Try("ClassificacaoFinal", 0)

                            If nivelClassFinal > 0 Then
                                res.lAvaliacao.Add(New registo.Avaliacao(nivelClassFinal.ToString(), To_ddmmyyyy_ZeroPadded(SharedVars.dataFim3P), Quantitativa))
                            End If


                            result.Add(res)

                        End If
                    Next
                End If
            End If

        End If

        ' From AnoLetivo 2019, students with several rows are trimmed. The newest enrolment date
        ' is found, a reference row is chosen at that date, preferring one whose Situacao is not
        ' MT, and rows that differ from it in both class and date are removed.
        If SharedVars.AnoLetivo >= 2019 Then

            Dim remover As New HashSet(Of registo)

            For Each g In result.GroupBy(Function(x) x.FK_IdentAluno).Where(Function(f) f.Count() > 1)
                Dim maxDt = g.Max(Function(f) f.DataMatriculaSituacaoGlobal)

                Dim turma As registo = g.FirstOrDefault(Function(x) x.DataMatriculaSituacaoGlobal = maxDt And x.Situacao <> "MT")
                If turma Is Nothing Then
                    turma = g.FirstOrDefault(Function(x) x.DataMatriculaSituacaoGlobal = maxDt)
                End If

                For Each regD In g
                    ' Example: rows in class T1 dated 10/09 and in class T2 dated 05/01. The
                    ' newest date is 05/01 with reference class T2, so the T1 row is removed. Rows
                    ' of another class that share the newest date, and older rows of T2, are kept.
                    If regD.CodigoTurma <> turma.CodigoTurma And regD.DataMatriculaSituacaoGlobal <> maxDt Then
                        remover.Add(regD)
                    End If
                Next

            Next

            If remover.Any() Then
                ' Removal runs after the grouping is finished, so the groups are not modified
                ' while they are being enumerated.
                result.RemoveAll(Function(x) remover.Contains(x))
            End If

        End If

        Return result


    End Function

    ''' <summary>
    ''' Situation 2 gives AM and 4 gives EF, both dated with the situation date. Every other id
    ''' gives MA, dated with the enrolment date.
    ''' </summary>
    Private Function GetSituacao(idSit As Integer, dataMatricula As Date, dataSituacao As Date) As Tuple(Of String, Date)
        Dim situacao As String
        If (idSit = 2) Then
            situacao = "AM"
            Return New Tuple(Of String, Date)(situacao, dataSituacao)
        ElseIf (idSit = 4) Then
            situacao = "EF"
            Return New Tuple(Of String, Date)(situacao, dataSituacao)
        Else
            situacao = "MA"
            Return New Tuple(Of String, Date)(situacao, dataMatricula)
        End If
    End Function


    ''' <summary>
    ''' Maps the enrolment-level situation id to its global code, with the situation date. Unknown
    ''' ids, and 1, give MA with the enrolment date. The caller uses only the code.
    ''' </summary>
    Private Function GetSituacaoGlobal(ByVal idSit As Integer, ByVal dataMatricula As Date, ByVal dataSituacao As Date) As Tuple(Of String, Date)
        Dim situacao As String = ""
        Select Case idSit
            Case 2
                situacao = "AM"
            Case 3
                situacao = "TR"
            Case 4
                situacao = "EF"
            Case 7
                situacao = "MT"
            Case 10
                situacao = "AB"
            Case 11
                situacao = "FA"
            Case Else

                Return New Tuple(Of String, Date)("MA", dataMatricula)
        End Select

        Return New Tuple(Of String, Date)(situacao, dataSituacao)
    End Function

    ''' <summary>
    ''' Final situation for a basic-level discipline, always dated 31 July of the year after
    ''' AnoLetivo. A negative exam result returns NC at once; otherwise the exact TransitaExtenso
    ''' text decides, and any unlisted text, including Nothing, gives PA.
    ''' </summary>
    Private Function GetAverbamentoBasico(transitaExt As String, negativa As Boolean, admitidoExame As Boolean) As Tuple(Of String, Date)

        If negativa Then
            Return Tuple.Create(Of String, Date)("NC", New Date(SharedVars.AnoLetivo + 1, 7, 31))
        End If

        Dim cod As String = ""
        Select Case transitaExt

            Case = "Concluiu"
                cod = "CO"

            Case = "Não concluiu"
                cod = "NC"

            Case = "Aprovado"
                cod = "CO"

            Case = "Não Aprovado"
                cod = "NC"

            Case = "Transita"
                cod = "CO"

            Case = "Não Transita"
                cod = "NC"

            Case Else
                cod = "PA"

        End Select

        Return New Tuple(Of String, Date)(cod, New Date(SharedVars.AnoLetivo + 1, 7, 31))

    End Function

    ''' <summary>
    ''' Maps the highest secondary evaluation id to a final situation dated 31 July of the next
    ''' year: 1 or 3 give CO, 2 or 4 give NC, and anything else gives PA.
    ''' </summary>
    Private Function GetAverbamentoDisciplinaSecundario(idAverb As Integer) As Tuple(Of String, Date)

        Dim averb As String = ""
        Select Case idAverb
            Case 1, 3
                averb = "CO"
            Case 2, 4
                averb = "NC"
            Case Else
                averb = "PA"
        End Select

        Return New Tuple(Of String, Date)(averb, New Date(SharedVars.AnoLetivo + 1, 7, 31))
    End Function

#Region "Modulo vocacional"

    ''' <summary>
    ''' One enrolment line to vocational module pair, used to group modules by line.
    ''' </summary>
    Private Class ModuloVocacionalLinha
        Property Fk_LinhaMatricula As Integer
        Property Fk_MatrizModuloVocacional As Integer
    End Class

#End Region

#Region "Notas Gerais"

    ''' <summary>
    ''' Term grades (1P, 2P, 3P) and the final and exam-based grades (CF, CFD) of one enrolment
    ''' line, kept as text.
    ''' </summary>
    Private Class NotaLinha
        Property Nota1P As String
        Property Nota2P As String
        Property Nota3P As String
        Property NotaCF As String
        Property Nota_CFD As String

    End Class

    ''' <summary>
    ''' One semester grade. Disciplina, Aluno and Turma form the lookup key, and Momento is compared
    ''' with the evaluation moment ids.
    ''' </summary>
    Private Class NotaSemestre
        Property Disciplina As String
        Property Aluno As String
        Property Turma As String
        Property Momento As Integer
        Property Valor As String
    End Class

    ''' <summary>
    ''' One module grade from Avaliacao, keyed by Disciplina, Modulo and Aluno. Its Data becomes the
    ''' grade date.
    ''' </summary>
    Private Class NotaCEF
        Property Disciplina As String
        Property Modulo As String
        Property Aluno As String
        Property Data As Date
        Property Valor As String
    End Class

#End Region

#Region "Profissional Class"

    ''' <summary>
    ''' One professional module grade. The lookup key is PK_Matricula, PK_Disciplina and PK_Turma,
    ''' and CodigoModulo is searched as a UFCD.
    ''' </summary>
    Private Class AvaliacaoProfissional
        Property PK_Matricula As Integer
        Property PK_Disciplina As Integer
        Property PK_Turma As Integer
        Property Nota As String
        Property DataNota As Date
        Property CodigoModulo As String
    End Class

#End Region

    ''' <summary>
    ''' One flattened export row per student, enrolment, class and discipline. App is 2 for regular
    ''' and 1 for professional rows, and the four modality flags are set in both branches.
    ''' </summary>
    Private Class registo
        Property IdTurma As Integer
        Property App As Integer
        Property IdMatricula As Integer
        Property IdEE As Integer
        Property SNSEE As String
        Property CodigoEnquadramento As String
        Property PlataformaConsentimento As String
        Property DisciplinaIgefe As String

        Property NISSEE As String
        Property idTipoDocEE As Integer
        Property tipoEE As Integer
        Property nome_ee As String
        Property dt_nasc_ee As Date
        Property sexo_ee As String
        Property NaturalidadeEE As Integer
        Property NacionalidadeEE As Integer
        Property morada_ee As String
        Property id_cp_ee As Integer

        Property FK_AnoAluno As Integer

        Property FK_Escola As Integer
        Property CodEscolaFallback As String

        Property FK_IdentAluno As Integer

        Property PK_Curso As String
        Property CodigoTurma As String
        Property FK_Ano As Integer
        Property NomeTurma As String
        Property PK_Disciplina As String
        Property PK_NivelEnsino As Integer

        Property NEE As Boolean
        Property Escalao As String
        Property MatricEletronica As String

        Property Situacao As String
        Property DataSituacao As Date
        Property SituacaoGlobal As String
        Property DataMatriculaSituacaoGlobal As Date
        ''' <summary>
        ''' Nullable because it is set only when a situation date exists. Otherwise it stays
        ''' Nothing.
        ''' </summary>
        Property DataSituacaoGlobal As Nullable(Of Date)

        Property regular As Boolean
        Property profissional As Boolean
        Property recorrente As Boolean
        Property efa As Boolean

        Property NIF_EE As String
        ''' <summary>
        ''' Nullable phones: GetDataSource sets at most one of the two, and Generate sends only
        ''' those that are not Nothing.
        ''' </summary>
        Property ContactoTelefonico_EE As Nullable(Of Integer)
        Property ContactoTelemovel_EE As Nullable(Of Integer)
        Property OutroDocIdent_EE As String
        Property EMail_EE As String


        Property ParametroDisciplinaMISI As String


        Property FormacaoSecundario As String


        Property tp_crs As String


        Property lAvaliacao As List(Of Avaliacao)

        ''' <summary>
        ''' Module codes, expanded by Generate only for disciplines whose code equals
        ''' DisciplinaPorModulos.
        ''' </summary>
        Property lUFCD As List(Of String)

        Property lAvaliacaoModulos As List(Of Avaliacao)


        ''' <summary>
        ''' Set only for regular level-5 rows. Generate reads both fields only when PK_NivelEnsino
        ''' is 5.
        ''' </summary>
        Property override_mdl As String
        Property area_rch As String


        ''' <summary>
        ''' One grade with its date text and type code. UFCD is set only by the four-argument
        ''' constructor, used for module grades.
        ''' </summary>
        Class Avaliacao
            Property UFCD As String
            Property Nota As String
            Property Data As String
            Property TipoAval As String
            Public Sub New(Nota As String, Data As String, TipoAval As String)
                Me.Nota = Nota
                Me.Data = Data
                Me.TipoAval = TipoAval
            End Sub
            Public Sub New(UFCD As String, Nota As String, Data As String, TipoAval As String)
                Me.UFCD = UFCD
                Me.Nota = Nota
                Me.Data = Data
                Me.TipoAval = TipoAval
            End Sub
        End Class

    End Class

End Class
