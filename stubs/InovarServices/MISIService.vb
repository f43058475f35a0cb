' Stand-in for InovarServices' MISI services: the subjects each class exports to the ministry
' (D_DisciplinaTurmaMISI in the regular database) and the per-student subject parameters.
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data
Imports InovarServices.DALDTOs

Namespace InovarServices.DALDTOs

    Public Class DTODisciplinaTurmaMISIAluno_Simple
        Public Property _FKTurma As Integer
        Public Property _FKMatricula As Integer
        Public Property _PKMatriz As Integer
        Public Property _NomeParametro As String
        Public Property _Igefe As String
    End Class

End Namespace

Namespace InovarServices.GLOBAL_

    Public Class MISIService

        ''' <summary>
        ''' Gives every subject of the year's classes (regular, and professional when asked) its
        ''' D_DisciplinaTurmaMISI row, so the ministry subject of each one can be set. New rows are
        ''' not flagged for export; existing rows are left as they are.
        ''' </summary>
        Public Sub VerificaDisciplinasTurmaMISI(idUtilizador As Integer, anoLetivo As Integer, origem As String, temProfissional As Boolean)
            Dim autor = origem & " (" & idUtilizador & ")"
            InsereEmFalta(AppItem.Regular, "select t.PK_Turma, oc.FK_MatrizCurricular from M_Turma t join M_OfertaCurricular oc on oc.FK_Turma = t.PK_Turma " &
                          "where t.AnoLectivo = @ano", anoLetivo, autor)
            If temProfissional Then
                InsereEmFalta(AppItem.Profissional, "select t.PK_Turma, dc.FK_MatrizCurricular from profissional.M_Turma t " &
                              "join profissional.M_OfertaCurricular oc on oc.FK_Turma = t.PK_Turma " &
                              "join profissional.C_DistribuicaoCurricular dc on dc.PK_DistribuicaoCurricular = oc.FK_DistribuicaoCurricular " &
                              "where t.AnoLectivo = @ano", anoLetivo, autor)
            End If
        End Sub

        ''' <summary>Inserts the (class, matrix row) pairs of the query that app has no row for yet.</summary>
        Private Sub InsereEmFalta(app As AppItem, turmasDoAno As String, anoLetivo As Integer, autor As String)
            SQL.X(BdItem.Regular, "insert into D_DisciplinaTurmaMISI (FK_Turma, FK_MatrizCurricular, AppItem, ExportarParaMISI, ModifiedON, ModifiedBY) " &
                  "select distinct o.PK_Turma, o.FK_MatrizCurricular, @app, 0, now(), @origem from (" & turmasDoAno & ") o " &
                  "where not exists (select 1 from D_DisciplinaTurmaMISI d where d.FK_Turma = o.PK_Turma and d.FK_MatrizCurricular = o.FK_MatrizCurricular and d.AppItem = @app)",
                  SQL.Parameter("app", CInt(app)), SQL.Parameter("origem", autor), SQL.Parameter("ano", anoLetivo))
        End Sub

        ''' <summary>The subject parameters set per student for the given classes of one application.</summary>
        Public Function GetParametroDisciplinaTurmaMISIAluno(turmas As List(Of Integer), app As AppItem) As List(Of DTODisciplinaTurmaMISIAluno_Simple)
            Dim dt = SQL.Q(BdItem.Regular, "select d.FK_Turma, a.FK_Matricula, d.FK_MatrizCurricular, a.NomeParametro, a.Igefe from D_DisciplinaTurmaMISIAluno a " &
                           "join D_DisciplinaTurmaMISI d on d.PK_DisciplinaTurmaMISI = a.FK_DisciplinaTurmaMISI where d.AppItem = @app and d.FK_Turma = any(@turmas)",
                           SQL.Parameter("app", CInt(app)), SQL.Parameter("turmas", turmas.ToArray()))
            Return dt.Rows.Cast(Of DataRow)().Select(Function(r) New DTODisciplinaTurmaMISIAluno_Simple With {
                ._FKTurma = r.Try("FK_Turma", 0), ._FKMatricula = r.Try("FK_Matricula", 0), ._PKMatriz = r.Try("FK_MatrizCurricular", 0), ._NomeParametro = r.Try("NomeParametro"), ._Igefe = r.Try("Igefe")}).ToList()
        End Function

    End Class

End Namespace

Namespace InovarServices.GLOBAL_.Profissional

    Public Class ProfissionalMisiService
        ''' <summary>The per-student subject parameters of professional classes.</summary>
        Public Function GetParametroDisciplinaTurmaMISIAluno(turmas As List(Of Integer)) As List(Of DTODisciplinaTurmaMISIAluno_Simple)
            Return New MISIService().GetParametroDisciplinaTurmaMISIAluno(turmas, AppItem.Profissional)
        End Function
    End Class

    Public Class ProfissionalSituacaoDaMatricula
        ''' <summary>The id of an enrolment status of the professional database, by its code; 0 when unknown.</summary>
        Public Function GetFKSituacaoMatricula(codigo As String) As Integer
            Return SQL.Q(BdItem.Profissional, "select PK_SituacaoMatricula from C_SituacaoMatricula where Codigo = @codigo", SQL.Parameter("codigo", codigo)).FirstCell(0)
        End Function
    End Class

End Namespace
