' Builds the monthly lesson-summary export: for the month of the given date it loads lesson
' summaries from the Regular database, and also from the Profissional database when that subsystem
' is active. It loads the absences recorded on the days those summaries cover and groups
' everything by school. Each summary becomes a lesson with its class, teacher, summary text and
' pupil presence list. Generate drives the flow through GetDataSource, GetFaltas and the two
' lookups. It then merges in the schools and lessons produced by ExpSumariosEmFalta_v2 for the
' same date.
Option Explicit On
Option Strict On

Imports IgefeLIB
Imports IgefeLIB.Enums
Imports IgefeLIB.Models
Imports IgefeLIB.Services
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions.DbFieldsCollection
Imports InovarMais.Core.Extensions.Reflection
Imports InovarMais.Core.Extensions.Strings
Imports InovarMais.Core.Strings
Imports InovarMais.Core.Utils
Imports InovarServices
Imports InovarDal

Public Class ExpSumarios_v2


#Region "Auxiliares"
    'Retorna codigo tfalta de acordo com tabela código ; '0=Presente’; ‘1=Justificada’; ‘2=Injustificada’; ‘3=Ausência a uma componente/bloco de formação’; ‘4=Extemporânea’; ‘5=Autorizada
    Private Function GetTipoFalta(idTipo As Integer) As String
        ' Absence type ids 1 and 5 keep their number, while 2 and 4 swap and 3 stays "3". For
        ' example, an absence of type 4 is exported as "2". Type 0 (present), type 6 and any other
        ' unmapped id give an empty code.
        Select Case idTipo
            Case 1
                Return "1"
            Case 4
                Return "2"
            Case 3
                Return "3"
            Case 2
                Return "4"
            Case 5
                Return "5"
            Case Else
                Return ""
        End Select
    End Function

