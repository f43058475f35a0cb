' Analisa finds turmas in the given school years whose Igefe data is empty or "{}", returning one
' entry per flagged turma. Regular turmas are read first, grouped by id, and flagged when any
' remaining row lacks Igefe. When the professional module is enabled, MISI rows without Igefe that
' have a sibling with Igefe for the same turma and matrix are detached by negating FK_Turma. The
' professional query is then rerun, and its rows are appended after the regular entries.
Imports InovarDal.SubSonicHelper
Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Data

Public Class ValidacaoTurmas

    ''' <summary>
    ''' Igefe is filled only on intermediate rows. Returned entries carry just App, AnoLetivo and
    ''' IdTurma.
    ''' </summary>
    Public Class ObjValidacaoTurmas

        Public Property App As [Shared].AppItem
        Public Property AnoLetivo As Integer
        Public Property IdTurma As Integer
        Public Property IdNivel As Integer
        Public Property Igefe As String


    End Class

    Public Shared Function Analisa(lAnos As List(Of Integer)) As List(Of ObjValidacaoTurmas)

        Dim listaFinal As New List(Of ObjValidacaoTurmas)

        ' Returning early on an empty list also keeps the queries below from building an empty "in
        ' ()" clause.
        If lAnos.Any = False Then Return listaFinal

        Dim query As String

        query = "select distinct PK_Turma, AnoLectivo, FK_Nivel, Igefe "
        query += "from M_Turma "
        query += "left join D_DisciplinaTurmaMISI on PK_Turma = FK_Turma "
        ' The years are inlined as literals, e.g. {2022, 2023} becomes "in (2022, 2023)".
        query += "where AnoLectivo in (" + String.Join(", ", lAnos) + ") "
        ' Keeps turmas with no MISI row at all, plus MISI rows marked for export under AppItem 2.
        query += "and (PK_DisciplinaTurmaMISI is null or (ExportarParaMISI = 1 and AppItem = 2))"

        Dim dtForaProfissional As DataTable = SQL.Q([Shared].BdItem.Regular, query, SQL.EmptyParam)

        Dim l As New List(Of ObjValidacaoTurmas)

        For Each dr As DataRow In dtForaProfissional.Rows

            l.Add(New ObjValidacaoTurmas With {
                .AnoLetivo = dr.Try("AnoLectivo", 0),
                .App = [Shared].AppItem.Regular,
                .IdTurma = dr.Try("PK_Turma", 0),
                .IdNivel = dr.Try("FK_Nivel", 0),
                .Igefe = dr.Try("Igefe")
            })
        Next

        ' Each distinct turma id is examined once, over all rows collected for it.
        For Each idt As Integer In (From x In l
                                    Select x.IdTurma).Distinct

            Dim turma As Integer = idt

            Dim lTurma As List(Of ObjValidacaoTurmas) = l.FindAll(Function(x) x.IdTurma = turma)

            ' When a turma has several nivel values, its nivel 0 rows are dropped. For example,
            ' niveis {0, 3} leave only the 3 rows. FindAll returned a new list, so l itself is
            ' untouched.
            If (From x In lTurma Select x.IdNivel).Distinct.Count > 1 Then
                lTurma.RemoveAll(Function(x) x.IdTurma = turma AndAlso x.IdNivel = 0)
            End If

            ' One bad row is enough to flag the turma, and it is added once, with the year of its
            ' first remaining row.
            If lTurma.Any(Function(x) String.IsNullOrEmpty(x.Igefe) OrElse
                x.Igefe = "{}") Then

                listaFinal.Add(New ObjValidacaoTurmas With {
                        .AnoLetivo = lTurma.First.AnoLetivo,
                        .App = [Shared].AppItem.Regular,
                        .IdTurma = turma
                })
            End If

        Next

        If SharedVars.temProfissional = False Then Return listaFinal

        Dim dtProfissional As DataTable

        query = "select distinct PK_Turma, AnoLectivo "
        query += "from C_DistribuicaoCurricular INNER JOIN "
        query += "M_OfertaCurricular ON C_DistribuicaoCurricular.PK_DistribuicaoCurricular = M_OfertaCurricular.FK_DistribuicaoCurricular INNER JOIN "
        query += "M_Turma ON M_OfertaCurricular.FK_Turma = M_Turma.PK_Turma LEFT OUTER JOIN "
        ' The left join reads the MISI table from the database named by the helper, matching on
        ' both turma and curricular matrix.
        query += DataBaseName.SubsonicProviderHelpers.Basico + ".dbo.D_DisciplinaTurmaMISI AS M ON M_OfertaCurricular.FK_Turma = M.FK_Turma AND C_DistribuicaoCurricular.FK_MatrizCurricular = M.FK_MatrizCurricular "
        query += "where (M_Turma.AnoLectivo in (" + String.Join(", ", lAnos) + ")) AND (M_OfertaCurricular.CargaHoraria > 0) " +
            " And (M.PK_DisciplinaTurmaMISI Is null Or (isnull(M.igefe, '') in ('', '{}') and M.ExportarParaMISI = 1 and M.AppItem = 1))"

        dtProfissional = SQL.Q([Shared].BdItem.Profissional, query, SQL.EmptyParam)

        If dtProfissional.Rows.Count > 0 Then

            Dim idsTurmasProfissional As List(Of Integer) = dtProfissional.Distinct("PK_Turma").ToList

            Dim lProblemasProfissional As New List(Of Integer)


            Dim queryMISI As String = "SELECT * FROM D_DisciplinaTurmaMISI WHERE (FK_Turma IN " + InovarServices.GLOBAL_.UtilService.BuildIN(idsTurmasProfissional, "") + ") " +
                    "AND (AppItem = 1) "

            Dim dtDisciplinasMISIProfissional As DataTable = SQL.Q([Shared].BdItem.Regular, queryMISI)

            For Each idTurma As Integer In idsTurmasProfissional

                ' Example: turma 10, matrix 5, has row A with an empty Igefe and row B with a
                ' filled one. A's primary key is collected. A row with an empty Igefe and no
                ' filled sibling is left alone.
                For Each drNovoSemIgefe As DataRow In dtDisciplinasMISIProfissional.Select("FK_Turma = " & idTurma & " and isnull(igefe, '') in ('', '{}')")

                    Dim idMM As Integer = drNovoSemIgefe.Try("FK_MatrizCurricular", 0)

                    Dim drsNovoComIgefe As DataRow() = dtDisciplinasMISIProfissional.Select("FK_Turma = " & idTurma & " and isnull(igefe, '') not in ('', '{}') AND FK_MatrizCurricular = " & idMM)

                    If drsNovoComIgefe IsNot Nothing AndAlso drsNovoComIgefe.Length > 0 Then

                        lProblemasProfissional.Add(drNovoSemIgefe.Try("PK_DisciplinaTurmaMISI", 0))

                    End If

                Next

            Next

            If lProblemasProfissional.Count > 0 Then

                ' Negating the id (10 becomes -10) stops the row from matching the join above,
                ' while the original id stays recoverable from its sign.
                queryMISI = "UPDATE D_DisciplinaTurmaMISI " +
                        "SET FK_Turma = -1 * FK_Turma, ModifiedON = GETDATE(), ModifiedBY = 'ValidacaoTurmas - Analisa' " +
                        "WHERE (PK_DisciplinaTurmaMISI IN " + InovarServices.GLOBAL_.UtilService.BuildIN(lProblemasProfissional, "") + ")"

                SQL.X([Shared].BdItem.Regular, queryMISI, SQL.EmptyParam)

                ' The same query is rerun so that detached rows no longer yield turmas.
                dtProfissional = SQL.Q([Shared].BdItem.Profissional, query)

            End If

        End If

        ' Professional entries are appended without checking for duplicates against the regular
        ' ones.
        For Each dr As DataRow In dtProfissional.Rows

            listaFinal.Add(New ObjValidacaoTurmas With {
                        .AnoLetivo = dr.Try("AnoLectivo", 0),
                        .App = [Shared].AppItem.Profissional,
                        .IdTurma = dr.Try("PK_Turma", 0)
                    })

        Next

        Return listaFinal

    End Function

End Class
