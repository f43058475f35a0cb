' Builds the school calendar export: it reads the classes marked for export from the regular
' database and, when SharedVars.temProfissional is set, from the professional one, loads each
' class's evaluation period configuration, and turns it into calendar periods grouped per school.
' GetDataSource supplies registo rows flagged regular or profissional. Generate fetches per-class
' configurations through the matching service and emits raw pcaltemp entries per class.
' GetAgrupado then collapses those into one pcal per calendar type, year and model.
' SharedVars.semestres decides whether the configurable semester structure or the fixed
' three-period structure is read, and it also picks which configuration type is requested from the
' services.
Imports InovarMais.Core
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Shared
Imports InovarDal
Public Class ExpCanlendarioEscolar_v2
    ''' <summary>
    ''' Returns a JS_Calendario header holding at most two pesc entries per school, one "SEM" and
    ''' one "PER"; a school whose classes have no configuration gets no entry.
    ''' </summary>
    Public Function Generate() As ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Calendario
        Dim dataSource = GetDataSource()
        Dim lista_pesc As New List(Of ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Calendario.pesc)

        ' Regular and professional configurations are kept in separate dictionaries keyed by class
        ' id, so an id from one database is only looked up among that database's configurations.
        ' Only the pair matching SharedVars.semestres is filled; the other pair stays empty.
        Dim ListConfigTurma As New Dictionary(Of Integer, InovarDal.DataStructRegular.ConfigTurmaAvaliacao)
        Dim ListConfigTurmaSemestres As New Dictionary(Of Integer, InovarDal.DataStructRegular.ConfigTurmaAvaliacaoSemestres)

        Dim ListConfigTurmaProfissional As New Dictionary(Of Integer, InovarDal.DataStructRegular.ConfigTurmaAvaliacao)
        Dim ListConfigTurmaSemestresProfissional As New Dictionary(Of Integer, InovarDal.DataStructRegular.ConfigTurmaAvaliacaoSemestres)

        Dim ListIdOrganizacao_Periodo As New List(Of Integer)
        Dim ListIdOrganizacao_Semestre As New List(Of Integer)

        ' The configurable periods of the year are split by Tipo. Organisations with Tipo 0 are
        ' exported as periods and those with Tipo 1 as semesters. Each class configuration's
        ' IdOrganizacao is later checked against both lists.
        If SharedVars.semestres Then
            Dim periodos = InovarServices.PeriodosConfiguraveis.PeriodosLetivosConfiguraveisService.GetByAnoLetivo(SharedVars.AnoLetivo)
            ListIdOrganizacao_Periodo = periodos.FindAll(Function(x) x.Tipo = 0).Select(Function(x) x.Id).ToList
            ListIdOrganizacao_Semestre = periodos.FindAll(Function(x) x.Tipo = 1).Select(Function(x) x.Id).ToList

        End If

        If dataSource.Any(Function(x) x.regular) Then
            Dim PeriodoSvc As InovarServices.IDadosExtraTurmaService = InovarServices.DadosExtraTurmaFactory.GetService(AppItem.Regular)
            ' This is a lazy query over dataSource; it is only evaluated when GetMany consumes it.
            Dim ListaIdsTurmas = dataSource.FindAll(Function(x) x.regular).Select(Function(x) x.pk_turma)
            If SharedVars.semestres Then
                ListConfigTurmaSemestres = PeriodoSvc.GetMany(Of InovarDal.DataStructRegular.ConfigTurmaAvaliacaoSemestres)(ListaIdsTurmas)
            Else
                ListConfigTurma = PeriodoSvc.GetMany(Of InovarDal.DataStructRegular.ConfigTurmaAvaliacao)(ListaIdsTurmas)
            End If
        End If

        If dataSource.Any(Function(x) x.profissional) Then
            Dim PeriodoSvcProf As InovarServices.IDadosExtraTurmaService = InovarServices.DadosExtraTurmaFactory.GetService(AppItem.Profissional)
            Dim ListaIdsTurmas = dataSource.FindAll(Function(x) x.profissional).Select(Function(x) x.pk_turma)
            If SharedVars.semestres Then
                ListConfigTurmaSemestresProfissional = PeriodoSvcProf.GetMany(Of InovarDal.DataStructRegular.ConfigTurmaAvaliacaoSemestres)(ListaIdsTurmas)
            Else
                ListConfigTurmaProfissional = PeriodoSvcProf.GetMany(Of InovarDal.DataStructRegular.ConfigTurmaAvaliacao)(ListaIdsTurmas)
            End If
        End If

        ' Grouping is by school code. The group with a Nothing key is skipped entirely, so those
        ' classes export nothing.
        For Each item As IGrouping(Of String, registo) In dataSource.GroupBy(Function(x) x.codEscola)
            Dim listapcaltempsemestre As New List(Of ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Calendario.pcaltemp)
            Dim listapcaltemp As New List(Of ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Calendario.pcaltemp)
            If Not item.Key Is Nothing Then
                For Each registo In item
                    Dim anoAExportar = SharedFunctions.RetificaAnoParaExportacao(registo.fk_ano)
                    ' A negative year from RetificaAnoParaExportacao is exported as 0.
                    If anoAExportar < 0 Then
                        anoAExportar = 0
                    End If

                    Dim modelo = SharedFunctions.GetMdl(registo.fk_nivelensino, registo.profissional, False, registo.efa)

                    If SharedVars.semestres Then
                        Dim periodo As InovarDal.DataStructRegular.ConfigTurmaAvaliacaoSemestres = Nothing
                        ' GetDataSource sets only one flag per row, so at most one of these
                        ' lookups can apply. A class without a stored configuration contributes no
                        ' periods.
                        If registo.regular AndAlso ListConfigTurmaSemestres.ContainsKey(registo.pk_turma) Then
                            periodo = ListConfigTurmaSemestres(registo.pk_turma)
                        End If

                        If registo.profissional AndAlso ListConfigTurmaSemestresProfissional.ContainsKey(registo.pk_turma) Then
                            periodo = ListConfigTurmaSemestresProfissional(registo.pk_turma)
                        End If

                        If Not periodo Is Nothing Then
                            For Each perio In periodo.Periodos
                                ' Intercalar periods are never exported.
                                If Not perio.Intercalar Then

                                    If ListIdOrganizacao_Periodo.Contains(periodo.IdOrganizacao) Then
                                        ' For example, PeriodoClassico 2 gives the code "2_PER".
                                        Dim fk_cal_temp = $"{perio.PeriodoClassico}_PER"
                                        listapcaltemp.Add(New ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Calendario.pcaltemp(fk_cal_temp, anoAExportar, modelo, perio.Inicio, perio.Fim))
                                    End If

                                    If ListIdOrganizacao_Semestre.Contains(periodo.IdOrganizacao) Then
                                        ' Classic period 1 maps to the first semester and classic
                                        ' period 3 to the second. Any other value leaves the code
                                        ' as the empty string.
                                        Dim fk_cal_temp = ""
                                        If perio.PeriodoClassico = 1 Then
                                            fk_cal_temp = "1_SEM"
                                        End If
                                        If perio.PeriodoClassico = 3 Then
                                            fk_cal_temp = "2_SEM"
                                        End If
                                        listapcaltempsemestre.Add(New ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Calendario.pcaltemp(fk_cal_temp, anoAExportar, modelo, perio.Inicio, perio.Fim))
                                    End If

                                End If
                            Next

                        End If
                    Else

                        Dim periodo As InovarDal.DataStructRegular.ConfigTurmaAvaliacao = Nothing
                        If registo.regular AndAlso ListConfigTurma.ContainsKey(registo.pk_turma) Then
                            periodo = ListConfigTurma(registo.pk_turma)
                        End If
                        If registo.profissional AndAlso ListConfigTurmaProfissional.ContainsKey(registo.pk_turma) Then
                            periodo = ListConfigTurmaProfissional(registo.pk_turma)
                        End If

                        ' In the classic structure, every configured class yields exactly three
                        ' entries, "1_PER" to "3_PER", each taken from that period's start and end
                        ' fields.
                        If periodo IsNot Nothing Then
                            'P1
                            Dim pcal As New ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Calendario.pcaltemp("1_PER", anoAExportar, modelo, periodo.Inicio1P, periodo.Fim1P)
                            listapcaltemp.Add(pcal)
                            'P2
                            pcal = New ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Calendario.pcaltemp("2_PER", anoAExportar, modelo, periodo.Inicio2P, periodo.Fim2P)
                            listapcaltemp.Add(pcal)
                            'P3
                            pcal = New ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Calendario.pcaltemp("3_PER", anoAExportar, modelo, periodo.Inicio3P, periodo.Fim3P)
                            listapcaltemp.Add(pcal)
                        End If
                    End If
                Next

                ' The semester and period lists are filled independently. A school with classes in
                ' both kinds of organisation therefore gets two pesc entries, with "SEM" added
                ' before "PER".
                If listapcaltempsemestre.Any Then
                    Dim jspesc As New ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Calendario.pesc(item.Key, "SEM", GetAgrupado(listapcaltempsemestre))
                    lista_pesc.Add(jspesc)
                End If

                If listapcaltemp.Any Then
                    Dim jspesc As New ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Calendario.pesc(item.Key, "PER", GetAgrupado(listapcaltemp))
                    lista_pesc.Add(jspesc)
                End If
            End If
        Next

        ' The value is the last two digits of the start year followed by the last two digits of
        ' the next year. For example, a year ending in 99 gives "99" & "00" = "9900". Substring
        ' needs at least four characters, otherwise it throws.
        Dim anoletivoSTR = SharedVars.AnoLetivo.ToString.Substring(2, 2) & (SharedVars.AnoLetivo + 1).ToString.Substring(2, 2)
        Return New ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Calendario(SharedVars.DataExportacao.To_ddmmyyyy_ZeroPadded, SharedVars.Software, SharedVars.Versao, SharedVars.CodUnidadeOrganica, anoletivoSTR, lista_pesc)
    End Function
    Private Function GetAgrupado(lista As List(Of ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Calendario.pcaltemp)) As List(Of ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Calendario.pcal)
        ' The anonymous type uses Key fields, so groups compare tp_cal, ae and mdl by value. Each
        ' group keeps the earliest start and the latest end. For example, if one class's 1_PER
        ' runs from the 3rd to the 20th and another's from the 5th to the 25th of the same months,
        ' one entry results, from the 3rd to the 25th. Duplicate rows for the same class also
        ' collapse here.
        Dim ListaNav = lista.GroupBy(Function(x) New With {Key x.tp_cal, Key x.ae, Key x.mdl}).
                Select(Function(g)
                           Return New ExportacaoIGEFE.EXP_Aluno_IGEFE.JS_Calendario.pcal(g.Key.tp_cal, g.Key.ae, g.Key.mdl,
                                                                                         g.Min(Function(x) x.dt_ini_cal).To_ddmmyyyy_ZeroPadded, g.Max(Function(x) x.dt_fim_cal).To_ddmmyyyy_ZeroPadded)
                       End Function)
        Return ListaNav.ToList
    End Function

    Private Function GetDataSource() As List(Of registo)
        ' The query keeps only classes of the year that have a D_DisciplinaTurmaMISI row for
        ' AppItem 2 marked ExportarParaMISI, and whose level equals the class year or is null or
        ' 0. {0} is the identity database name. DISTINCT removes repeats caused by the joins.
        Dim res = Data.DataTables.ToTypedList(Of registo)(SQL.Q(BdItem.Regular, String.Format("select distinct e.CodigoEscolaMISI codEscola,
t.PK_Turma, 
t.FK_Ano, 
c.FK_NivelEnsino
from M_Turma t  
join {0}.dbo.D_EscolasAgrupamento e On t.fk_escola= PK_EscolaAgrupamento 
join M_OfertaCurricular oc on t.PK_Turma = oc.FK_Turma
Join C_MatrizCurricular on oc.fk_matrizcurricular = PK_MatrizCurricular 
join C_Curso c on FK_Curso = PK_Curso 
join D_DisciplinaTurmaMISI dtmisi on PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and PK_Turma = dtmisi.FK_Turma and dtmisi.AppItem = 2 and (dtmisi.fk_nivel = t.FK_Ano or isnull(dtmisi.fk_nivel, 0) = 0) 
where AnoLectivo = @AnoLetivo And dtmisi.ExportarParaMISI = 1", SQL.GetBdName(BdItem.Ident)),
    SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)))

        ' The flag records which database a row came from, which later decides which service and
        ' dictionary serve it.
        res.ForEach(Sub(x) x.regular = True)
        If SharedVars.temProfissional Then
            ' The professional query selects no FK_NivelEnsino, so fk_nivelensino keeps the
            ' Integer default 0 for these rows. It reads D_DisciplinaTurmaMISI from the regular
            ' database ({1}) with AppItem 1.
            Dim resProf = Data.DataTables.ToTypedList(Of registo)(SQL.Q(BdItem.Profissional, String.Format("select distinct e.CodigoEscolaMISI codEscola,
t.PK_Turma, 
t.FK_Ano
from M_Turma t  
join {0}.dbo.D_EscolasAgrupamento e On t.FK_EscolaAgrupamento = PK_EscolaAgrupamento 
join M_OfertaCurricular oc on t.PK_Turma = oc.FK_Turma
Join C_DistribuicaoCurricular d on oc.FK_DistribuicaoCurricular = d.PK_DistribuicaoCurricular 
Join C_MatrizCurricular on d.fk_matrizcurricular = PK_MatrizCurricular 
join {1}.dbo.D_DisciplinaTurmaMISI dtmisi on PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and PK_Turma = dtmisi.FK_Turma and dtmisi.AppItem = 1
where AnoLectivo = @AnoLetivo And dtmisi.ExportarParaMISI = 1", SQL.GetBdName(BdItem.Ident), SQL.GetBdName(BdItem.Regular)),
    SQL.Parameter("AnoLetivo", SharedVars.AnoLetivo)))
            resProf.ForEach(Sub(x) x.profissional = True)
            ' Rows are appended only after their flag is set, so every row in the result has
            ' exactly one of regular or profissional set to True.
            res.AddRange(resProf)
        End If


        Return res
    End Function
    ''' <summary>
    ''' Holds one query row. Its properties are filled by column name from the result table, and its
    ''' flags are set afterwards in GetDataSource.
    ''' </summary>
    Class registo
        Public Property codEscola As String
        Public Property pk_turma As Integer
        Public Property fk_ano As Integer
        Public Property fk_nivelensino As Integer
        Public Property regular As Boolean
        Public Property profissional As Boolean
        Public Property efa As Boolean
    End Class
End Class