#End Region
    'junta Sq_professorSumario, distribuiçãocurricular

    Private Function GetDataSource(d As Date) As List(Of registo)
        Dim agrupamentos = New SharedFunctions().GetDicionarioDeAgrupacoesRegular()


        ' Each row is one summary paired with one enrolment line, so a summary appears once per
        ' enrolled pupil of its shift.
        Dim dadosFinais As New List(Of registo)
        ' Both queries filter on the month and year in which the summary was recorded
        ' (DataGravacao), not the lesson date. They keep only disciplines and enrolments flagged
        ' for export. The literal App column tags each row by source: 2 for Regular here, 1 for
        ' Profissional below.
        Dim query As String = "select e.CodigoEscolaMISI, " &
              "dtmisi.Igefe DisciplinaIgefe, " &
              "dtmisi.CodigoMISI, " &
              "dtmisi.ParametroDisciplinaMISI, " &
              "cTipoSec.Fk_TipoDisciplina, " &
              "cTipo.Designacao as TipoDisciplinaSecundario, " &
              "s.pk_professorsumario, " &
              "s.DataSumario, " &
              "s.HoraInicio, " &
              "s.HoraTermo, " &
              "s.DescricaoSumario, " &
              "cast(p.numerocontribuinte as int) NumeroContribuinte, " &
              "p.Nome, " &
              "i.ID_IGEFE, " &
              "lm.pk_linhamatricula, " &
              "2 App, " &
              "Pk_Turma, " &
              "t.Fk_Ano " &
              "from p_professorsumario s " &
              "join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
              " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
              " join M_Turma t on oc.FK_Turma = PK_Turma " &
              " join C_MatrizCurricular on oc.fk_matrizcurricular = PK_MatrizCurricular " &
              " join D_DisciplinaTurmaMISI dtmisi on PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and PK_Turma = dtmisi.FK_Turma and dtmisi.appitem = 2 " &
              $" join {SQL.GetBdName(BdItem.Ident)}.dbo.D_EscolasAgrupamento e on t.fk_escola = PK_EscolaAgrupamento" &
              $" join {SQL.GetBdName(BdItem.Ident)}.dbo.D_Professor p on s.FK_Professor = PK_Professor" &
              " left join C_CorrespondenciaTipoDisciplinasSecundario cTipoSec on cTipoSec.Fk_MatrizCurricular = PK_MatrizCurricular " &
              " left join C_TipoDisciplinaSecundario cTipo on cTipo.Pk_TipoDisciplina = cTipoSec.Fk_TipoDisciplina " &
              " join M_linhamatricula lm on PK_OfertaTurno = lm.FK_OfertaTurno" &
              " join M_Matricula m on lm.FK_Matricula = PK_Matricula" &
              $" join {SQL.GetBdName(BdItem.Ident)}.dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno" &
              " where AnoLectivo = @AnoLetivo and dtmisi.ExportarParaMISI = 1 and m.ExportaAlunoMISI = 1 and FK_SituacaoDaMatricula = 1 and FK_SituacaoMatricula = 1" &
              " and year(s.DataGravacao) = " & d.Year &
              " and month(s.DataGravacao) = " & d.Month

        dadosFinais.AddRange(SQL.Q(BdItem.Regular, query, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).ToTypedList(Of registo))

        ' Regular rows never select Codigo, so for them it stays empty and the UFCD lookup in
        ' Generate is skipped.
        If SharedVars.temProfissional Then
            ' This query reaches discipline data through the curricular distribution and module
            ' tables, aliases HoraFim as HoraTermo, and reads the MISI discipline table from the
            ' Regular database.
            query = "select e.CodigoEscolaMISI, " &
              "dtmisi.Igefe DisciplinaIgefe, " &
              "dtmisi.CodigoMISI, " &
              "dtmisi.ParametroDisciplinaMISI, " &
              "s.pk_professorsumario, " &
              "s.DataSumario,  " &
              "s.HoraInicio, " &
              "s.HoraFim HoraTermo, " &
              "s.DescricaoSumario, " &
              "cast(p.numerocontribuinte as int) NumeroContribuinte, " &
              "p.Nome, " &
              "i.ID_IGEFE, " &
              " lm.pk_linhamatricula, " &
              "1 App, " &
              "Codigo,Pk_Turma, " &
              "t.Fk_Ano " &
              "from p_professorsumario s " &
              " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno  " &
              " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular  " &
              " join M_Turma t on oc.FK_Turma = PK_Turma  " &
              " join C_DistribuicaoCurricular dd on FK_DistribuicaoCurricular = PK_DistribuicaoCurricular" &
              " join C_MatrizCurricular on dd.fk_matrizcurricular = PK_MatrizCurricular  " &
              $" join {SQL.GetBdName(BdItem.Regular)}.dbo.D_DisciplinaTurmaMISI dtmisi on PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and PK_Turma = dtmisi.FK_Turma and dtmisi.AppItem = 1" &
              $" join {SQL.GetBdName(BdItem.Ident)}.dbo.D_EscolasAgrupamento e on t.FK_EscolaAgrupamento = PK_EscolaAgrupamento " &
              $" join {SQL.GetBdName(BdItem.Ident)}.dbo.D_Professor p on s.FK_Professor = PK_Professor " &
              " join M_linhamatricula lm on PK_OfertaTurno = lm.FK_OfertaTurno " &
              " join M_Matricula m on lm.FK_Matricula = PK_Matricula " &
              $" join {SQL.GetBdName(BdItem.Ident)}.dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " &
              " join M_DistribuicaoModulo on FK_DistribuicaoModulo = PK_DistribuicaoModulo" &
              " join C_ModuloCurricular on FK_ModuloCurricular = PK_ModuloCurricular" &
              " where AnoLectivo = @AnoLetivo and dtmisi.ExportarParaMISI = 1 and m.ExportarMISI = 1 and  FK_SituacaoMatricula = 1" &
              " and year(s.DataGravacao) = " & d.Year &
              " and month(s.DataGravacao) = " & d.Month

            dadosFinais.AddRange(SQL.Q(BdItem.Profissional, query, SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)).ToTypedList(Of registo))
        End If

        Return dadosFinais
    End Function
    Private Function GetFaltas(listaDatas As List(Of Date)) As List(Of Falta)
        ' The early return avoids building an IN clause with no values.
        If Not listaDatas.Any Then Return New List(Of Falta)


        ' Absences are fetched only for the days that have summaries, each formatted by ToSqlDate
        ' and quoted for the IN list.
        Dim datasSql = String.Join(", ", listaDatas.Select(Function(x) $"'{x.ToSqlDate}'"))
        Dim faltas = SQL.Q(BdItem.Regular, $"select fk_linhamatricula, fk_tipofalta, datafalta, horainicio, HoraTermo, 2 App from M_MatriculaFalta  where DataFalta IN ({datasSql})").ToTypedList(Of Falta)
        ' The Profissional absences use SubSistema.TemProfissional rather than the
        ' SharedVars.temProfissional flag used by GetDataSource. They are tagged with App 1 so
        ' their keys match Profissional summaries.
        If SubSistema.TemProfissional(False) Then
            faltas.AddRange(SQL.Q(BdItem.Profissional, $"SELECT FK_LinhaMatricula, FK_tipofalta, DataFalta, HoraInicio, HoraTermo, 1 App FROM M_LinhaMatriculaFalta join m_tempotipofalta on PK_LinhaMatriculaFalta = FK_LinhaMatriculaFalta where DataFalta IN ({datasSql})").ToTypedList(Of Falta))
        End If
        Return faltas
    End Function
    Private Function GetFormacao(v As String) As String
        ' The match on "GERAL" ignores case. An empty or null discipline type counts as "FG", and
        ' any other text gives "FE".
        If String.IsNullOrEmpty(v) OrElse v.ToUpper.Contains("GERAL") Then
            Return "FG"
        Else
            Return "FE"
        End If
    End Function
    Public Function Generate(d As Date) As EXP_Aluno_IGEFE.JS_Aulas_v2
        Dim dataExportacao = SharedVars.DataExportacao.To_ddmmyyyy_ZeroPadded
        ' The school year is shown as the last two digits of the start year followed by those of
        ' the next year. For example, 2023 gives "23" and "24", so AnoLetivo becomes "2324".
        Dim AnoGE As String = SharedVars.AnoLetivo.ToString.Substring(2, 2)
        Dim AnoGS As String = (SharedVars.AnoLetivo + 1).ToString.Substring(2, 2)
        Dim AnoLetivo = AnoGE & AnoGS

        Dim dadosFinais As List(Of registo) = GetDataSource(d)
        ' Only the calendar day is kept, so several summaries on the same day produce a single
        ' date for the absence query.
        Dim datasComSumarios = dadosFinais.Select(Function(x) x.DataSumario.Date).Distinct.ToList
        Dim faltas = GetFaltas(datasComSumarios)



        ' The key pairs the summary id with App because both databases number their summaries
        ' independently, so the same id can occur in each.
        Dim lookUpSumario As ILookup(Of String, registo) = dadosFinais.ToLookup(Function(x) $"{x.pk_professorsumario}#{x.App}")
        ' The absence key is enrolment line, day as dd/mm/yyyy, start time text and App. The
        ' lookup in the pupil loop below must build it the same way, and the summary's HoraInicio text must
        ' match the absence's horainicio exactly or the pupil is exported as present.
        Dim lookUpFaltas As ILookup(Of String, Falta) = faltas.ToLookup(Function(x) $"{x.fk_linhamatricula}#{x.datafalta.To_ddmmyyyy_ZeroPadded}#{x.horainicio}#{x.App}")

        ' Schools come only from the loaded summaries; schools found only in the later merge are
        ' added there.
        Dim escolas = dadosFinais.Select(Function(x) x.CodigoEscolaMISI).Distinct
        Dim esc_list As New List(Of EXP_Aluno_IGEFE.JS_Aulas_v2.PEsc_v2)


        ' This dictionary is shared by all schools of this export and stores the DGEstE code found
        ' for each codigoTurma.
        Dim dicTodasTurmas As New Dictionary(Of String, String)
        For Each esc In escolas
            Dim aulas As New List(Of EXP_Aluno_IGEFE.JS_Aulas_v2.PAula_v2)

            'senao criou uma estrutura (dictionary) para procurar as aulas/disciplinas e uma linha para cada sumario

            Dim source = From t In dadosFinais Where t.CodigoEscolaMISI = esc Select t.Codigo, t.DisciplinaIgefe, t.CodigoMISI, t.ParametroDisciplinaMISI, t.TipoDisciplinaSecundario, t.pk_professorsumario, t.App, t.Pk_Turma, t.FK_Ano

            ' pk_professorsumario and App are among the selected fields, so each entry is tied to
            ' one summary, whose full rows are then fetched from lookUpSumario.
            For Each dis In source.Distinct
                Dim disciplinaIgefe As Disciplina
                Dim cod_disciplina As String

                ' Rows without IGEFE discipline JSON produce no lesson.
                If Not String.IsNullOrEmpty(dis.DisciplinaIgefe) Then
                    disciplinaIgefe = ServiceStack.Text.JsonSerializer.DeserializeFromString(Of Disciplina)(dis.DisciplinaIgefe)
                    cod_disciplina = disciplinaIgefe.cod_disciplina
                    ' Lessons of the discipline that IGEFEAlunosService_v2 treats as taught by
                    ' modules are skipped here.
                    If disciplinaIgefe.cod_disciplina = IGEFEAlunosService_v2.DisciplinaPorModulos.cod_disciplina Then Continue For
                    Dim reg = lookUpSumario($"{dis.pk_professorsumario}#{dis.App}")
                    ' All rows of one summary share its date, times, text and teacher, so the
                    ' first row supplies them.
                    Dim sumario = reg.First

                    ' The start is sent as text, the date followed by the raw HoraInicio; for
                    ' example "05/03/2024 09:00".
                    Dim DtInicioSum = $"{sumario.DataSumario.To_ddmmyyyy_ZeroPadded} {sumario.HoraInicio}"
                    Dim dtaIni = sumario.DataSumario.AddTime(sumario.HoraInicio)
                    ' The duration is the difference between end and start on the same day. If
                    ' AddTime places 09:00 and 10:30 on that date, DurSum is 90 minutes, which is
                    ' used both for the teacher and for the lesson.
                    Dim DurSum = sumario.DataSumario.AddTime(sumario.HoraTermo) - dtaIni
                    Dim pSum As New EXP_Aluno_IGEFE.JS_Aulas_v2.PSum_v2(sumario.DescricaoSumario, "")

                    Dim pAln As New List(Of EXP_Aluno_IGEFE.JS_Aulas_v2.PAln_v2)
                    ' The explicit Key fields make Distinct compare by value, giving one entry per
                    ' pupil and enrolment line.
                    For Each item In reg.Select(Function(l) New With {Key l.ID_IGEFE, Key l.pk_linhamatricula}).Distinct
                        Dim TipoFalta = 0
                        ' Pupils without ID_IGEFE are left out of p_aln. If no pupil of the
                        ' summary has one, pAln stays empty and the lesson is dropped below.
                        If Not String.IsNullOrEmpty(item.ID_IGEFE) Then
                            ' An ILookup indexer returns an empty sequence for an unknown key, so
                            ' a pupil with no matching absence falls through with TipoFalta 0.
                            Dim faltas1 = lookUpFaltas($"{item.pk_linhamatricula}#{sumario.DataSumario.To_ddmmyyyy_ZeroPadded}#{sumario.HoraInicio}#{sumario.App}")


                            If faltas1 IsNot Nothing AndAlso faltas1.Any Then
                                's falta, senao alunos presentes colocava-se tipo falta preenchido no p_aln (antes vinha vazio)
                                TipoFalta = faltas1.First.fk_tipofalta

                            End If
                            ' Presence is "S" for type 0 or 6 and "N" otherwise. The absence code
                            ' comes from GetTipoFalta, and type 4 alone also fills the last field
                            ' with "14".
                            pAln.Add(New EXP_Aluno_IGEFE.JS_Aulas_v2.PAln_v2(item.ID_IGEFE, If({0, 6}.Contains(TipoFalta), "S", "N"), GetTipoFalta(TipoFalta), If(TipoFalta = 4, "14", "")))
                        End If

                    Next
                    If pAln.Any Then
                        ' Codigo exists only on Profissional rows. When a UFCD with that code is
                        ' found, its discipline code replaces the one from the IGEFE JSON.
                        If Not String.IsNullOrEmpty(dis.Codigo) Then
                            Dim disUfcd = DisciplinasManager.SearchUFCD($"UFCD{dis.Codigo}")
                            If disUfcd.Any Then
                                cod_disciplina = disUfcd.First.cod_disciplina
                            End If
                        End If

                        Dim sFazTurma As String = "S"
                        'p_Doc (Docentes) -> obrigatório
                        Dim p_Doc As EXP_Aluno_IGEFE.JS_Aulas_v2.PDoc_v2 = New EXP_Aluno_IGEFE.JS_Aulas_v2.PDoc_v2(sumario.NumeroContribuinte, sumario.Nome, CInt(DurSum.TotalMinutes))
                        ' When the teacher's tax number equals the organisational unit's own,
                        ' sFazTurma becomes "N" and p_Doc is cleared. The lesson then carries a
                        ' teacher list holding a single Nothing entry.
                        Select Case sumario.NumeroContribuinte.ToString
                            Case SharedVars.NIFUnidadeOrganica
                                sFazTurma = "N"
                                p_Doc = Nothing
                        End Select


                        'p_Trm (turmas)

                        'Gera coddgestE
                        Dim codigoTurma As String = SharedFunctions.BuildCodigoTurma(dis.App, dis.Pk_Turma, dis.FK_Ano)
                        Dim cod_dgestE As String = dicTodasTurmas.Try(codigoTurma, "")
                        If cod_dgestE IsNot Nothing Then
                            If dicTodasTurmas.ContainsKey(cod_dgestE) = False Then
                                ' The DGEstE code is fetched from the factory by class and App and
                                ' stored under codigoTurma in the shared dictionary.
                                cod_dgestE = DataAcessFactorys.TurmasIgefeFactory.GetCodigoDGEstE(dis.Pk_Turma, dis.App)
                                dicTodasTurmas(codigoTurma) = cod_dgestE
                            End If
                        End If

                        Dim p_Trm As New EXP_Aluno_IGEFE.JS_Aulas_v2.PTrm_v2(codigoTurma, cod_dgestE)

                        Dim p_Aula As New EXP_Aluno_IGEFE.JS_Aulas_v2.PAula_v2(
                                cod_disciplina,
                                dis.ParametroDisciplinaMISI,
                                GetFormacao(dis.TipoDisciplinaSecundario),
                                DtInicioSum,
                                CInt(DurSum.TotalMinutes),
                                {p_Trm}.ToList(),
                                {p_Doc}.ToList(),
                                {pSum}.ToList(),
                                pAln,
                                sFazTurma)
                        aulas.Add(p_Aula)
                    End If
                End If
            Next
            ' Schools whose summaries produced no lesson are not added.
            If aulas.Any Then esc_list.Add(New EXP_Aluno_IGEFE.JS_Aulas_v2.PEsc_v2(esc, aulas))

        Next
        'guardar estrutura pela escola
        'verificar se existem sumarios ou presenças em falta
        Dim escolasEmFalta = New ExpSumariosEmFalta_v2().Generate(d)
        If escolasEmFalta.Any Then

            For Each f In escolasEmFalta

                Dim esc_falta = esc_list.Find(Function(x) x.esc = f.esc)
                If esc_falta IsNot Nothing Then
                    esc_falta.p_aula.AddRange(f.p_aula)
                Else
                    esc_list.Add(f)
                End If
            Next
        End If

        ' The month sent is that of the requested date, with the export date, software, version
        ' and unit code taken from SharedVars.
        Return New EXP_Aluno_IGEFE.JS_Aulas_v2(dataExportacao, SharedVars.Software, SharedVars.Versao, SharedVars.CodUnidadeOrganica, AnoLetivo, d.Month, esc_list)
    End Function



