' Builds, for the month containing a given date, the list of lessons with missing summaries,
' grouped by school. Generate fetches the missing-summary events for that month and academic year,
' matches each event to a discipline-class mapping loaded by GetDisciplinasMISI, and turns each
' distinct time slot into one lesson with its class and teachers. GetTipoDisciplinasSecundario
' supplies discipline-type names, which GetFormacao reduces to a formation code. Both lookups are
' read once per call, and only when at least one qualifying event exists.
Imports InovarDal.DataAcessFactorys
Imports InovarDal.DALENSINOBASICO
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions.Dates
Imports InovarServices
Imports InovarServices.EnsinoBasico.UtilService
Imports InovarServices.GLOBAL_.SumariosService
Imports ServiceStack.Text
Imports SubSonic


Public Class ExpSumariosEmFalta_v2


    ''' <summary>
    ''' Holds one exported discipline-class mapping row. Igefe carries JSON that is deserialized
    ''' into an IgefeLIB Disciplina, and the matrix, class and AppItem fields form the lookup key.
    ''' </summary>
    Private Class DisciplinaMISI
        Public Property Fk_MatrizCurricular As Integer
        Public Property Fk_Turma As Integer
        Public Property AppItem As Integer
        Public Property Igefe As String
        Public Property ParametroDisciplinaMISI As String

    End Class
    Public Function Generate(d As Date) As List(Of EXP_Aluno_IGEFE.JS_Aulas_v2.PEsc_v2)



        Dim s As New SumariosService
        Dim res As New List(Of EXP_Aluno_IGEFE.JS_Aulas_v2.PEsc_v2)



        ' The range runs from day 1 to the last day of d's month. The .Date call drops the 23:59
        ' time, so DataFim is midnight of that last day; for example, any day in a 30-day month
        ' gives day 30.
        Dim DataFim As Date = New Date(d.Year, d.Month, DateTime.DaysInMonth(d.Year, d.Month), 23, 59, 0).Date
        Dim eventos = s.GetEventosEmFalta(New Date(d.Year, d.Month, 1).Date, DataFim, SharedVars.AnoLetivo, 0, True, Nothing)
        ' Events still in the PorAvaliar state are left out.
        Dim eventosEmFalta = eventos.FindAll(Function(x) x.Estado <> EstadoEventoEmFalta.PorAvaliar)




        If Not eventosEmFalta.Any Then
            Return res
        End If
        Dim listaMISI As List(Of DisciplinaMISI) = GetDisciplinasMISI()
        ' Each key joins matrix, class and AppItem with '#', in the same format as the event key
        ' built below. When several rows share a key, only the first is kept.
        Dim dictMISI = listaMISI.GroupBy(Function(x) String.Join("#", x.Fk_MatrizCurricular, x.Fk_Turma, x.AppItem)).ToDictionary(Function(x) x.Key, Function(z) z.First())


        Dim dictTipoDisciplinaSecundario As Dictionary(Of Integer, String) = GetTipoDisciplinasSecundario()


        Dim dictCodigosTurma As New Dictionary(Of String, String)
        For Each escola In eventosEmFalta.GroupBy(Function(x) x.CodigoEscolaMISI)
            Dim aulas As New List(Of EXP_Aluno_IGEFE.JS_Aulas_v2.PAula_v2)
            Dim IdEscola As String = escola.Key
            ' Only event groups whose key exists in dictMISI produce lessons; the others are
            ' skipped without notice.
            For Each disciplinaSchedule In escola.GroupBy(Function(x) String.Join("#", x.MatrizCurricularId, x.TurmaId, CInt(x.AppItem)))
                If dictMISI.ContainsKey(disciplinaSchedule.Key) Then
                    Dim item = dictMISI(disciplinaSchedule.Key)
                    ' Mappings with no IGEFE JSON, or with an empty JSON object, have no
                    ' discipline code to export.
                    If String.IsNullOrEmpty(item.Igefe) OrElse item.Igefe = "{}" Then
                        Continue For
                    End If


                    Dim disciplina = item.Igefe.FromJson(Of IgefeLIB.Models.Disciplina)
                    Dim cod_disciplina As String = disciplina.cod_disciplina
                    ' Disciplines whose code equals the by-modules discipline code are excluded
                    ' from this export.
                    If disciplina.cod_disciplina = IGEFEAlunosService_v2.DisciplinaPorModulos.cod_disciplina Then
                        Continue For
                    End If


                    Dim eventoBase = disciplinaSchedule.First

                    Dim cod_Turma As String = SharedFunctions.BuildCodigoTurma(eventoBase.AppItem, eventoBase.TurmaId, eventoBase.AnoId)
                    ' The DGE code is cached per class code. The factory is called, and its result
                    ' stored under cod_Turma, whenever the looked-up value is not Nothing and is
                    ' not itself a key of the dictionary.
                    Dim codDGE As String = dictCodigosTurma.Try(cod_Turma, "")
                    If codDGE IsNot Nothing AndAlso Not dictCodigosTurma.ContainsKey(codDGE) Then
                        codDGE = TurmasIgefeFactory.GetCodigoDGEstE(eventoBase.TurmaId, eventoBase.AppItem)
                        dictCodigosTurma(cod_Turma) = codDGE
                    End If
                    Dim tur As New EXP_Aluno_IGEFE.JS_Aulas_v2.PTrm_v2(cod_Turma, codDGE)

                    ' Each distinct slot (class, discipline, option group, type, shift and start
                    ' time) becomes one lesson. Events in the same slot are treated as differing
                    ' only by teacher, so the first event supplies the shared data.
                    For Each eventoBySchedule In disciplinaSchedule.GroupBy(Function(x) String.Join("#", x.AppItem, x.TurmaId, x.DisciplinaId, x.GrupoOpcaoId, x.TipoDisciplinaId, x.Turno, x.DataInicio))

                        Dim eventoBase2 = eventoBySchedule.First

                        Dim Formacao As String = ""
                        If eventoBase2.TipoDisciplinaId > 0 Then
                            Formacao = dictTipoDisciplinaSecundario.Try(eventoBase2.TipoDisciplinaId, "")
                        End If
                        Dim sumarioTexto As String = $"{eventoBase2.Dia.To_ddmmyyyy_ZeroPadded} {eventoBase2.HoraInicio}"
                        ' Minutes between start and end; for example, 10:00 to 11:30 gives 90.
                        ' Each teacher below is credited with the full duration.
                        Dim Duracao As Integer = (eventoBase2.DataTermo - eventoBase2.DataInicio).TotalMinutes

                        'Docentes
                        Dim existeDocentes As String = "S"
                        Dim docentes = eventoBySchedule.
                            Where(Function(x)
                                      ' Teachers recorded with the organic unit's own NIF, or with
                                      ' an empty or "0" NIF, are dropped.
                                      Return x.ProfessorNIF <> SharedVars.NIFUnidadeOrganica AndAlso Not x.ProfessorNIF.IsIn("", "0")
                                  End Function).
                            Select(Function(x)
                                       Return New EXP_Aluno_IGEFE.JS_Aulas_v2.PDoc_v2(CInteger(x.ProfessorNIF), x.Professor.Replace(" (*)", ""), Duracao)
                                   End Function).ToList()


                        'Prevenir que nao sejam introduzidos 0 no IGEFE 
                        If docentes.Any Then
                            ' Removes entries whose converted NIF is 0, which the string filter
                            ' above catches only when the NIF is a literal "0".
                            docentes.RemoveAll(Function(x) x.nif_doc = 0)
                        End If

                        ' A lesson with no teachers left is still exported, flagged "N", and with
                        ' Nothing instead of an empty list.
                        If Not docentes.Any Then
                            existeDocentes = "N"
                            docentes = Nothing
                        End If

                        Dim aula As New EXP_Aluno_IGEFE.JS_Aulas_v2.PAula_v2(cod_disciplina, item.ParametroDisciplinaMISI, GetFormacao(Formacao), sumarioTexto, Duracao, {tur}.ToList(), docentes, Nothing, existeDocentes)
                        aulas.Add(aula)
                    Next

                End If

            Next

            ' A school whose events were all skipped produces no entry.
            If aulas.Any Then
                res.Add(New EXP_Aluno_IGEFE.JS_Aulas_v2.PEsc_v2(IdEscola, aulas))
            End If
        Next

        Return res
    End Function

    Private Function GetFormacao(v As String) As String
        ' An empty type (TipoDisciplinaId 0 or an unknown id) or any name containing "GERAL" in
        ' any case maps to FG; for example, "Tecnologica" maps to FE.
        If String.IsNullOrEmpty(v) OrElse v.ToUpper().Contains("GERAL") Then
            Return "FG"
        End If

        Return "FE"
    End Function

    Private Function GetDisciplinasMISI() As List(Of DisciplinaMISI)
        ' Reads only the mappings flagged ExportarParaMISI = 1, with DISTINCT dropping repeated
        ' rows.
        Return DB.Select("Distinct " & DisciplinaTurmaMISI.Columns.Fk_MatrizCurricular,
                                      DisciplinaTurmaMISI.Columns.AppItem,
                                      DisciplinaTurmaMISI.Columns.Fk_Turma,
                                      DisciplinaTurmaMISI.Columns.Igefe,
                                      DisciplinaTurmaMISI.Columns.ParametroDisciplinaMISI).From(DisciplinaTurmaMISI.Schema).
                                      Where(DisciplinaTurmaMISI.Columns.ExportarParaMISI).IsEqualTo(1).
                                      ExecuteTypedList(Of DisciplinaMISI)()
    End Function

    Private Function GetTipoDisciplinasSecundario() As Dictionary(Of Integer, String)
        ' Maps each type id to its designation. Generate falls back to an empty string for ids
        ' that are not present.
        Return DB.Select("Distinct " & TipoDisciplinaSecundario.Columns.Pk_TipoDisciplina,
                   TipoDisciplinaSecundario.Columns.Designacao).
                From(TipoDisciplinaSecundario.Schema).ExecuteDataSet.Tables(0).
                    ToDictionary(Of Integer, String)(TipoDisciplinaSecundario.Columns.Pk_TipoDisciplina, TipoDisciplinaSecundario.Columns.Designacao)
    End Function
End Class
