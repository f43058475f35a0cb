' Builds the two payloads of a student export for the EXP_Aluno_IGEFE types: a student list
' (identity, documents, guardian, address, contacts) and an enrolment list grouped by school code,
' with classes, disciplines and grades. GetDataSource reads the regular database and, when
' SharedVars.temProfissional is set, the profissional one. It turns each enrolment line into a
' flat registo row, then keeps only the rows of the latest enrolment for any student with several.
' Generate regroups those rows by school and student number, calls the postal-code, nationality
' and consent helpers, and emits a student only when an accepted document type and at least one
' exportable discipline exist. SharedVars (school year, app ids, period end dates, prefixes) must
' be populated before Generate runs.
Imports ExportacaoIGEFE.EXP_Aluno_IGEFE
Imports GalmelioDal
Imports GalmelioDal.DataAcessFactorys
Imports GalmelioDal.IdentOrmModel
Imports GalmelioMais.Core
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Data
Imports GalmelioMais.Core.[Shared]
Imports GalmelioServices
Imports ServiceStack.Text
Imports DAL = GalmelioProfissionalDAL.DAL

''' <summary>
''' Generate is the only public entry and pulls everything else through the private helpers below,
''' so each call queries the databases again.
''' </summary>
Public Class ExpAluno_v2_OldOld
    ''' <summary>
    ''' Flat row for one enrolment line: student, guardian, class and one discipline with its
    ''' grades. Student and guardian fields repeat on every row of the same student, which is why
    ''' Generate regroups rows by school, student number and class.
    ''' </summary>
    Private Class registo
        ''' <summary>
        ''' One grade entry; UFCD is filled only for module grades, so Generate can pick them per
        ''' UFCD code.
        ''' </summary>
        Public Class Avaliacao

            Public Property UFCD As String
            Public Property Nota As String
            Public Property Data As String
            Public Property TipoAval As String


            ''' <summary>
            ''' Used for discipline grades, which leave UFCD as Nothing.
            ''' </summary>
            Public Sub New(Nota As String, Data As String, TipoAval As String)
                Me.Nota = Nota
                Me.Data = Data
                Me.TipoAval = TipoAval
            End Sub

            ''' <summary>
            ''' Used for module grades read from dtMOdulosVocacional, where UFCD carries the module
            ''' code later matched against lUFCD.
            ''' </summary>
            Public Sub New(UFCD As String, Nota As String, Data As String, TipoAval As String)

                Me.UFCD = UFCD
                Me.Nota = Nota
                Me.Data = Data
                Me.TipoAval = TipoAval
            End Sub

        End Class
        ''' <summary>
        ''' First item of the agrupamento tuple looked up by PK_Turma, not the raw turma key;
        ''' Generate passes it to GetCodigoDGEstE together with App.
        ''' </summary>
        Public Property IdTurma As Integer
        Public Property App As Integer
        Public Property IdMatricula As Integer
        Public Property IdIgefe As String
        ''' <summary>
        ''' "S" or "N", taken from AnonimizarIgefe.
        ''' </summary>
        Public Property Anonimizado As String
        Public Property IdEE As Integer
        Public Property SNSEE As String
        Public Property CodigoEnquadramento As String
        Public Property PlataformaConsentimento As String
        ''' <summary>
        ''' JSON of an IgefeLIB Disciplina; Generate skips rows where it is empty or "{}" and
        ''' deserializes it with ServiceStack FromJson.
        ''' </summary>
        Public Property DisciplinaIgefe As String
        Public Property NISSEE As String
        Public Property idTipoDocEE As Integer
        Public Property tipoEE As Integer
        Public Property nome_ee As String
        Public Property dt_nasc_ee As Date
        Public Property sexo_ee As String
        Public Property NaturalidadeEE As Integer
        Public Property NacionalidadeEE As Integer
        Public Property morada_ee As String
        Public Property id_cp_ee As Integer
        Public Property residencia As String
        Public Property TlfAluno As String
        Public Property EmailAluno As String
        Public Property TlmAluno As String
        ''' <summary>
        ''' Student-level year. The regular branch reads FK_Nivel (or NivelPIEF); the profissional
        ''' branch copies the turma FK_Ano.
        ''' </summary>
        Public Property FK_AnoAluno As Integer
        Public Property codEscola As String

        Public Property PK_Curso As String
        ''' <summary>
        ''' Prefixed class code. It keys the per-export cache of GetCodigoDGEstE results and decides
        ''' which rows survive the final deduplication.
        ''' </summary>
        Public Property CodigoTurma As String
        Public Property FK_Ano As Integer
        Public Property NomeTurma As String
        Public Property PK_Disciplina As String
        Public Property PK_NivelEnsino As Integer
        Public Property Nome As String
        Public Property Sexo As String
        Public Property IDNacionalidade As Integer
        Public Property IDNaturalidade As Integer
        Public Property IDCP As Integer
        Public Property NEE As Boolean
        Public Property Escalao As String
        Public Property Processo As Integer
        Public Property MatricEletronica As String
        Public Property IDTipoDoc As Integer
        Public Property OutroDocIdent As String
        Public Property DataNascimento As Date
        Public Property NIF As String
        Public Property NISS As String
        Public Property SNS As String
        Public Property ValidadeDocIdent As Date
        ''' <summary>
        ''' Per-discipline situation code ("MA", "AM", "EF", or an end-of-year result "CO", "NC" or
        ''' "PA"), with its date in DataSituacao.
        ''' </summary>
        Public Property Situacao As String
        Public Property DataSituacao As Date
        ''' <summary>
        ''' Enrolment-level code; "TR" makes Generate send the student's enrolment entry without
        ''' classes.
        ''' </summary>
        Public Property SituacaoGlobal As String
        ''' <summary>
        ''' Enrolment date read from the row. It opens every period in the export and picks the
        ''' surviving rows in the final deduplication.
        ''' </summary>
        Public Property DataMatriculaSituacaoGlobal As Date
        ''' <summary>
        ''' Nullable because it is set only when a real situation date exists (year after 1900).
        ''' </summary>
        Public Property DataSituacaoGlobal As Date?
        Public Property regular As Boolean
        Public Property profissional As Boolean
        Public Property recorrente As Boolean
        Public Property efa As Boolean
        Public Property NIF_EE As String
        ''' <summary>
        ''' At most one of this and ContactoTelemovel_EE is filled. GetDataSource tries the mobile
        ''' number first and reads the landline only when the mobile does not parse as Integer.
        ''' </summary>
        Public Property ContactoTelefonico_EE As Integer?
        Public Property ContactoTelemovel_EE As Integer?
        Public Property OutroDocIdent_EE As String
        Public Property EMail_EE As String
        Public Property ParametroDisciplinaMISI As String
        Public Property FormacaoSecundario As String
        Public Property tp_crs As String
        ''' <summary>
        ''' Discipline grades. GetDataSource builds this as a list, but Generate sends Nothing
        ''' instead of an empty list when there are no grades.
        ''' </summary>
        Public Property lAvaliacao As List(Of Avaliacao)
        ''' <summary>
        ''' UFCD codes of the modules linked to the enrolment line. Generate emits one discipline
        ''' per code when the row's discipline is the module-based one.
        ''' </summary>
        Public Property lUFCD As List(Of String)
        Public Property lAvaliacaoModulos As List(Of Avaliacao)
        ''' <summary>
        ''' Replaces the default modality code for level 5 courses, and area_rch becomes the RCH
        ''' course area. Both stay Nothing outside level 5.
        ''' </summary>
        Public Property override_mdl As String
        Public Property area_rch As String
    End Class
    ''' <summary>
    ''' Contact type codes written into the PCon_v2 and PConEe_v2 entries.
    ''' </summary>
    Dim TelefoneResidencia As String = "TLF_RES"
    Dim TelefoneEmprego As String = "TLF_EMP"
    Dim Telemovel As String = "TLM"
    Dim Email As String = "EML"

    ''' <summary>
    ''' Grade type codes: a grade is tagged QTA when IsNumeric accepts its text (e.g. "14") and QLA
    ''' otherwise.
    ''' </summary>
    Dim Qualitativa As String = "QLA"
    Dim Quantitativa As String = "QTA"

    ''' <summary>
    ''' Returns (student payload, enrolment payload), both sharing the export date, software,
    ''' version, school unit and year string from SharedVars. A student enters lAln only in the same
    ''' branch that adds its enrolment entry, so the two lists stay aligned.
    ''' </summary>
    Public Function Generate() As Tuple(Of EXP_Aluno_IGEFE.JS_Aluno_v2, EXP_Aluno_IGEFE.JS_Matricula_v2)
        Dim _DataExportacao = SharedVars.DataExportacao.To_ddmmyyyy_ZeroPadded
        ' End of the school year, used as the closing date of classes, consents and profiles:
        ' AnoLetivo 2023 gives 31/08/2024.
        Dim _dataFimAnoLetivo = New Date(SharedVars.AnoLetivo + 1, 8, 31).To_ddmmyyyy_ZeroPadded

        ' Two-digit year pair: 2023 gives "23" and "24", so anoLetivoStr is "2324". Substring(2,
        ' 2) needs a year of at least four digits.
        Dim anoStr = SharedVars.AnoLetivo.ToString.Substring(2, 2)
        Dim anoStrProx = (SharedVars.AnoLetivo + 1).ToString.Substring(2, 2)
        Dim anoLetivoStr = $"{anoStr}{anoStrProx}"

        Dim lRegisto As List(Of registo) = GetDataSource()

        ' Guardian ids are split by app so consents are read from the matching store; efa rows are
        ' grouped with the regular ones.
        Dim lregular = lRegisto.FindAll(Function(x) x.regular OrElse x.efa)
        Dim lIdEEAlunos = lregular.Select(Function(x) x.IdEE).ToList
        Dim lProfissional = lRegisto.FindAll(Function(x) x.profissional)
        Dim lIdEEProf = lProfissional.Select(Function(x) x.IdEE).ToList
        ' Loaded once for every student; the lookup further down matches on both IdEE and App.
        Dim lConsent As List(Of ConsentimentosEE) = GetConsentimentos(lIdEEAlunos, lIdEEProf)

        ' Each distinct school code becomes one PEsc_v2 block, unless none of its students
        ' qualifies.
        Dim lEscolas = lRegisto.Select(Function(x) x.codEscola).Distinct

        Dim lEsc As New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.PEsc_v2)
        Dim lAln As New List(Of EXP_Aluno_IGEFE.PAln_v2)

        ' Caches GetCodigoDGEstE by class code for the whole export, so a class shared by several
        ' students or schools is looked up only once.
        Dim dicTrma As New Dictionary(Of String, String)
        For Each codEsc In lEscolas
            Dim alunosPorEscola As New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.PAln_v2)
            Dim lTmp = lRegisto.Where(Function(x) x.codEscola = codEsc)
            ' Projects only the student and enrolment columns, leaving out class and discipline
            ' data, and then applies Distinct to that projection.
            Dim lAlunos = (From t In lTmp
                           Select t.Nome, t.DataNascimento, t.Sexo, t.IDNacionalidade, t.IDCP, t.NEE, t.Escalao, t.Processo, t.MatricEletronica, t.PK_NivelEnsino,
                               t.regular, t.profissional, t.recorrente, t.efa, t.IDTipoDoc, t.OutroDocIdent, t.NIF, t.NIF_EE, t.ContactoTelefonico_EE, t.NISS,
                               t.SNS, t.ValidadeDocIdent, t.DataMatriculaSituacaoGlobal, t.idTipoDocEE, t.id_cp_ee, t.ContactoTelemovel_EE, t.nome_ee, t.dt_nasc_ee, t.sexo_ee, t.NaturalidadeEE,
                               t.NacionalidadeEE, t.tipoEE, t.NISSEE, t.morada_ee, t.residencia, t.TlfAluno, t.TlmAluno, t.EmailAluno, t.IDNaturalidade, t.OutroDocIdent_EE,
                               t.EMail_EE, t.FK_AnoAluno, t.IdIgefe, t.SituacaoGlobal, t.tp_crs, t.CodigoEnquadramento, t.PlataformaConsentimento, t.SNSEE, t.IdEE, t.Anonimizado,
                               t.IdMatricula, t.area_rch, t.override_mdl).Distinct

            ' Highest year level first. Because lAln is checked by student number, the first
            ' exported projection of a student wins and later ones (lower levels, or the same
            ' student under another school) are skipped. A projection that fails the document or
            ' discipline checks adds nothing to lAln, so a later one can still be exported.
            For Each regist In lAlunos.OrderByDescending(Function(x) x.FK_AnoAluno)
                If Not lAln.Any(Function(x) x.num_al_ext = regist.Processo.ToString) Then
                    Dim diVal = GetCodigoPostal(regist.IDCP)
                    Dim ase As String = ""
                    ' Maps the escalão suffix to an ASE code: a value ending in "B" gives "ASE_B".
                    ' Any other ending leaves ase empty, and no ASE profile is written.
                    If Not String.IsNullOrEmpty(regist.Escalao) Then
                        If regist.Escalao.EndsWith("A") Then
                            ase = "ASE_A"
                        ElseIf regist.Escalao.EndsWith("B") Then
                            ase = "ASE_B"
                        ElseIf regist.Escalao.EndsWith("C") Then
                            ase = "ASE_C"
                        End If
                    End If

                    Dim tp_doc As String = ""
                    ' Document number with every space removed; Nothing becomes "".
                    Dim num_doc As String = If(regist.OutroDocIdent Is Nothing, "", regist.OutroDocIdent).Replace(" ", "").Trim
                    Dim dig_doc As String = ""

                    ' Only these document type ids produce a tp_doc. For any other id tp_doc stays
                    ' empty and the student is skipped below.
                    If {3, 4, 5, 6, 55}.Contains(regist.IDTipoDoc) Then
                        tp_doc = SharedFunctions.GetTipoIdent(regist.IDTipoDoc)

                        If Trim(num_doc) = "0" Then num_doc = ""
                        ' A 12-character type 5 number is split into body and check part:
                        ' "123456789ZX0" gives dig_doc "9ZX0" and num_doc "12345678". Replace
                        ' removes every occurrence of those four characters, not just the tail.
                        If regist.IDTipoDoc = 5 And num_doc.Length = 12 Then
                            dig_doc = num_doc.Substring(8, 4)
                            num_doc = num_doc.Replace(dig_doc, "")
                        End If

                    End If
                    ' Without a document type the student produces neither a student entry nor an
                    ' enrolment entry.
                    If Not String.IsNullOrEmpty(tp_doc) Then
                        Dim nac_pais_doc = "PT"
                        ' "AUT" documents keep "PT". Other types look up the student's
                        ' nationality, which itself falls back to "PT" when no row is found.
                        If tp_doc <> "AUT" Then nac_pais_doc = GetNacionalidade(regist.IDNacionalidade)

                        Dim lPDi As New List(Of EXP_Aluno_IGEFE.PDi_v2) From {
                                New EXP_Aluno_IGEFE.PDi_v2(tp_doc, num_doc, dig_doc, regist.NIF, regist.NISS, regist.SNS, regist.ValidadeDocIdent.To_ddmmyyyy_ZeroPadded, nac_pais_doc)
                            }

                        ' All rows of this student in this school, across classes and disciplines.
                        Dim lRegReg = lTmp.Where(Function(tt) tt.Processo = regist.Processo)
                        ' One entry per distinct class and enrolment combination the student has
                        ' in this school.
                        Dim lTurma = (From tt In lRegReg Select tt.CodigoTurma, tt.FK_Ano, tt.NomeTurma, tt.PK_NivelEnsino, tt.regular, tt.profissional, tt.efa, tt.recorrente, tt.PK_Curso, tt.tp_crs, tt.IdMatricula, tt.IdTurma, tt.App).Distinct
                        Dim lTrmPAlu As New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.TrmPAlu_v2)

                        For Each cls In lTurma

                            Dim dscpls_trm As New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrm_v2)

                            ' Rows for this class and enrolment whose course flags match the
                            ' projection being exported, reduced to the discipline-level fields.
                            Dim lRegDisc = (From dta In lRegReg
                                            Where dta.CodigoTurma = cls.CodigoTurma AndAlso
                                                dta.Processo = regist.Processo AndAlso
                                                dta.IdMatricula = cls.IdMatricula AndAlso
                                                dta.regular = regist.regular AndAlso
                                                dta.profissional = regist.profissional AndAlso
                                                dta.recorrente = regist.recorrente AndAlso
                                                dta.efa = regist.efa AndAlso
                                                dta.recorrente = regist.recorrente
                                            Select dta.DisciplinaIgefe, dta.DataSituacao, dta.Situacao, dta.ParametroDisciplinaMISI, dta.FormacaoSecundario, dta.lAvaliacao, dta.lAvaliacaoModulos, dta.lUFCD).Distinct

                            For Each tmp1 In lRegDisc

                                ' Rows whose IGEFE discipline is empty or the literal "{}" are not
                                ' exported.
                                If Not String.IsNullOrEmpty(tmp1.DisciplinaIgefe) AndAlso tmp1.DisciplinaIgefe <> "{}" Then

                                    Dim oDisIgefe = tmp1.DisciplinaIgefe.FromJson(Of IgefeLIB.Models.Disciplina)
                                    ' The module-based discipline is expanded into one discipline
                                    ' per UFCD code of the row; the row's own discipline code is
                                    ' not emitted.
                                    If oDisIgefe.cod_disciplina = IGEFEAlunosService_v2.DisciplinaPorModulos.cod_disciplina Then

                                        For Each uFCD In tmp1.lUFCD

                                            ' Stays Nothing unless at least one module grade
                                            ' matches this UFCD code.
                                            Dim lAvaliacaoModulos As List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrmAvl_v2) = Nothing

                                            If tmp1.lAvaliacaoModulos IsNot Nothing Then
                                                For Each f In tmp1.lAvaliacaoModulos.FindAll(Function(x) x.UFCD = uFCD)
                                                    If lAvaliacaoModulos Is Nothing Then lAvaliacaoModulos = New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrmAvl_v2)
                                                    lAvaliacaoModulos.Add(New EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrmAvl_v2(f.Data, f.TipoAval, f.Nota))
                                                Next
                                            End If

                                            ' The code is resolved by prefixing "UFCD". Codes with
                                            ' no match are dropped, and their grades go with them.
                                            Dim lDisc As List(Of IgefeLIB.Models.Disciplina) = IgefeLIB.Services.DisciplinasManager.SearchUFCD("UFCD" & uFCD)

                                            If lDisc.Any Then
                                                dscpls_trm.Add(New EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrm_v2(lDisc.First.cod_disciplina, tmp1.DataSituacao.To_ddmmyyyy_ZeroPadded, tmp1.Situacao, tmp1.ParametroDisciplinaMISI, tmp1.FormacaoSecundario, lAvaliacaoModulos))
                                            End If

                                        Next

                                        ' Skips the ordinary discipline path for this row.
                                        Continue For

                                    End If

                                    ' Stays Nothing when the row has no grades, rather than
                                    ' becoming an empty list.
                                    Dim lAvaliacao As List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrmAvl_v2) = Nothing

                                    If tmp1.lAvaliacao IsNot Nothing Then
                                        For Each f In tmp1.lAvaliacao

                                            If lAvaliacao Is Nothing Then lAvaliacao = New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrmAvl_v2)
                                            lAvaliacao.Add(New EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrmAvl_v2(f.Data, f.TipoAval, f.Nota))
                                        Next
                                    End If

                                    dscpls_trm.Add(New EXP_Aluno_IGEFE.JS_Matricula_v2.DscplsTrm_v2(oDisIgefe.cod_disciplina, tmp1.DataSituacao.To_ddmmyyyy_ZeroPadded, tmp1.Situacao, tmp1.ParametroDisciplinaMISI, tmp1.FormacaoSecundario, lAvaliacao))

                                End If
                            Next

                            ' A class with no exportable discipline is not listed for the student.
                            If dscpls_trm.Any Then

                                ' Year level adjusted by RetificaAnoParaExportacao and floored at
                                ' 0.
                                Dim tmpAno = SharedFunctions.RetificaAnoParaExportacao(cls.FK_Ano)
                                If tmpAno < 0 Then tmpAno = 0

                                Dim codTurmaCurso As String = ""
                                ' Keyed by class code alone, so the first IdTurma and App seen for
                                ' a code decide the cached value.
                                If Not dicTrma.ContainsKey(cls.CodigoTurma) Then
                                    codTurmaCurso = DataAcessFactorys.TurmasIgefeFactory.GetCodigoDGEstE(cls.IdTurma, cls.App)
                                    dicTrma(cls.CodigoTurma) = codTurmaCurso
                                Else
                                    codTurmaCurso = dicTrma(cls.CodigoTurma)
                                End If

                                ' Class entry running from the student's enrolment date to 31
                                ' August of the next year. Its single course block takes cycle,
                                ' modality and course type from SharedFunctions and the year from
                                ' tmpAno.
                                lTrmPAlu.Add(New EXP_Aluno_IGEFE.JS_Matricula_v2.TrmPAlu_v2(cls.CodigoTurma, cls.NomeTurma, regist.DataMatriculaSituacaoGlobal.To_ddmmyyyy_ZeroPadded, _dataFimAnoLetivo, New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.TrmPCrs_v2) From {New EXP_Aluno_IGEFE.JS_Matricula_v2.TrmPCrs_v2(SharedFunctions.GetCCL(regist.PK_NivelEnsino), tmpAno.ToString, SharedFunctions.GetMdl(regist.PK_NivelEnsino, regist.profissional, regist.recorrente, regist.efa), SharedFunctions.Get_tp_crs(cls.FK_Ano, regist.regular, regist.profissional), cls.PK_Curso)}, dscpls_trm, codTurmaCurso))
                            End If
                        Next

                        ' The student is exported only if at least one class kept disciplines;
                        ' otherwise nothing is added for this projection.
                        If lTrmPAlu.Any(Function(x) x.dscpls_trm.Any) Then

                            Dim tmpAnoAluno = SharedFunctions.RetificaAnoParaExportacao(regist.FK_AnoAluno)
                            If tmpAnoAluno < 0 Then tmpAnoAluno = 0

                            Dim lprfPAlu As List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.PrfPAlu_v2) = Nothing
                            ' ASE profile, only when an ASE code was derived above; it uses the
                            ' enrolment date and the end-of-year date.
                            If Not String.IsNullOrEmpty(ase) Then lprfPAlu = New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.PrfPAlu_v2) From {New EXP_Aluno_IGEFE.JS_Matricula_v2.PrfPAlu_v2("ASE", ase, regist.DataMatriculaSituacaoGlobal.To_ddmmyyyy_ZeroPadded, New Date(SharedVars.AnoLetivo + 1, 8, 31).To_ddmmyyyy_ZeroPadded)}

                            ' NEE students get an EIC profile, and the list is created if the ASE
                            ' step left it Nothing.
                            If regist.NEE Then
                                Dim EIC = New EXP_Aluno_IGEFE.JS_Matricula_v2.PrfPAlu_v2("EIC", "EIC_EIC", regist.DataMatriculaSituacaoGlobal.To_ddmmyyyy_ZeroPadded, New Date(SharedVars.AnoLetivo + 1, 8, 31).To_ddmmyyyy_ZeroPadded)
                                If lprfPAlu Is Nothing Then lprfPAlu = New List(Of EXP_Aluno_IGEFE.JS_Matricula_v2.PrfPAlu_v2)
                                lprfPAlu.Add(EIC)
                            End If

                            ' For global situation "TR" the enrolment entry is sent without
                            ' classes.
                            If regist.SituacaoGlobal = "TR" Then lTrmPAlu = Nothing

                            Dim defMdlCod = SharedFunctions.GetMdl(regist.PK_NivelEnsino, regist.profissional, regist.recorrente, regist.efa)
                            Dim cursoRCH As String = Nothing

                            ' Level 5 rows may carry an RCH area and a modality override set in
                            ' GetDataSource. Other levels keep the default modality and no RCH
                            ' course.
                            If regist.PK_NivelEnsino = 5 Then
                                If Not String.IsNullOrEmpty(regist.area_rch) Then
                                    cursoRCH = regist.area_rch
                                End If
                                If Not String.IsNullOrEmpty(regist.override_mdl) Then
                                    defMdlCod = regist.override_mdl
                                End If
                            End If


                            ' Enrolment entry for the school block; several positional fields are
                            ' sent as empty strings.
                            alunosPorEscola.Add(New EXP_Aluno_IGEFE.JS_Matricula_v2.PAln_v2(regist.IdIgefe, regist.SituacaoGlobal, regist.DataMatriculaSituacaoGlobal.To_ddmmyyyy_ZeroPadded, _dataFimAnoLetivo, SharedFunctions.GetCCL(regist.PK_NivelEnsino), tmpAnoAluno.ToString, defMdlCod, "", "", regist.tp_crs, "", cursoRCH, lprfPAlu, lTrmPAlu))

                            Dim PK_Curso = lTurma.FirstOrDefault(Function(x) x.FK_Ano = lTurma.Max(Function(f) f.FK_Ano)).PK_Curso

                            ' The guardian's number gets the same space removal and type 5 split
                            ' as the student's, but its type comes from GetTipoIdentEE for any id.
                            Dim num_doc_ee As String = If(regist.OutroDocIdent_EE Is Nothing, "", regist.OutroDocIdent_EE).Replace(" ", "").Trim
                            Dim dig_doc_ee As String = ""

                            Dim tp_doc_ee As String = SharedFunctions.GetTipoIdentEE(regist.idTipoDocEE)
                            If regist.idTipoDocEE = 5 And num_doc_ee.Length = 12 Then
                                dig_doc_ee = num_doc_ee.Substring(8, 4)
                                num_doc_ee = num_doc_ee.Replace(dig_doc_ee, "")
                            End If

                            Dim diValEE = GetCodigoPostal(regist.id_cp_ee)

                            Dim lCon_EE As List(Of EXP_Aluno_IGEFE.PConEe_v2) = Nothing
                            Dim lCns_EE As List(Of EXP_Aluno_IGEFE.PCnsEe_v2) = Nothing

                            ' The guardian contact list stays Nothing when neither number is
                            ' present; GetDataSource fills at most one of them.
                            If regist.ContactoTelefonico_EE.HasValue OrElse regist.ContactoTelemovel_EE.HasValue Then
                                lCon_EE = New List(Of EXP_Aluno_IGEFE.PConEe_v2)
                                If regist.ContactoTelefonico_EE.HasValue Then lCon_EE.Add(New EXP_Aluno_IGEFE.PConEe_v2(TelefoneResidencia, regist.ContactoTelefonico_EE.ToString))
                                If regist.ContactoTelemovel_EE.HasValue Then lCon_EE.Add(New EXP_Aluno_IGEFE.PConEe_v2(Telemovel, regist.ContactoTelemovel_EE.ToString))
                            End If

                            ' Consents are stored per app, so profissional students look theirs up
                            ' under the profissional app id.
                            Dim App = SharedVars.App.AlunosBasico
                            'criar um ee por professional
                            If regist.profissional Then App = SharedVars.App.AlunosProfissional
                            ' Each consent code becomes one PCnsEe_v2 entry over the enrolment
                            ' period, tagged with the row's consent platform.
                            Dim lCons = lConsent.FirstOrDefault(Function(x) x.IdEE = regist.IdEE AndAlso x.App = App)
                            If Not lCons Is Nothing Then
                                lCns_EE = New List(Of EXP_Aluno_IGEFE.PCnsEe_v2)
                                For Each tmpCons In lCons.Consentimentos
                                    lCns_EE.Add(New EXP_Aluno_IGEFE.PCnsEe_v2(regist.PlataformaConsentimento, tmpCons, regist.DataMatriculaSituacaoGlobal.To_ddmmyyyy_ZeroPadded, _dataFimAnoLetivo))
                                Next
                            End If

                            ' The guardian period starts no earlier than 1 September of the school
                            ' year. For AnoLetivo 2023, an enrolment on 15/07/2023 starts
                            ' 01/09/2023, while one on 10/10/2023 keeps its own date.
                            Dim dataInicio As Date = If(regist.DataMatriculaSituacaoGlobal < New Date(SharedVars.AnoLetivo, 9, 1), New Date(SharedVars.AnoLetivo, 9, 1), regist.DataMatriculaSituacaoGlobal)

                            ' Single guardian record. GetNacionalidade converts both the
                            ' naturalidade and nationality ids and also supplies the document and
                            ' address country.
                            Dim lEE As List(Of EXP_Aluno_IGEFE.PEe_v2) = New List(Of EXP_Aluno_IGEFE.PEe_v2) From {
                                New EXP_Aluno_IGEFE.PEe_v2(regist.nome_ee, regist.dt_nasc_ee.To_ddmmyyyy_ZeroPadded, regist.sexo_ee, GetNacionalidade(regist.NaturalidadeEE), GetNacionalidade(regist.NacionalidadeEE), dataInicio.To_ddmmyyyy_ZeroPadded, _dataFimAnoLetivo, SharedFunctions.GetParentesco(regist.tipoEE), "", New List(Of EXP_Aluno_IGEFE.PDisEe_v2) From {
                                    New EXP_Aluno_IGEFE.PDisEe_v2(tp_doc_ee, num_doc_ee, dig_doc_ee, regist.NIF_EE, regist.NISSEE, regist.SNSEE, "", GetNacionalidade(regist.NacionalidadeEE))
                                }, New List(Of EXP_Aluno_IGEFE.PMorEe_v2) From {New EXP_Aluno_IGEFE.PMorEe_v2("1", GetNacionalidade(regist.NacionalidadeEE), regist.morada_ee, diValEE.Item1, diValEE.Item2, diValEE.Item3)}, lCon_EE, lCns_EE)
                            }

                            ' Student address: postal code parts come from GetCodigoPostal and the
                            ' country from the nationality id.
                            Dim lMor As New List(Of EXP_Aluno_IGEFE.PMor_v2) From {
                                    New EXP_Aluno_IGEFE.PMor_v2("1", GetNacionalidade(regist.IDNacionalidade), regist.residencia, diVal.Item1, diVal.Item2, diVal.Item3)
                                }

                            Dim lCon As List(Of EXP_Aluno_IGEFE.PCon_v2) = Nothing
                            ' Stays Nothing when the student has no phone, mobile or e-mail; each
                            ' value present adds one tagged entry.
                            If Not String.IsNullOrEmpty(regist.TlfAluno) OrElse Not String.IsNullOrEmpty(regist.TlmAluno) OrElse Not String.IsNullOrEmpty(regist.EmailAluno) Then
                                lCon = New List(Of EXP_Aluno_IGEFE.PCon_v2)
                                If Not String.IsNullOrEmpty(regist.TlfAluno) Then lCon.Add(New EXP_Aluno_IGEFE.PCon_v2(TelefoneResidencia, regist.TlfAluno))
                                If Not String.IsNullOrEmpty(regist.TlmAluno) Then lCon.Add(New EXP_Aluno_IGEFE.PCon_v2(Telemovel, regist.TlmAluno))
                                If Not String.IsNullOrEmpty(regist.EmailAluno) Then lCon.Add(New EXP_Aluno_IGEFE.PCon_v2(Email, regist.EmailAluno))
                            End If
                            ' Student entry; its num_al_ext is the student number checked at the
                            ' top of the loop.
                            lAln.Add(New EXP_Aluno_IGEFE.PAln_v2(regist.IdIgefe, regist.Processo.ToString, regist.Nome, regist.DataNascimento.To_ddmmyyyy_ZeroPadded, regist.Sexo, GetNacionalidade(regist.IDNaturalidade), GetNacionalidade(regist.IDNacionalidade), regist.Anonimizado, lPDi, lEE, lMor, lCon))
                        End If
                    End If
                End If
            Next

            ' Schools whose students were all skipped produce no block.
            If alunosPorEscola.Any Then lEsc.Add(New EXP_Aluno_IGEFE.JS_Matricula_v2.PEsc_v2(codEsc, alunosPorEscola))

        Next

        Return Tuple.Create(Of EXP_Aluno_IGEFE.JS_Aluno_v2, EXP_Aluno_IGEFE.JS_Matricula_v2)(New EXP_Aluno_IGEFE.JS_Aluno_v2(_DataExportacao, SharedVars.Software, SharedVars.Versao, SharedVars.CodUnidadeOrganica, anoLetivoStr, lAln), New EXP_Aluno_IGEFE.JS_Matricula_v2(_DataExportacao, SharedVars.Software, SharedVars.Versao, SharedVars.CodUnidadeOrganica, anoLetivoStr, lEsc))
    End Function
    ''' <summary>
    ''' Returns (4-digit code, 3-digit extension, locality) for a postal code id. No row gives
    ''' ("0000", "000", ""). Otherwise missing parts take those defaults and short ones are
    ''' left-padded with zeros: Codigo "100" and CP3 "5" become "0100" and "005".
    ''' </summary>
    Private Function GetCodigoPostal(idCP As Integer) As Tuple(Of String, String, String)
        Dim dtCP = SQL.Q(BdItem.DB_MISI, $"select {DALMISI.T_Codigos_Postai.Columns.Codigo}, {DALMISI.T_Codigos_Postai.Columns.CP3}, {DALMISI.T_Codigos_Postai.Columns.Localidade} from {DALMISI.Tables.T_Codigos_Postai} where {DALMISI.T_Codigos_Postai.Columns.Id} = @idCP", SQL.Parameter("idCP", idCP))
        If dtCP.Rows.Count = 0 Then
            Return Tuple.Create(Of String, String, String)("0000", "000", "")
        Else
            Return Tuple.Create(Of String, String, String)(dtCP.Rows(0).Try(Of String)("Codigo", "0000").PadLeft(4, "0"c), dtCP.Rows(0).Try(Of String)("CP3", "000").PadLeft(3, "0"c), dtCP.Rows(0).Try(DALMISI.T_Codigos_Postai.Columns.Localidade))
        End If
    End Function
    ''' <summary>
    ''' Returns the trimmed nationality sigla for an id, or "PT" when the id has no row or the cell
    ''' is empty. Generate also uses it for naturalidade and country fields.
    ''' </summary>
    Private Function GetNacionalidade(id As Integer) As String
        Dim nacs = SQL.Q(BdItem.DB_MISI, $"select {DALMISI.Nacionalidade_Misi.Columns.Sigla} from {DALMISI.Tables.Nacionalidade_Misi} where {DALMISI.Nacionalidade_Misi.Columns.Pk_NacionalidadeMISI} = @id", SQL.Parameter("id", id))
        If nacs.Rows.Count = 0 Then
            Return "PT"
        Else
            Return nacs.FirstCell(Of String)("PT").Trim
        End If
    End Function
    ''' <summary>
    ''' Consent codes of one guardian within one app; the same guardian can have one entry per app.
    ''' </summary>
    Private Class ConsentimentosEE
        Public Property IdEE As Integer
        Public Property App As AppItem
        Public Property Consentimentos As List(Of String)
    End Class
    ''' <summary>
    ''' Reads consents once per app and groups them by guardian id. An empty id list skips its
    ''' query.
    ''' </summary>
    Private Function GetConsentimentos(lIdEEAlunos As List(Of Integer), lIdEEProf As List(Of Integer)) As List(Of ConsentimentosEE)
        Dim l As New List(Of ConsentimentosEE)
        If lIdEEAlunos.Any Then
            Dim lConsent As List(Of EEConsentimento) = DataAcessFactorys.ConsentimentoFactory.GetByEEs(lIdEEAlunos, SharedVars.App.AlunosBasico)
            ' Each distinct guardian gets one entry holding all of its consent codes for that app.
            For Each idEE In lConsent.Select(Function(x) x.IdEE).Distinct
                Dim newConsEE As New ConsentimentosEE With {.App = SharedVars.App.AlunosBasico, .IdEE = idEE}
                newConsEE.Consentimentos = lConsent.FindAll(Function(x) x.IdEE = idEE).Select(Function(x) x.CodigoConsentimento).ToList
                l.Add(newConsEE)
            Next
        End If
        If lIdEEProf.Any Then
            Dim lConsent As List(Of EEConsentimento) = DataAcessFactorys.ConsentimentoFactory.GetByEEs(lIdEEProf, SharedVars.App.AlunosProfissional)
            For Each idEE In lConsent.Select(Function(x) x.IdEE).Distinct
                Dim newConsEE As New ConsentimentosEE With {.App = SharedVars.App.AlunosProfissional, .IdEE = idEE}
                newConsEE.Consentimentos = lConsent.FindAll(Function(x) x.IdEE = idEE).Select(Function(x) x.CodigoConsentimento).ToList
                l.Add(newConsEE)
            Next

        End If
        Return l
    End Function
    ''' <summary>
    ''' Builds one registo per exportable enrolment line, first from the regular database and then,
    ''' when SharedVars.temProfissional is set, from the profissional one. It finally keeps, for
    ''' each repeated student number, only the rows of the latest enrolment. Grades, situations and
    ''' end-of-year results are resolved here, so Generate only has to regroup them.
    ''' </summary>
    Private Function GetDataSource() As List(Of registo)
        Dim sqlQuery As String
        ' Maps a turma id to (code used in IdTurma and CodigoTurma, name suffix). Item throws
        ' KeyNotFoundException for a turma missing from it, so every exported turma must be
        ' covered.
        Dim dcAgrups As Dictionary(Of Integer, Tuple(Of Integer, String)) = New SharedFunctions().GetDicionarioDeAgrupacoesRegular()
        Dim lRegisto = New List(Of registo)
        ' The CASE columns use the enrolment-level situation and date unless the class year is 14,
        ' 15 or 16 or the enrolment situation is 1, 6 or 8; in those cases the line-level values
        ' are used. tp_crs is derived from the class year. The D_DisciplinaTurmaMISI join keeps
        ' only disciplines flagged for export whose level matches the enrolment or is unset.
        sqlQuery = "select e.CodigoEscolaMISI, c.Codigo_Interno, c.PK_Curso, t.PK_Turma, t.FK_Ano, t.Designacao, d.PK_Disciplina, c.FK_NivelEnsino, i.pk_identaluno, i.NOME, i.SEXO, i.ID_Nacionalidade, i.ID_Codigo_Postal, m.AlunoComNEE, m.EscalaoAse,  i.NumeroProcesso, m.IDMatriculaMISI, i.ID_TipoDocIdent, i.OutroDocIdent, i.Nascimento, i.NFiscal, DataMatricula, m.FK_SituacaoDaMatricula, m.DataSituacaoDaMatricula, CASE WHEN (t.fk_ano not in (14, 15, 16) AND m.FK_SituacaoDaMatricula NOT IN (1, 6, 8)) THEN m.FK_SituacaoDaMatricula ELSE lm.FK_SituacaoMatricula END AS FK_SituacaoMatricula, CASE WHEN (t.fk_ano not in (14, 15, 16) AND m.FK_SituacaoDaMatricula NOT IN (1, 6, 8)) THEN m.DataSituacaoDaMatricula ELSE lm.DataSituacao END AS DataSituacao, ee.NIF as NIF_EE, ee.Telefone as Telefone_EE, ee.telemovel as Telemovel_EE, ee.DocIdent as OutroDocIdent_EE, ee.Email as Email_EE, m.FK_Nivel, m.pk_matricula, lm.Pk_LinhaMatricula, m.TransitaExtenso, PK_MatrizCurricular, dtmisi.Igefe, dtmisi.CodigoMISI, dtmisi.ParametroDisciplinaMISI, cTipoSec.Fk_TipoDisciplina, cTipo.Designacao as TipoDisciplinaSecundario, ID_IGEFE," &
        "case when (isnull(t.FK_Ano, 0) in (18, 19, 20)) then 'CEF1' when (isnull(t.FK_Ano, 0) in (21, 22)) then 'CEF2' when (isnull(t.FK_Ano, 0) = 23) then 'CEF3' when (isnull(t.FK_Ano, 0) = 47) then 'CEF4' when (isnull(t.FK_Ano, 0) in (42, 43)) then 'CEF5' when (isnull(t.FK_Ano, 0) in (44)) then 'CEF6' else 'REG' end COLLATE database_default [tp_crs], " &
        "PLNM.Parametro ParametroPLNM, i.Id_NaturalidadePais, i.n_benef SNS, i.SubsidioNumero NISS, i.ValidadeDocIdent, i.TELEFONE1 TlfAluno, i.EMAIL EmailAluno, i.Telemovel TlmAluno, i.Residencia, ee.Nome nome_ee, ee.DataNascimento dt_nasc_ee, ee.Sexo sexo_ee, ee.FK_Naturalidade NaturalidadeEE, ee.FK_Nacionalidade NacionalidadeEE, ee.Residencia morada_ee, ee.FK_CodigoPostal id_cp_ee, ee.Tipo, ee.IdTipoDoc IdTipoDocEE, ee.niss NISSEE, FK_GrupoOpcaoDisciplinar, ee.CodigoEnquadramento, ee.PlataformaConsentimento, ee.sns SNSEE, ee.PK_EncarregadoEducacao, i.AnonimizarIgefe, NivelPIEF, AlunoPIEF " &
        "from M_Matricula m join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " &
        "join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
        "join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
        "join M_Turma t on oc.FK_Turma = PK_Turma " &
        "join C_MatrizCurricular on oc.fk_matrizcurricular = PK_MatrizCurricular " &
        "join C_Curso c on FK_Curso = PK_Curso " &
        "join C_Disciplina d on FK_Disciplina = PK_Disciplina" &
        " join " & SQL.GetBdName(BdItem.DB_GLOBAL) & ".dbo.D_EscolasAgrupamento e on t.fk_escola= PK_EscolaAgrupamento" &
        " join " & SQL.GetBdName(BdItem.DB_GLOBAL) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno" &
        " join D_DisciplinaTurmaMISI dtmisi on PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and PK_Turma = dtmisi.FK_Turma and dtmisi.AppItem = 2 and (dtmisi.fk_nivel = m.fk_nivel or isnull(dtmisi.fk_nivel, 0) = 0)" &
        " left join " & SQL.GetBdName(BdItem.DB_GLOBAL) & ".dbo.D_EncarregadoEducacao EE on EE.PK_EncarregadoEducacao = m.FK_EncarregadoEducacao " &
        "left join C_CorrespondenciaTipoDisciplinasSecundario cTipoSec on cTipoSec.Fk_MatrizCurricular = PK_MatrizCurricular " &
        "left join C_TipoDisciplinaSecundario cTipo on cTipo.Pk_TipoDisciplina = cTipoSec.Fk_TipoDisciplina " &
        "left join " & SQL.GetBdName(BdItem.DB_GLOBAL) & ".dbo.M_ParametroMega PLNM on lm.Pk_LinhaMatricula = PLNM.IdLinhaMatricula and App = 2 " &
        "where AnoLectivo = @AnoLetivo and dtmisi.ExportarParaMISI = 1 and m.ExportaAlunoMISI = 1"

        Dim dtReg = SQL.Q(BdItem.DB_REGULAR, sqlQuery, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo))

        ' Year names used to build class codes from 2023 on.
        Dim lNomeAnos = (New DALIDENT.NomeAnoEscolarCollection).Load.ToList

        If dtReg.Rows.Count > 0 Then

            ' An empty id list returns at once, which also skips the profissional block and the
            ' final deduplication.
            Dim lIdMatric = dtReg.Distinct("pk_matricula")
            If Not lIdMatric.Any Then
                Return lRegisto
            End If

            Dim lIdTurma = dtReg.Distinct("PK_Turma")
            Dim lIdLnMatric = dtReg.Distinct("Pk_LinhaMatricula")

            ' Per-turma overrides of parameter and IGEFE discipline, matched later by turma,
            ' enrolment and matrix.
            Dim lParamDisci = New GalmelioServices.GLOBAL_.MISIService().GetParametroDisciplinaTurmaMISIAluno(lIdTurma, SharedVars.App.AlunosBasico)

            ' Highest FK_Avaliacao per enrolment line, used for the end-of-year result of
            ' secondary disciplines; the enrolment ids are written straight into the IN list.
            Dim dtReg_Notas_Secundario As Dictionary(Of Integer, Integer) = SQL.Q(BdItem.DB_REGULAR, $"select FK_LinhaMatricula, max(FK_Avaliacao) AS FK_Avaliacao from M_LinhaMatriculaNotasSecundario join M_LinhaMatriculaNotas on Fk_LinhaMatriculaNotas = PK_LinhaMatriculaNota join m_linhamatricula on fk_linhamatricula = pk_linhamatricula where fk_matricula  in ({String.Join(", ", lIdMatric)}) group by FK_LinhaMatricula", SQL.EmptyParam).ToDictionary(Of Integer, Integer)("FK_LinhaMatricula", "FK_Avaliacao")

            ' End of the third period for the year. With no row it defaults to 01/01/1900, so the
            ' end-of-year branch below runs for every "MA" line.
            Dim dtFimAnoLetivo As Date = SQL.Q(BdItem.DB_GLOBAL, "select max(p3datafim) from d_anoLectivo where fk_escola = 1 and Ano = @AnoLetivo", SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).FirstCell(Of Date)(New Date(1900, 1, 1))

            Dim dtRegNotas As DataTable = Nothing
            ' Grades are fetched in chunks of line ids, with 2000 given as the chunk size, and
            ' merged into one table.
            For Each sld In Utils.UtilService.GetSplittedList(Of Integer)(lIdLnMatric, 2000)
                Dim q = $"select PK_LinhaMatricula, Nota1P, Nota2P, Nota3P, NotaCF, Nota_CFD from M_LinhaMatricula join M_LinhaMatriculaNotas on PK_LinhaMatricula = FK_LinhaMatricula left join M_LinhaMatriculaNotasSecundario on PK_LinhaMatriculaNota = Fk_LinhaMatriculaNotas where PK_LinhaMatricula IN ({String.Join(", ", sld)})"
                If dtRegNotas Is Nothing Then dtRegNotas = SQL.Q(BdItem.DB_REGULAR, q) Else dtRegNotas.Merge(SQL.Q(BdItem.DB_REGULAR, q))
            Next

            ' Moment grades for the whole year, read only in semester mode; the year is
            ' concatenated into the query text.
            Dim dtRegNotasMomentos As DataTable = SQL.Q(BdItem.DB_REGULAR, "select Disciplina, Aluno, Turma, Momento, Valor from Avaliacao join AvaliacaoNotas n on NotaId = n.Id  where Actividade = 'Avaliacao' and AnoLectivo = " & SharedVars.AnoLetivo & " And AplicacaoOrigem = 2")

            Dim examesService As New EnsinoBasico.ExamesService

            ' Vars for Modulos Vocacional
            Dim lLinhaMatriculaModuloVocacional As New List(Of DALENSINOBASICO.LinhaMatriculaModuloVocacional)
            Dim lMatrizModuloVocacional As New List(Of DALENSINOBASICO.MatrizModuloVocacional)
            Dim dtMOdulosVocacional As DataTable = Nothing
            ' Module data is read in three steps: lines to matrix modules, the matrix modules
            ' themselves, then their grades. Each step runs only if the previous one found
            ' something.
            If lIdLnMatric.Any Then
                For Each splittedList In Utils.UtilService.GetSplittedList(Of Integer)(lIdLnMatric, 2000)
                    lLinhaMatriculaModuloVocacional.AddRange(New DALENSINOBASICO.LinhaMatriculaModuloVocacionalCollection().Where(DALENSINOBASICO.LinhaMatriculaModuloVocacional.Columns.Fk_LinhaMatricula, SubSonic.Comparison.In, splittedList).Load.GetList)
                Next

                If lLinhaMatriculaModuloVocacional.Any Then
                    For Each splittedList In Utils.UtilService.GetSplittedList(Of Integer)(lLinhaMatriculaModuloVocacional.Select(Function(x) x.Fk_MatrizModuloVocacional).ToList, 2000)
                        lMatrizModuloVocacional.AddRange(New DALENSINOBASICO.MatrizModuloVocacionalCollection().Where(DALENSINOBASICO.MatrizModuloVocacional.Columns.Pk_MatrizModuloVocacional, SubSonic.Comparison.In, splittedList).Load.GetList)
                    Next
                    If lMatrizModuloVocacional.Any Then
                        ' Matrix and module ids are quoted and joined to form the IN lists.
                        Dim sDisc = String.Join(", ", lMatrizModuloVocacional.Select(Function(x) $"'{x.Fk_MatrizCurricular}'").ToList)
                        Dim sModulo = String.Join(", ", lMatrizModuloVocacional.Select(Function(x) $"'{x.Pk_MatrizModuloVocacional}'").ToList)
                        dtMOdulosVocacional = SQL.Q(BdItem.DB_REGULAR, "select Disciplina, Modulo, Aluno, Turma, Data, Valor " & vbCrLf &
                            "from Avaliacao " & vbCrLf &
                            "join AvaliacaoNotas n on NotaId = n.Id  " & vbCrLf &
                            "where Modulo in (" & sModulo & ") And Disciplina in (" & sDisc & ") And AnoLectivo = " & SharedVars.AnoLetivo & " And AplicacaoOrigem = 2")
                    End If
                End If
            End If

            For Each dr As DataRow In dtReg.Rows

                Dim FK_SituacaoSg = dr.Try(Of Integer)("FK_SituacaoDaMatricula", 0)
                Dim DataMatriculaSituacaoGlobal = dr.Try(Of Date)("DataSituacaoDaMatricula", New Date(1900, 1, 1))

                Dim FK_SituacaoMist = dr.Try(Of Integer)("FK_SituacaoMatricula", 0)

                ' Only lines whose resolved situation is one of these ids become rows; the
                ' enrolment-level id in FK_SituacaoSg is kept separately.
                If {1, 2, 3, 4, 10, 11}.Contains(FK_SituacaoMist) Then
                    Dim idTurma As Integer = dr.Try(Of Integer)("PK_Turma", 0)
                    Dim codTrma = dcAgrups.Item(idTurma)

                    Dim idAluno As Integer = dr.Try(Of Integer)("pk_identaluno", 0)

                    Dim registo As New registo
                    registo.IdTurma = codTrma.Item1
                    registo.App = SharedVars.App.AlunosBasico
                    registo.IdEE = dr.Try(Of Integer)("PK_EncarregadoEducacao", 0)
                    registo.SNSEE = dr.Try(Of String)("SNSEE")
                    registo.CodigoEnquadramento = dr.Try(Of String)("CodigoEnquadramento")
                    registo.PlataformaConsentimento = dr.Try(Of String)("PlataformaConsentimento")
                    registo.Anonimizado = If(dr.Try(Of Boolean)("AnonimizarIgefe", False), "S", "N")

                    ' An empty consent platform falls back to a fixed code.
                    If String.IsNullOrEmpty(registo.PlataformaConsentimento) Then registo.PlataformaConsentimento = "INOVARALUNOS"

                    registo.DisciplinaIgefe = dr.Try(Of String)("Igefe")
                    registo.NISSEE = dr.Try(Of String)("NISSEE")
                    registo.idTipoDocEE = dr.Try(Of Integer)("IdTipoDocEE", 0)
                    registo.tipoEE = dr.Try(Of Integer)("Tipo", 0)
                    registo.nome_ee = dr.Try(Of String)("nome_ee")
                    registo.dt_nasc_ee = dr.Try(Of Date)("dt_nasc_ee", New Date(1900, 1, 1))
                    registo.sexo_ee = dr.Try(Of String)("sexo_ee")
                    registo.NaturalidadeEE = dr.Try(Of Integer)("NaturalidadeEE", 0)
                    registo.NacionalidadeEE = dr.Try(Of Integer)("NacionalidadeEE", 0)
                    registo.morada_ee = dr.Try(Of String)("morada_ee")
                    registo.id_cp_ee = dr.Try(Of Integer)("id_cp_ee", 0)

                    registo.residencia = dr.Try(Of String)("Residencia")
                    registo.TlfAluno = dr.Try(Of String)("TlfAluno")
                    registo.EmailAluno = dr.Try(Of String)("EmailAluno")
                    registo.TlmAluno = dr.Try(Of String)("TlmAluno")

                    registo.IdIgefe = dr.Try(Of String)("ID_IGEFE")

                    ' PIEF students use NivelPIEF, keeping the FK_Nivel value when that column is
                    ' empty.
                    registo.FK_AnoAluno = dr.Try(Of Integer)("FK_Nivel", 0)
                    If dr.Try(Of Boolean)("AlunoPIEF", False) Then
                        registo.FK_AnoAluno = dr.Try(Of Integer)("NivelPIEF", registo.FK_AnoAluno)
                    End If


                    registo.codEscola = dr.Try(Of String)("CodigoEscolaMISI")
                    registo.Escalao = dr.Try(Of String)("EscalaoAse")
                    registo.FK_Ano = dr.Try(Of Integer)("FK_Ano", 0)

                    registo.IDCP = dr.Try(Of Integer)("ID_Codigo_Postal", 0)
                    registo.IDNacionalidade = dr.Try(Of Integer)("ID_Nacionalidade", 0)
                    registo.IDNaturalidade = dr.Try(Of Integer)("Id_NaturalidadePais", 0)
                    registo.IDTipoDoc = dr.Try(Of Integer)("ID_TipoDocIdent", 0)
                    registo.MatricEletronica = dr.Try(Of String)("IDMatriculaMISI")
                    registo.NEE = dr.Try(Of Boolean)("AlunoComNEE", False)
                    registo.Nome = dr.Try(Of String)("NOME")
                    registo.NISS = dr.Try(Of String)("NISS")
                    registo.SNS = dr.Try(Of String)("SNS")
                    registo.ValidadeDocIdent = dr.Try(Of Date)("ValidadeDocIdent", New Date(1900, 1, 1))
                    registo.NomeTurma = codTrma.Item2
                    registo.OutroDocIdent = dr.Try(Of String)("OutroDocIdent")

                    ' Course, discipline and class keys are prefixed per source with the
                    ' SharedVars prefixes.
                    registo.PK_Curso = SharedVars.regularPrefixCurso & dr.Try(Of String)("PK_Curso")

                    Dim PK_Disc As Integer = dr.Try(Of Integer)("PK_Disciplina", 0)

                    registo.PK_Disciplina = SharedVars.regularPrefixDisciplina & PK_Disc
                    registo.PK_NivelEnsino = dr.Try(Of Integer)("FK_NivelEnsino", 0)
                    registo.Processo = dr.Try(Of Integer)("NumeroProcesso", 0)
                    registo.Sexo = dr.Try(Of String)("SEXO")
                    registo.DataNascimento = dr.Try(Of Date)("Nascimento", New Date(1900, 1, 1))
                    registo.NIF = dr.Try(Of String)("NFiscal")

                    registo.regular = True
                    registo.profissional = False
                    registo.recorrente = False
                    registo.efa = False

                    registo.tp_crs = dr.Try(Of String)("tp_crs")

                    registo.ParametroDisciplinaMISI = dr.Try(Of String)("ParametroDisciplinaMISI", "")

                    ' For level 5 courses the Codigo_Interno value selects the modality override
                    ' and the RCH area.
                    If registo.PK_NivelEnsino = 5 Then

                        Dim PK_MatrizCurricular As Integer = dr.Try(Of Integer)("Codigo_Interno", 0)

                        Dim cursosEAE As Integer() = {340, 341, 342, 343, 344, 345, 346, 347, 639, 640, 641, 642, 643, 644, 645, 646}
                        Dim cursosPIP As New List(Of Integer) From {278, 200, 279, 201, 280, 202, 281, 203, 613, 614, 615, 616, 635, 636, 637, 638, 697, 698, 699, 700}

                        ' Each code maps to at most one area, since the four lists below share no
                        ' value; e.g. 616 gives "AV" and 697 gives "CT".
                        If cursosEAE.Contains(PK_MatrizCurricular) Then
                            registo.override_mdl = "EAE"
                        End If

                        If PK_MatrizCurricular = 9128 Then
                            registo.override_mdl = "PIP"
                        End If

                        If {203, 281, 281, 616, 638, 700}.Contains(PK_MatrizCurricular) Then
                            registo.area_rch = "AV"
                        End If
                        If {635, 635, 613, 278, 200, 200, 278, 697}.Contains(PK_MatrizCurricular) Then
                            registo.area_rch = "CT"
                        End If

                        If {636, 636, 279, 201, 201, 279, 614, 698}.Contains(PK_MatrizCurricular) Then
                            registo.area_rch = "CS"
                        End If

                        If {637, 637, 615, 280, 202, 202, 280, 699}.Contains(PK_MatrizCurricular) Then
                            registo.area_rch = "LH"
                        End If

                    End If

                    ' From 2023 the class code also carries the year designation and the name:
                    ' prefix, Item1, "-", designation, Item2. With Item1 57, designation D and
                    ' Item2 "B" it reads prefix & "57-DB".
                    If SharedVars.AnoLetivo >= 2023 Then

                        Dim nomeTurma As String = ""

                        Dim pkNomeAnoEscolar As Integer = registo.FK_AnoAluno
                        ' Levels below 9 take the designation from the class year instead of the
                        ' student's level; no match leaves it empty.
                        If registo.FK_AnoAluno < 9 Then pkNomeAnoEscolar = dr.Try(Of Integer)("FK_Ano", 0)

                        Dim oNomeAno As DALIDENT.NomeAnoEscolar = lNomeAnos.FirstOrDefault(Function(x) x.Pk_NomeAnoEscolar = pkNomeAnoEscolar)
                        If oNomeAno IsNot Nothing Then
                            nomeTurma = oNomeAno.Designacao
                        End If

                        registo.CodigoTurma = SharedVars.regularPrefixTurma & codTrma.Item1 & "-" & nomeTurma & codTrma.Item2

                    Else
                        registo.CodigoTurma = SharedVars.regularPrefixTurma & codTrma.Item1
                    End If

                    Dim idMatricula As Integer = dr.Try(Of Integer)("PK_Matricula", 0)
                    Dim idMatriz As Integer = dr.Try(Of Integer)("PK_MatrizCurricular", 0)

                    registo.IdMatricula = idMatricula


                    ' The turma override's parameter name replaces the default only when it is
                    ' longer than 3 characters after trimming ("ab" is ignored). A non-empty IGEFE
                    ' value replaces DisciplinaIgefe.
                    Dim pMaisDisci = lParamDisci.FirstOrDefault(Function(x) x._FKTurma = idTurma AndAlso x._FKMatricula = idMatricula AndAlso x._PKMatriz = idMatriz)
                    If pMaisDisci IsNot Nothing Then
                        If Trim(pMaisDisci._NomeParametro).Length > 3 Then
                            registo.ParametroDisciplinaMISI = pMaisDisci._NomeParametro
                        End If
                        If Not String.IsNullOrEmpty(pMaisDisci._Igefe) Then
                            registo.DisciplinaIgefe = pMaisDisci._Igefe

                        End If
                    End If

                    ' A PLNM parameter wins over both the default and the turma override.
                    If Not String.IsNullOrEmpty(dr.Try(Of String)("ParametroPLNM")) Then
                        registo.ParametroDisciplinaMISI = dr.Try(Of String)("ParametroPLNM")
                    End If

                    registo.FormacaoSecundario = ""

                    Dim pkLinhaMatricula As Integer = dr.Try(Of Integer)("Pk_LinhaMatricula", 0)

                    Dim DataMatricula = dr.Try(Of Date)("DataMatricula", New Date(1900, 1, 1))
                    Dim DataSituacao = dr.Try(Of Date)("DataSituacao", New Date(1900, 1, 1))

                    ' Class years 14, 15 and 16 are treated as secondary disciplines.
                    Dim isDisciplinaSecundario As Boolean = {14, 15, 16}.Contains(registo.FK_Ano)
                    registo.DataMatriculaSituacaoGlobal = DataMatricula
                    ' The local DataMatriculaSituacaoGlobal is the enrolment situation date, not
                    ' the property of the same name, which was just set to DataMatricula. The
                    ' line's situation date is kept only when that enrolment date is real.
                    If DataMatriculaSituacaoGlobal.Year > 1900 Then registo.DataSituacaoGlobal = DataSituacao

                    ' Both branches resolve Situacao in the same way; the secondary branch only
                    ' adds the FormacaoSecundario code.
                    If isDisciplinaSecundario Then
                        registo.FormacaoSecundario = SharedFunctions.GetFormacaoSecundario(dr.Try(Of String)("TipoDisciplinaSecundario", ""), 0)
                        ' Enrolment situation 3 forces "MA" dated at enrolment with global "TR";
                        ' otherwise GetSituacao maps the line situation.
                        If FK_SituacaoSg = 3 Then
                            registo.Situacao = "MA"
                            registo.DataSituacao = DataMatricula
                            registo.SituacaoGlobal = "TR"
                        Else
                            Dim tmp As Tuple(Of String, Date) = GetSituacao(FK_SituacaoMist, DataMatricula, DataSituacao)
                            registo.Situacao = tmp.Item1
                            registo.DataSituacao = tmp.Item2
                        End If
                    Else

                        If FK_SituacaoSg = 3 Then
                            registo.Situacao = "MA"
                            registo.DataSituacao = DataMatricula
                            registo.SituacaoGlobal = "TR"
                        Else
                            Dim tmp As Tuple(Of String, Date) = GetSituacao(FK_SituacaoMist, DataMatricula, DataSituacao)
                            registo.Situacao = tmp.Item1
                            registo.DataSituacao = tmp.Item2
                        End If
                    End If

                    ' Overwrites SituacaoGlobal from the enrolment-level id, which gives "TR"
                    ' again for id 3. Only the code is used, not the date.
                    Dim tmpSit = GetSituacaoGlobal(FK_SituacaoSg, DataMatricula, DataMatriculaSituacaoGlobal)
                    registo.SituacaoGlobal = tmpSit.Item1

                    registo.NIF_EE = dr.Try(Of String)("NIF_EE", "")
                    registo.ContactoTelefonico_EE = Nothing
                    registo.ContactoTelemovel_EE = Nothing
                    Dim num As Integer = 0
                    ' The mobile number wins over the landline. Integer.TryParse rejects embedded
                    ' spaces and values above 2147483647, so "912 345 678" sets neither field.
                    If Integer.TryParse(dr.Try(Of String)("Telemovel_EE", ""), num) Then
                        registo.ContactoTelemovel_EE = num
                    ElseIf Integer.TryParse(dr.Try(Of String)("Telefone_EE", ""), num) Then
                        registo.ContactoTelefonico_EE = num
                    End If
                    registo.OutroDocIdent_EE = dr.Try(Of String)("OutroDocIdent_EE", "")
                    registo.EMail_EE = dr.Try(Of String)("Email_EE", "")

                    registo.lAvaliacao = New List(Of registo.Avaliacao)

                    ' Grades for this enrolment line from the merged table; only the first match
                    ' is read.
                    Dim adrs As DataRow() = dtRegNotas.Select($"PK_LinhaMatricula = {pkLinhaMatricula}")
                    Dim notaCF As String = ""
                    Dim notaCFD As String = ""

                    If adrs.Length > 0 Then
                        notaCF = adrs.First.Try(Of String)("NotaCF")
                        notaCFD = adrs.First.Try(Of String)("Nota_CFD")
                    End If

                    Dim notaFinalInd As String = ""

                    ' Semester mode reads grades per evaluation moment; otherwise the period
                    ' columns 1P, 2P and 3P are used.
                    If SharedVars.semestres Then
                        Dim tipoDisciplinaSecundario = dr.Try(Of Integer)("Fk_TipoDisciplina", 0)
                        Dim grupoOpcaoDisciplinar = dr.Try(Of Integer)("FK_GrupoOpcaoDisciplinar", 0)

                        Dim lMomentos = SharedVars.momentosAvaliacao.Select(Function(x) x.Id).ToList

                        ' The Disciplina column is compared as exact text against this JSON key,
                        ' e.g. {"IdDisciplina":12,"IdGrupo":0,"IdTipo":0}.
                        Dim sDisci As String = $"{{""IdDisciplina"":{PK_Disc},""IdGrupo"":{grupoOpcaoDisciplinar},""IdTipo"":{tipoDisciplinaSecundario}}}"
                        ' Aluno and Turma are matched on the raw ids, not the agrupamento code.
                        Dim drSmst = dtRegNotasMomentos.Select($"Disciplina = '{sDisci}' and Aluno = '{idAluno}' and Turma = '{idTurma}'")

                        For Each momClass In SharedVars.momentosAvaliacao
                            ' Intercalar moments are not exported.
                            If momClass.Intercalar Then Continue For

                            Dim nota_Mom = drSmst.Where(Function(x) x.Try(Of Integer)("Momento", 0) = momClass.Id)
                            If nota_Mom.Any Then
                                Dim notaStr = nota_Mom.First.Try(Of String)("Valor")
                                ' Other moments export their own value dated at the moment's end.
                                ' The moment with PeriodoClassico 3 exports CFD, else CF, else its
                                ' own value, dated at the end of period 3, and only when a row for
                                ' that moment exists.
                                If momClass.PeriodoClassico <> 3 Then
                                    If Not String.IsNullOrEmpty(notaStr) Then registo.lAvaliacao.Add(New registo.Avaliacao(notaStr, momClass.Fim.To_ddmmyyyy_ZeroPadded, If(IsNumeric(notaStr), Quantitativa, Qualitativa)))
                                Else

                                    If Not String.IsNullOrEmpty(notaCFD) Then
                                        registo.lAvaliacao.Add(New registo.Avaliacao(notaCFD, SharedVars.dataFim3P.To_ddmmyyyy_ZeroPadded, If(IsNumeric(notaCFD), Quantitativa, Qualitativa)))
                                    ElseIf Not String.IsNullOrEmpty(notaCF) Then
                                        registo.lAvaliacao.Add(New registo.Avaliacao(notaCF, SharedVars.dataFim3P.To_ddmmyyyy_ZeroPadded, If(IsNumeric(notaCF), Quantitativa, Qualitativa)))
                                    ElseIf Not String.IsNullOrEmpty(notaStr) Then
                                        ' Recorded only when the final value came from the moment
                                        ' itself, so the exam score appended later can be compared
                                        ' with it.
                                        notaFinalInd = notaStr
                                        registo.lAvaliacao.Add(New registo.Avaliacao(notaStr, SharedVars.dataFim3P.To_ddmmyyyy_ZeroPadded, If(IsNumeric(notaStr), Quantitativa, Qualitativa)))
                                    End If
                                End If
                            End If
                        Next

                    ElseIf adrs.Length > 0 Then

                        Dim nota1P As String = adrs.First.Try(Of String)("Nota1P")
                        Dim nota2P As String = adrs.First.Try(Of String)("Nota2P")
                        Dim nota3P As String = adrs.First.Try(Of String)("Nota3P")

                        ' The period 3 value is recorded even when CFD or CF is exported instead.
                        notaFinalInd = nota3P

                        If Not String.IsNullOrEmpty(nota1P) Then registo.lAvaliacao.Add(New registo.Avaliacao(nota1P, SharedVars.dataFim1P.To_ddmmyyyy_ZeroPadded, If(IsNumeric(nota1P), Quantitativa, Qualitativa)))

                        If Not String.IsNullOrEmpty(nota2P) Then registo.lAvaliacao.Add(New registo.Avaliacao(nota2P, SharedVars.dataFim2P.To_ddmmyyyy_ZeroPadded, If(IsNumeric(nota2P), Quantitativa, Qualitativa)))

                        ' Final grade priority is CFD, then CF, then period 3, all dated at the
                        ' end of period 3; CF "14" with an empty CFD exports "14".
                        If Not String.IsNullOrEmpty(notaCFD) Then
                            registo.lAvaliacao.Add(New registo.Avaliacao(notaCFD, SharedVars.dataFim3P.To_ddmmyyyy_ZeroPadded, If(IsNumeric(notaCFD), Quantitativa, Qualitativa)))
                        ElseIf Not String.IsNullOrEmpty(notaCF) Then
                            registo.lAvaliacao.Add(New registo.Avaliacao(notaCF, SharedVars.dataFim3P.To_ddmmyyyy_ZeroPadded, If(IsNumeric(notaCF), Quantitativa, Qualitativa)))
                        ElseIf Not String.IsNullOrEmpty(nota3P) Then
                            registo.lAvaliacao.Add(New registo.Avaliacao(nota3P, SharedVars.dataFim3P.To_ddmmyyyy_ZeroPadded, If(IsNumeric(nota3P), Quantitativa, Qualitativa)))
                        End If

                    End If

                    ' After the year end, lines still in "MA" get an end-of-year result dated 31
                    ' July of the next year.
                    If Now > dtFimAnoLetivo AndAlso registo.Situacao = "MA" Then

                        Dim tmp2 As Tuple(Of String, Date)

                        If isDisciplinaSecundario Then
                            ' Secondary lines with no grade entry keep "MA".
                            If dtReg_Notas_Secundario.ContainsKey(pkLinhaMatricula) Then
                                tmp2 = GetAverbamentoDisciplinaSecundario(dtReg_Notas_Secundario(pkLinhaMatricula))
                                If Not String.IsNullOrEmpty(tmp2.Item1) Then
                                    registo.Situacao = tmp2.Item1
                                    registo.DataSituacao = tmp2.Item2
                                End If
                            End If

                        Else
                            ' For basic lines, the exam service's final score marks a failure when
                            ' it is numeric and CInt of it passes Between(1, 2); an empty score
                            ' sets isNulo.
                            Dim notaFinal = examesService.GetFinalScore(idMatricula, PK_Disc)

                            Dim any As Boolean = False
                            Dim isNulo As Boolean = False
                            If IsNumeric(notaFinal.NotaFinal) AndAlso CInt(notaFinal.NotaFinal).Between(1, 2) Then any = True
                            If String.IsNullOrEmpty(notaFinal.NotaFinal) Then isNulo = True


                            Dim TransitaExtenso = dr.Try("TransitaExtenso")

                            ' any goes in the negativa position, where it forces "NC"; otherwise
                            ' TransitaExtenso is mapped.
                            tmp2 = GetAverbamentoBasico(TransitaExtenso, any, isNulo)
                            If Not String.IsNullOrEmpty(tmp2.Item1) Then
                                registo.Situacao = tmp2.Item1
                                registo.DataSituacao = tmp2.Item2
                            End If

                            ' A positive numeric final score is appended, dated the day after the
                            ' end of period 3, unless it equals notaFinalInd. With "3" recorded, a
                            ' score of "4" is added and a score of "3" is not.
                            If IsNumeric(notaFinal.NotaFinal) AndAlso CInt(notaFinal.NotaFinal) > 0 Then
                                If notaFinal.NotaFinal <> notaFinalInd Then registo.lAvaliacao.Add(New registo.Avaliacao(notaFinal.NotaFinal, SharedVars.dataFim3P.AddDays(1).To_ddmmyyyy_ZeroPadded, If(IsNumeric(notaFinal.NotaFinal), Quantitativa, Qualitativa)))

                            End If
                        End If
                    End If

                    registo.lAvaliacaoModulos = New List(Of registo.Avaliacao)
                    registo.lUFCD = New List(Of String)

                    ' Module codes and grades linked to this enrolment line.
                    Dim lLnModVoc = lLinhaMatriculaModuloVocacional.FindAll(Function(x) x.Fk_LinhaMatricula = pkLinhaMatricula)
                    If lLnModVoc.Any Then
                        Dim lModVocMatriz = lMatrizModuloVocacional.FindAll(Function(x) lLnModVoc.Select(Function(y) y.Fk_MatrizModuloVocacional).Contains(x.Pk_MatrizModuloVocacional))
                        If lModVocMatriz IsNot Nothing Then
                            ' lUFCD takes the Cod of every linked matrix module, whether graded or
                            ' not.
                            registo.lUFCD = lModVocMatriz.Select(Function(x) x.Cod).ToList
                        End If
                        If lModVocMatriz.Any AndAlso dtMOdulosVocacional IsNot Nothing Then

                            For Each m In lModVocMatriz
                                ' Uses the first grade row for the module and student; empty
                                ' values are skipped.
                                Dim avals = dtMOdulosVocacional.Select($"Disciplina = '{m.Fk_MatrizCurricular}' AND Modulo = '{m.Pk_MatrizModuloVocacional}' AND Aluno = '{idAluno}'")
                                If avals.Count > 0 Then
                                    Dim nota = avals.First.Try(Of String)("Valor")
                                    Dim notaData = avals.First.Try(Of Date)("Data", New Date(1900, 1, 1))
                                    If Not String.IsNullOrEmpty(nota) Then
                                        registo.lAvaliacaoModulos.Add(New registo.Avaliacao(m.Cod, nota, notaData.To_ddmmyyyy_ZeroPadded, If(IsNumeric(nota), Quantitativa, Qualitativa)))
                                    End If
                                End If
                            Next
                        End If
                    End If
                    lRegisto.Add(registo)
                End If
            Next
        End If

        '************************** PROFISSIONAL *******************************
        If SharedVars.temProfissional Then

            ' Same turma mapping as in the regular branch, for profissional turmas.
            Dim dcAgrupProf As Dictionary(Of Integer, Tuple(Of Integer, String)) = New SharedFunctions().GetDicionarioDeAgrupacoesProfissional()

            ' School code used when a row has no CodigoEscolaMISI (the school join is a left
            ' join); 0 when nothing is found.
            Dim codEscola As Integer = SQL.Q(BdItem.DB_PROFISSIONAL, $"select top(1) Cod_Escola from D_Escola join {SQL.GetBdName(BdItem.DB_MISI)}.dbo.Escolas_MISI on FK_EscolaMISI = PK_EscolaMISI", SQL.EmptyParam).FirstCell(Of Integer)(0)

            ' Lowest line situation id per exportable enrolment; when it is empty the profissional
            ' branch adds nothing.
            Dim dicSitMat As Dictionary(Of Integer, Integer) = SQL.Q(BdItem.DB_PROFISSIONAL, "select pk_matricula, min(fk_situacaomatricula) SituacaoGlobal from m_matricula join m_linhamatricula on PK_Matricula = FK_Matricula join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno join M_OfertaCurricular on FK_OfertaCurricular = PK_OfertaCurricular join M_Turma on FK_Turma = PK_Turma where anolectivo = @AnoLetivo and ExportarMISI = 1 and ExportarTurmaParaMISI = 1 group by pk_matricula", SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).ToDictionary(Of Integer, Integer)("pk_matricula", "SituacaoGlobal")

            If dicSitMat.Any Then

                Dim sql2 = DAL.DB.Select($"{DAL.LinhaMatricula.Fk_MatriculaColumn.QualifiedName}   PK_Matricula ",
                                         $"{DAL.MatrizCurricular.Fk_DisciplinaColumn.QualifiedName}   PK_Disciplina ",
                                         $"{DAL.MatrizCurricular.OrdemColumn.QualifiedName} Ordem ",
                                         $"{DAL.MatrizCurricular.Fk_GrupoOpcaoDisciplinarColumn.QualifiedName}   Fk_GrupoOpcaoDisciplinar , {DAL.LinhaMatricula.ClassificacaoFinalColumn.QualifiedName}   NotaDisciplina ",
                                         $"{DAL.LinhaMatriculaModulo.NotaColumn.QualifiedName} Nota ",
                                         $"{DAL.LinhaMatriculaModulo.DataNotaColumn.QualifiedName} DataNota ",
                                         $"{DAL.ModuloCurricular.CodigoColumn.QualifiedName} CodigoModulo ",
                                         $"{DAL.ModuloCurricular.DesignacaoColumn.QualifiedName} DesignacaoModulo ",
                                         $"{DAL.OfertaCurricular.Fk_TurmaColumn.QualifiedName} PK_Turma ").From(DAL.Matricula.Schema).
                    InnerJoin(DAL.LinhaMatricula.Fk_MatriculaColumn, DAL.Matricula.Pk_MatriculaColumn).
                    InnerJoin(DAL.OfertaTurno.Pk_OfertaTurnoColumn, DAL.LinhaMatricula.Fk_OfertaTurnoColumn).
                    InnerJoin(DAL.OfertaCurricular.Pk_OfertaCurricularColumn, DAL.OfertaTurno.Fk_OfertaCurricularColumn).
                    InnerJoin(DAL.DistribuicaoCurricular.Pk_DistribuicaoCurricularColumn, DAL.OfertaCurricular.Fk_DistribuicaoCurricularColumn).
                    InnerJoin(DAL.MatrizCurricular.Pk_MatrizCurricularColumn, DAL.DistribuicaoCurricular.Fk_MatrizCurricularColumn).
                    InnerJoin(DAL.LinhaMatriculaModulo.Fk_LinhaMatriculaColumn, DAL.LinhaMatricula.Pk_LinhaMatriculaColumn).
                    InnerJoin(DAL.DistribuicaoModulo.Pk_DistribuicaoModuloColumn, DAL.LinhaMatriculaModulo.Fk_DistribuicaoModuloColumn).
                    InnerJoin(DAL.ModuloCurricular.Pk_ModuloCurricularColumn, DAL.DistribuicaoModulo.Fk_ModuloCurricularColumn).BuildSqlStatement

                ' Module grades for these enrolments only, restricted to modules with hours above
                ' 0, module situation 1 or unset, and a grade date present.
                Dim profissionalNotasTbl As DataTable = SQL.Q(BdItem.DB_PROFISSIONAL, $"{sql2} where {DAL.Matricula.Columns.Pk_Matricula} in ({dicSitMat.Keys.ToCsv}) " &
            $" AND {DAL.DistribuicaoModulo.CargaHorariaColumn.QualifiedName} > 0 " &
            $" AND IsNull({DAL.LinhaMatriculaModulo.Fk_SituacaoModuloColumn.QualifiedName},1) = 1 " &
            " AND DataNota is not null ")

                ' One row per enrolment line with student, guardian and discipline data, taken
                ' only when both the enrolment and the class are flagged for export.
                sqlQuery = "select e.CodigoEscolaMISI, c.PK_Curso, t.PK_Turma, t.FK_Ano, t.Designacao, d.PK_Disciplina, c.FK_NivelEnsino, i.pk_identaluno, i.NOME, i.SEXO, i.ID_Nacionalidade, i.ID_Codigo_Postal, m.AlunoComNEE, m.EscalaoAse,   i.NumeroProcesso, i.ID_TipoDocIdent, i.OutroDocIdent, i.Nascimento, i.NFiscal, DataMatricula, FK_SituacaoMatricula, DataSituacao, ee.NIF as NIF_EE, ee.Telefone as Telefone_EE, ee.telemovel as Telemovel_EE, ee.Email as Email_EE, ee.DocIdent as OutroDocIdent_EE, d.Cod_MISI, d.ParametroDisciplinaMISI, ID_IGEFE, FK_ComponenteFormacao, PLNM.Parametro ParametroPLNM, pk_matricula, PK_MatrizCurricular, dtmisi.Igefe, dtmisi.CodigoMISI, dtmisi.ParametroDisciplinaMISI, i.Id_NaturalidadePais, i.n_benef SNS, i.SubsidioNumero NISS, i.ValidadeDocIdent, i.TELEFONE1 TlfAluno, i.EMAIL EmailAluno, i.Telemovel TlmAluno, i.Residencia, ee.Nome nome_ee, ee.DataNascimento dt_nasc_ee, ee.Sexo sexo_ee, ee.FK_Naturalidade NaturalidadeEE, ee.FK_Nacionalidade NacionalidadeEE, ee.Residencia morada_ee, ee.FK_CodigoPostal id_cp_ee, ee.Tipo, ee.TipoDocumentoIdentificacao IdTipoDocEE, ee.niss NISSEE, FK_GrupoOpcaoDisciplinar, ClassificacaoFinal, ee.CodigoEnquadramento, ee.PlataformaConsentimento, ee.sns SNSEE, ee.PK_EncarregadoEducacao, i.AnonimizarIgefe from M_Matricula m " &
            " join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " &
            " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
            " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
            " join M_Turma t on oc.FK_Turma = PK_Turma" &
            " join C_DistribuicaoCurricular on oc.FK_DistribuicaoCurricular = PK_DistribuicaoCurricular" &
            " join C_MatrizCurricular on fk_matrizcurricular = PK_MatrizCurricular " &
            " join C_Curso c on FK_Curso = PK_Curso" &
            " join C_Disciplina d on FK_Disciplina = PK_Disciplina " &
            $" left join {SQL.GetBdName(BdItem.DB_GLOBAL)}.dbo.D_EscolasAgrupamento e on t.FK_EscolaAgrupamento= PK_EscolaAgrupamento " &
            $" join {SQL.GetBdName(BdItem.DB_GLOBAL)}.dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " &
            " left join D_EncarregadoEducacao EE on EE.PK_EncarregadoEducacao = m.EncarregadoEducacao" &
            $" left join {SQL.GetBdName(BdItem.DB_GLOBAL)}.dbo.M_ParametroMega PLNM on lm.Pk_LinhaMatricula = PLNM.IdLinhaMatricula and App = 1" &
            $" join {SQL.GetBdName(BdItem.DB_REGULAR)}.dbo.D_DisciplinaTurmaMISI dtmisi on PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and t.PK_Turma = dtmisi.FK_Turma and dtmisi.AppItem = 1" &
            " where AnoLectivo = @AnoLetivo and m.ExportarMISI = 1 and t.ExportarTurmaParaMISI = 1"

                Dim dtProf = SQL.Q(BdItem.DB_PROFISSIONAL, sqlQuery, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo))

                If dtProf.Rows.Count > 0 Then

                    Dim lTurmas As List(Of Integer) = dtProf.Distinct("PK_Turma")

                    Dim situacaoMatriculaAberta As Integer = New GalmelioServices.GLOBAL_.Profissional.ProfissionalSituacaoDaMatricula().GetFKSituacaoMatricula("AB")
                    Dim lParamDisci = New GalmelioServices.GLOBAL_.MISIService().GetParametroDisciplinaTurmaMISIAluno(lTurmas, SharedVars.App.AlunosProfissional)
                    For Each dr As DataRow In dtProf.Rows

                        Dim FK_SituacaoMatricula = dr.Try(Of Integer)("FK_SituacaoMatricula", 0)

                        ' Only line situations 1, 3 and 4 are kept.
                        If {1, 3, 4}.Contains(FK_SituacaoMatricula) Then
                            Dim idMatricula As Integer = dr.Try(Of Integer)("pk_matricula", 0)
                            Dim idTurma As Integer = dr.Try(Of Integer)("PK_Turma", 0)
                            Dim codTrma = dcAgrupProf.Item(idTurma)


                            Dim codEsc As String = dr.Try(Of String)("CodigoEscolaMISI")

                            Dim registo As New registo With {.lUFCD = New List(Of String)}

                            registo.IdTurma = codTrma.Item1
                            registo.App = SharedVars.App.AlunosProfissional
                            registo.IdMatricula = idMatricula
                            registo.IdEE = dr.Try(Of Integer)("PK_EncarregadoEducacao", 0)
                            registo.SNSEE = dr.Try(Of String)("SNSEE")
                            registo.CodigoEnquadramento = dr.Try(Of String)("CodigoEnquadramento")
                            registo.PlataformaConsentimento = dr.Try(Of String)("PlataformaConsentimento")
                            registo.Anonimizado = If(dr.Try(Of Boolean)("AnonimizarIgefe", False), "S", "N")

                            If String.IsNullOrEmpty(registo.PlataformaConsentimento) Then registo.PlataformaConsentimento = "INOVARALUNOS"

                            registo.DisciplinaIgefe = dr.Try(Of String)("Igefe")
                            registo.NISSEE = dr.Try(Of String)("NISSEE")
                            registo.idTipoDocEE = dr.Try(Of Integer)("IdTipoDocEE", 0)
                            registo.tipoEE = dr.Try(Of Integer)("Tipo", 0)
                            registo.nome_ee = dr.Try(Of String)("nome_ee")
                            registo.dt_nasc_ee = dr.Try(Of Date)("dt_nasc_ee", New Date(1900, 1, 1))
                            registo.sexo_ee = dr.Try(Of String)("sexo_ee")
                            registo.NaturalidadeEE = dr.Try(Of Integer)("NaturalidadeEE", 0)
                            registo.NacionalidadeEE = dr.Try(Of Integer)("NacionalidadeEE", 0)
                            registo.morada_ee = dr.Try(Of String)("morada_ee")
                            registo.id_cp_ee = dr.Try(Of Integer)("id_cp_ee", 0)

                            registo.residencia = dr.Try(Of String)("Residencia")
                            registo.TlfAluno = dr.Try(Of String)("TlfAluno")
                            registo.EmailAluno = dr.Try(Of String)("EmailAluno")
                            registo.TlmAluno = dr.Try(Of String)("TlmAluno")


                            registo.IDNaturalidade = dr.Try(Of Integer)("Id_NaturalidadePais", 0)
                            registo.NISS = dr.Try(Of String)("NISS")
                            registo.SNS = dr.Try(Of String)("SNS")
                            registo.ValidadeDocIdent = dr.Try(Of Date)("ValidadeDocIdent", New Date(1900, 1, 1))

                            registo.IdIgefe = dr.Try(Of String)("ID_IGEFE")

                            ' Falls back to the school code read above when the row has none.
                            registo.codEscola = If(String.IsNullOrEmpty(codEsc), codEscola.ToString, codEsc)
                            registo.Escalao = dr.Try(Of String)("EscalaoAse")
                            registo.FK_Ano = dr.Try(Of Integer)("FK_Ano", 0)

                            ' FK_AnoAluno mirrors the class year in this branch.
                            registo.FK_AnoAluno = registo.FK_Ano

                            registo.IDCP = dr.Try(Of Integer)("ID_Codigo_Postal", 0)
                            registo.IDNacionalidade = dr.Try(Of Integer)("ID_Nacionalidade", 0)
                            registo.IDTipoDoc = dr.Try(Of Integer)("ID_TipoDocIdent", 0)
                            registo.MatricEletronica = ""
                            registo.NEE = dr.Try(Of Boolean)("AlunoComNEE", False)
                            registo.Nome = dr.Try(Of String)("NOME")
                            registo.NomeTurma = codTrma.Item2
                            registo.OutroDocIdent = dr.Try(Of String)("OutroDocIdent")

                            registo.PK_Curso = SharedVars.profissionalPrefixCurso & dr.Try(Of String)("PK_Curso")

                            Dim PK_Disc As Integer = dr.Try(Of Integer)("PK_Disciplina", 0)

                            registo.PK_Disciplina = SharedVars.profissionalPrefixDisciplina & PK_Disc
                            registo.PK_NivelEnsino = dr.Try(Of Integer)("FK_NivelEnsino", 0)

                            ' From 2023 the class code embeds "10", "11" or "12" for class years
                            ' 14, 15 and 16, and nothing for other years. Item1 88, year 15 and
                            ' Item2 "C" give prefix & "88-11C".
                            If SharedVars.AnoLetivo >= 2023 Then
                                Dim nomeTurma As String = ""
                                If registo.FK_AnoAluno = 14 Then nomeTurma = "10"
                                If registo.FK_AnoAluno = 15 Then nomeTurma = "11"
                                If registo.FK_AnoAluno = 16 Then nomeTurma = "12"
                                registo.CodigoTurma = SharedVars.profissionalPrefixTurma & codTrma.Item1 & "-" & nomeTurma & codTrma.Item2
                            Else
                                registo.CodigoTurma = SharedVars.profissionalPrefixTurma & codTrma.Item1
                            End If

                            registo.Processo = dr.Try(Of Integer)("NumeroProcesso", 0)
                            registo.Sexo = dr.Try(Of String)("SEXO")
                            registo.DataNascimento = dr.Try(Of Date)("Nascimento", New Date(1900, 1, 1))
                            registo.NIF = dr.Try(Of String)("NFiscal")
                            registo.regular = False
                            registo.profissional = True
                            registo.recorrente = False
                            registo.efa = False
                            registo.tp_crs = "CP"

                            registo.ParametroDisciplinaMISI = dr.Try(Of String)("ParametroDisciplinaMISI", "")


                            Dim PK_MatrizCurricular As Integer = dr.Try(Of Integer)("PK_MatrizCurricular", 0)
                            ' Unlike the regular branch, the override is matched on the
                            ' agrupamento code (Item1) rather than on PK_Turma.
                            Dim pMaisDisci = lParamDisci.FirstOrDefault(Function(x) x._FKTurma = codTrma.Item1 AndAlso x._FKMatricula = idMatricula AndAlso x._PKMatriz = PK_MatrizCurricular)
                            If pMaisDisci IsNot Nothing Then
                                If Trim(pMaisDisci._NomeParametro).Length > 3 Then
                                    registo.ParametroDisciplinaMISI = pMaisDisci._NomeParametro
                                End If
                                If Not String.IsNullOrEmpty(pMaisDisci._Igefe) Then
                                    registo.DisciplinaIgefe = pMaisDisci._Igefe

                                End If
                            End If

                            If Not String.IsNullOrEmpty(dr.Try(Of String)("ParametroPLNM")) Then
                                registo.ParametroDisciplinaMISI = dr.Try(Of String)("ParametroPLNM")
                            End If

                            ' "FE" unless the component id is 9 or 13, which gives "FG".
                            registo.FormacaoSecundario = "FE"
                            Dim FK_ComponenteFormacao As Integer = dr.Try(Of Integer)("FK_ComponenteFormacao", 0)
                            If FK_ComponenteFormacao = 9 OrElse FK_ComponenteFormacao = 13 Then
                                registo.FormacaoSecundario = "FG"
                            End If

                            registo.DataMatriculaSituacaoGlobal = dr.Try(Of Date)("DataMatricula", New Date(1900, 1, 1))

                            ' Line situation 4 maps to "EF" with its own date; other kept
                            ' situations map to "MA" dated at enrolment.
                            Select Case FK_SituacaoMatricula
                                Case 2
                                    registo.Situacao = "AM"
                                    registo.DataSituacao = dr.Try(Of Date)("DataSituacao", New Date(1900, 1, 1))
                                Case 4
                                    registo.Situacao = "EF"
                                    registo.DataSituacao = dr.Try(Of Date)("DataSituacao", New Date(1900, 1, 1))
                                Case Else
                                    registo.Situacao = "MA"
                                    registo.DataSituacao = dr.Try(Of Date)("DataMatricula", New Date(1900, 1, 1))
                            End Select

                            ' The global situation comes from the lowest line id of the enrolment.
                            ' The fixed ids are tested before situacaoMatriculaAberta, and an id
                            ' matching none leaves SituacaoGlobal as Nothing.
                            If dicSitMat.ContainsKey(idMatricula) Then
                                Dim sitMat As Integer = dicSitMat(idMatricula)
                                If sitMat = 1 Then
                                    registo.SituacaoGlobal = "MA"
                                ElseIf sitMat = 2 Then
                                    registo.SituacaoGlobal = "AM"
                                ElseIf sitMat = 3 Then
                                    registo.SituacaoGlobal = "TR"
                                ElseIf sitMat = 4 Then
                                    registo.SituacaoGlobal = "EF"
                                ElseIf sitMat = 6 Then
                                    registo.SituacaoGlobal = "MT"
                                ElseIf sitMat = 7 Then
                                    registo.SituacaoGlobal = "FA"
                                ElseIf sitMat = situacaoMatriculaAberta Then
                                    registo.SituacaoGlobal = "AB"
                                End If
                            Else
                                ' Enrolments missing from dicSitMat take the line situation.
                                registo.SituacaoGlobal = registo.Situacao
                            End If

                            ' A global situation other than "MA" carries the line situation date
                            ' when that date is real.
                            If registo.SituacaoGlobal <> "MA" Then
                                If registo.DataSituacao.Year > 1900 Then registo.DataSituacaoGlobal = registo.DataSituacao
                            End If

                            registo.NIF_EE = dr.Try(Of String)("NIF_EE", "")
                            registo.ContactoTelefonico_EE = Nothing
                            Dim num As Integer = 0
                            If Integer.TryParse(dr.Try(Of String)("Telemovel_EE", ""), num) Then
                                registo.ContactoTelemovel_EE = num
                            ElseIf Integer.TryParse(dr.Try(Of String)("Telefone_EE", ""), num) Then
                                registo.ContactoTelefonico_EE = num
                            End If
                            registo.EMail_EE = dr.Try(Of String)("Email_EE", "")
                            registo.OutroDocIdent_EE = dr.Try(Of String)("OutroDocIdent_EE", "")

                            registo.lAvaliacao = New List(Of registo.Avaliacao)

                            ' Module grades for this enrolment, discipline and turma.
                            Dim adrs = profissionalNotasTbl.Select($"PK_Matricula = {idMatricula} AND PK_Disciplina = {PK_Disc} AND PK_Turma = {idTurma}")

                            If adrs.Length > 0 Then

                                For Each adr In adrs
                                    Dim nota As String = adr.Try(Of String)("Nota")
                                    Dim dataNota = adr.Try(Of Date)("DataNota", New Date(1900, 1, 1))

                                    If Not String.IsNullOrEmpty(nota) Then

                                        Dim codModulo = adr.Try(Of String)("CodigoModulo")
                                        If Not String.IsNullOrEmpty(codModulo) Then

                                            ' Only module grades whose code resolves as a UFCD are
                                            ' kept. Each match overwrites DisciplinaIgefe with
                                            ' that UFCD's JSON, so the last matched module decides
                                            ' it.
                                            Dim lDisc As List(Of IgefeLIB.Models.Disciplina) = IgefeLIB.Services.DisciplinasManager.SearchUFCD("UFCD" & codModulo)

                                            If lDisc.Any Then
                                                registo.DisciplinaIgefe = lDisc.First.ToJson
                                                registo.lAvaliacao.Add(New registo.Avaliacao(nota, dataNota.To_ddmmyyyy_ZeroPadded, If(IsNumeric(nota), Quantitativa, Qualitativa)))
                                            End If
                                        End If
                                    End If

                                Next

                            End If

                            ' A positive final classification is added as a quantitative grade
                            ' dated at the end of period 3.
                            Dim classificacaoFinal As Integer = dr.Try(Of Integer)("ClassificacaoFinal", 0)
                            If classificacaoFinal > 0 Then
                                registo.lAvaliacao.Add(New registo.Avaliacao(classificacaoFinal.ToString, SharedVars.dataFim3P.To_ddmmyyyy_ZeroPadded, Quantitativa))
                            End If

                            lRegisto.Add(registo)
                        End If
                    Next
                End If
            End If
        End If

        ' From 2019, a student number with several rows keeps only the rows of its latest
        ' enrolment, across both sources.
        If SharedVars.AnoLetivo >= 2019 Then

            For Each studyGrp In lRegisto.GroupBy(Function(x) x.Processo).Where(Function(f) f.Count > 1)

                Dim Processo As Integer = studyGrp.Key
                Dim DataMatriculaSituacaoGlobal = studyGrp.Max(Function(f) f.DataMatriculaSituacaoGlobal)
                ' Among rows with the latest date, one not in "MT" is preferred; otherwise any of
                ' them is taken.
                Dim objReg = studyGrp.FirstOrDefault(Function(f) f.DataMatriculaSituacaoGlobal = DataMatriculaSituacaoGlobal And f.Situacao <> "MT")
                If objReg Is Nothing Then
                    objReg = studyGrp.FirstOrDefault(Function(f) f.DataMatriculaSituacaoGlobal = DataMatriculaSituacaoGlobal)
                End If
                ' A row of this student is removed only when its class differs from the chosen one
                ' and its date also differs from the latest. Example: with rows in class A dated
                ' 10/09 and in class B dated 05/01, B is kept and the A rows are removed; an A row
                ' dated 05/01 would stay.
                lRegisto.RemoveAll(Function(x) (x.Processo = Processo AndAlso x.CodigoTurma <> objReg.CodigoTurma) And
                               x.DataMatriculaSituacaoGlobal <> DataMatriculaSituacaoGlobal)
            Next
        End If

        Return lRegisto
    End Function

    ''' <summary>
    ''' Maps a line situation id: 2 gives "AM" and 4 gives "EF", both with the situation date; any
    ''' other id gives "MA" with the enrolment date.
    ''' </summary>
    Private Function GetSituacao(idSit As Integer, dataMatricula As Date, dataSituacao As Date) As Tuple(Of String, Date)
        If idSit = 2 Then
            Return New Tuple(Of String, Date)("AM", dataSituacao)
        ElseIf idSit = 4 Then
            Return New Tuple(Of String, Date)("EF", dataSituacao)
        Else
            Return New Tuple(Of String, Date)("MA", dataMatricula)
        End If
    End Function
    ''' <summary>
    ''' Maps the enrolment-level id to its code with the given date; unknown ids give "MA" with the
    ''' enrolment date.
    ''' </summary>
    Private Function GetSituacaoGlobal(idSit As Integer, dataMatricula As Date, dataSituacao As Date) As Tuple(Of String, Date)
        Dim sit As String = ""
        Select Case idSit
            Case 2
                sit = "AM"
            Case 3
                sit = "TR"
            Case 4
                sit = "EF"
            Case 7
                sit = "MT"
            Case 10
                sit = "AB"
            Case 11
                sit = "FA"
            Case Else
                Return New Tuple(Of String, Date)("MA", dataMatricula)
        End Select
        Return New Tuple(Of String, Date)(sit, dataSituacao)
    End Function
    ''' <summary>
    ''' End-of-year result for basic lines, dated 31 July of the next year (AnoLetivo 2023 gives
    ''' 31/07/2024). A true negativa returns "NC" before the text is read.
    ''' </summary>
    Private Function GetAverbamentoBasico(transitaExt As String, negativa As Boolean, admitidoExame As Boolean) As Tuple(Of String, Date)
        If negativa Then Return Tuple.Create(Of String, Date)("NC", New Date((SharedVars.AnoLetivo + 1), 7, 31))

        Dim aproveitamento As String = ""
        ' Any text not listed here, including Nothing, gives "PA".
        Select Case transitaExt
            Case "Concluiu"
                aproveitamento = "CO"
            Case "Não concluiu"
                aproveitamento = "NC"
            Case "Aprovado"
                aproveitamento = "CO"
            Case "Não Aprovado"
                aproveitamento = "NC"
            Case "Transita"
                aproveitamento = "CO"
            Case "Não Transita"
                aproveitamento = "NC"
            Case Else
                aproveitamento = "PA"
        End Select

        Return Tuple.Create(Of String, Date)(aproveitamento, New Date((SharedVars.AnoLetivo + 1), 7, 31))
    End Function

    ''' <summary>
    ''' Maps the highest FK_Avaliacao of a secondary line: 1 or 3 give "CO", 2 or 4 give "NC", and
    ''' anything else gives "PA", all dated 31 July of the next year.
    ''' </summary>
    Private Function GetAverbamentoDisciplinaSecundario(idAverb As Integer) As Tuple(Of String, Date)
        Dim aproveitamento As String = ""
        Select Case idAverb
            Case 1, 3 'Aprovado
                aproveitamento = "CO"
            Case 2, 4 'reprovado
                aproveitamento = "NC"
            Case Else
                aproveitamento = "PA"
        End Select

        Return Tuple.Create(Of String, Date)(aproveitamento, New Date((SharedVars.AnoLetivo + 1), 7, 31))
    End Function
End Class