#Region "classes"


    ''' <summary>
    ''' Holds one absence row from either database, with App set by the query to show its origin;
    ''' horainicio is compared as text when absences are matched to summaries.
    ''' </summary>
    Private Class Falta
        Public Property fk_linhamatricula As Integer
        Public Property fk_tipofalta As Integer
        Public Property datafalta As Date
        Public Property horainicio As String
        Public Property HoraTermo As String
        Public Property App As Integer
    End Class
    ''' <summary>
    ''' Holds one row of GetDataSource, one summary joined with one enrolled pupil. The property
    ''' names mirror the column aliases of the two queries, and Codigo is filled only by the
    ''' Profissional one.
    ''' </summary>
    Private Class registo
        Public Property CodigoEscolaMISI As String
        Public Property CodigoMISI As Integer
        Public Property ParametroDisciplinaMISI As String
        Public Property Fk_TipoDisciplina As Integer
        Public Property TipoDisciplinaSecundario As String

        Public Property DataSumario As Date
        Public Property HoraInicio As String
        Public Property HoraTermo As String
        Public Property DescricaoSumario As String
        Public Property NumeroContribuinte As Integer
        Public Property Nome As String
        Public Property ID_IGEFE As String
        Public Property pk_professorsumario As Integer
        Public Property pk_linhamatricula As Integer
        Public Property DisciplinaIgefe As String
        Public Property App As Integer
        Public Property Pk_Turma As Integer
        Public Property Fk_Modulo As Integer
        Public Property TipoModulo As String
        Public Property Codigo As String
        Public Property FK_Ano As Integer
    End Class
#End Region

End Class
