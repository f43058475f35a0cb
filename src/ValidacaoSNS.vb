' Finds enrolments whose guardian or student SNS value fails a simple format check, and writes
' corrected values back to the student and guardian records. AnalisaSNSs calls GetAlunos, which
' reads the regular database and, when SharedVars.temProfissional is set, the vocational one,
' keeping one ObjValidacaoSNS per process number before filtering on Valido or ValidoAluno and
' document type 5. UpdateSNS writes a guardian value to the database named by obj.App and may copy
' it onto the student record. UpdateSNSAluno changes the student's N_Benef. Both student updates
' load an unchanged "before" copy and log it ahead of Save.
Imports InovarMais.Core.Extensions.Data

Public Class ValidacaoSNS
    ''' <summary>
    ''' With ValidaSNSAluno set, the student's own number and document type are checked; otherwise
    ''' the guardian's are. A record is kept only when its value fails the check and its type equals
    ''' 5, so a valid number or any other type drops it.
    ''' </summary>
    Public Shared Function AnalisaSNSs(ByVal lAnos As List(Of Integer), ByVal ValidaSNSAluno As Boolean) As List(Of ObjValidacaoSNS)
        Dim result = GetAlunos(lAnos)
        If ValidaSNSAluno Then
            Return result.Where(Function(x) Not x.ValidoAluno() AndAlso x.IdTipoIdAluno = 5).ToList()
        End If
        Return result.Where(Function(x) Not x.Valido() AndAlso x.IdTipoId = 5).ToList()
    End Function

    ''' <summary>
    ''' Returns at most one record per process number. Rows arrive ordered by AnoLectivo descending
    ''' and the first accepted row wins, so a student enrolled in several years of lAnos keeps the
    ''' row for the latest year.
    ''' </summary>
    Private Shared Function GetAlunos(ByVal lAnos As List(Of Integer)) As List(Of ObjValidacaoSNS)
        Dim result As New List(Of ObjValidacaoSNS)
        ' lAnos must hold at least one year, or the IN list is empty. The student and guardian
        ' tables are read from the ident database by name.
        Dim SQLString = "select i.numeroprocesso, i.nome, ee.nome NomeEE, ee.sns, " &
            "FK_SituacaoDaMatricula, PK_EncarregadoEducacao, AnoLectivo, t.PK_Turma, i.n_benef, " &
            "ID_TipoDocIdent, EE.IdTipoDoc from M_Matricula m " &
            "join M_Turma t on m.FK_Turma = PK_Turma " &
            "join " & InovarMais.Core.SQL.GetBdName(InovarMais.Core.Shared.BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " &
            "left join " & InovarMais.Core.SQL.GetBdName(InovarMais.Core.Shared.BdItem.Ident) & ".dbo.D_EncarregadoEducacao EE on " &
            "EE.PK_EncarregadoEducacao = m.FK_EncarregadoEducacao " &
            "where AnoLectivo IN (" & String.Join(", ", lAnos) & ") and m.ExportaAlunoMISI = 1 " &
            "order by anolectivo desc"
        ' lAnos values are integers joined straight into the text, so this query passes no
        ' parameters.
        Dim DtAlunos = InovarMais.Core.SQL.Q(InovarMais.Core.Shared.BdItem.Regular, SQLString, InovarMais.Core.SQL.EmptyParam)
        ' processosVistos is shared by both loops below, which is what lets the general database
        ' claim a process number before the vocational loop sees it.
        Dim processosVistos As New List(Of Integer)
        For Each row As DataRow In DtAlunos.Rows
            Dim situacao As Integer = row.Try("FK_SituacaoDaMatricula", 0)
            ' Rows with other situation codes are skipped before the duplicate check. A later-year
            ' row with, say, code 2 therefore does not block an earlier-year row with code 1.
            If {1, 7, 3, 4}.Contains(situacao) Then
                Dim Obj As New ObjValidacaoSNS
                Obj.Processo = row.Try("numeroprocesso", 0)
                Obj.NomeAluno = row.Try("nome")
                Obj.NomeEE = row.Try("NomeEE")
                Obj.SNSEE = row.Try("sns")
                Obj.IdEE = row.Try("PK_EncarregadoEducacao", 0)
                ' App records which database the row came from. UpdateSNS uses it to choose where
                ' to write.
                Obj.App = InovarMais.Core.Shared.AppItem.Regular
                Obj.AnoLetivo = row.Try("AnoLectivo", 0)
                Obj.IdTurma = row.Try("PK_Turma", 0)
                Obj.SNSAluno = row.Try("n_benef")
                Obj.IdTipoId = row.Try("IdTipoDoc", 0)
                Obj.IdTipoIdAluno = row.Try("ID_TipoDocIdent", 0)
                If Not processosVistos.Contains(Obj.Processo) Then
                    processosVistos.Add(Obj.Processo)
                    result.Add(Obj)
                End If
            End If
        Next

        ' The vocational query reads the same years, lAnos, as the main one.
        If SharedVars.temProfissional Then
            ' Unlike the main query, this one uses distinct and reaches the class through
            ' LinhaMatricula, OfertaTurno and OfertaCurricular. It takes the guardian's document
            ' type from TipoDocumentoIdentificacao and has no ExportaAlunoMISI filter.
            SQLString = "select distinct i.numeroprocesso, i.nome, ee.nome NomeEE, ee.sns, " &
                "FK_SituacaoMatricula, PK_EncarregadoEducacao, AnoLectivo, t.PK_Turma, i.n_benef, " &
                "ID_TipoDocIdent, ee.TipoDocumentoIdentificacao from M_Matricula m " &
                " join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " &
                " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
                " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
                " join M_Turma t on oc.FK_Turma = PK_Turma join " & InovarMais.Core.SQL.GetBdName(InovarMais.Core.Shared.BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " &
                " left join D_EncarregadoEducacao EE on EE.PK_EncarregadoEducacao = m.EncarregadoEducacao " &
                "where AnoLectivo IN (" & String.Join(", ", lAnos) & ") " &
                " order by anolectivo desc"
            For Each row As DataRow In InovarMais.Core.SQL.Q(InovarMais.Core.Shared.BdItem.Profissional, SQLString, InovarMais.Core.SQL.EmptyParam).Rows
                Dim situacao As Integer = row.Try("FK_SituacaoMatricula", 0)
                ' The accepted codes here are 1, 6, 3 and 4, with 6 in place of the 7 used for the
                ' general database.
                If {1, 6, 3, 4}.Contains(situacao) Then
                    Dim Obj As New ObjValidacaoSNS
                    Obj.Processo = row.Try("numeroprocesso", 0)
                    Obj.NomeAluno = row.Try("nome")
                    Obj.NomeEE = row.Try("NomeEE")
                    Obj.SNSEE = row.Try("sns")
                    Obj.IdEE = row.Try("PK_EncarregadoEducacao", 0)
                    Obj.App = InovarMais.Core.Shared.AppItem.Profissional
                    Obj.AnoLetivo = row.Try("AnoLectivo", 0)
                    Obj.IdTurma = row.Try("PK_Turma", 0)
                    Obj.SNSAluno = row.Try("n_benef")
                    Obj.IdTipoId = row.Try("TipoDocumentoIdentificacao", 0)
                    Obj.IdTipoIdAluno = row.Try("ID_TipoDocIdent", 0)
                    ' Process numbers already taken from the general database are skipped, so a
                    ' student enrolled in both keeps the general record and the regular update
                    ' path.
                    If Not processosVistos.Contains(Obj.Processo) Then
                        processosVistos.Add(Obj.Processo)
                        result.Add(Obj)
                    End If
                End If
            Next
        End If


        ' Runs after both loops, so any record without a guardian id, from either database, gets
        ' the placeholder name. The same IdEE of 0 makes Ordem return 1.
        result.ForEach(Sub(x)
                           If x.IdEE = 0 Then
                               x.NomeEE = "Sem Enc. Educação"
                           End If
                       End Sub)

        Return result
    End Function

    ''' <summary>
    ''' If App is neither Regular nor Profissional, alterou stays False and nothing is written.
    ''' </summary>
    Public Shared Sub UpdateSNS(ByVal novoSNS As String, ByVal obj As ObjValidacaoSNS, ByVal idUtilizador As Integer, ByVal user As String, ByVal Ip As String, ByVal guid As String)
        Dim Tipo As Integer = 0
        Dim alterou As Boolean = False
        If obj.App = InovarMais.Core.Shared.AppItem.Regular Then
            Dim EE As New InovarDal.DALIDENT.EncarregadoEducacao(obj.IdEE)
            EE.Sns = novoSNS
            EE.Save(InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, Ip, 255))
            Tipo = EE.Tipo
            alterou = True
        End If
        If obj.App = InovarMais.Core.Shared.AppItem.Profissional Then
            InovarMais.Core.SQL.X(InovarMais.Core.Shared.BdItem.Profissional, "update D_EncarregadoEducacao set Sns = @novoSNS where PK_EncarregadoEducacao = @IdEE", InovarMais.Core.SQL.Parameter("novoSNS", novoSNS), InovarMais.Core.SQL.Parameter("IdEE", obj.IdEE))
            ' Tipo is read back from the same guardian row after the update. It decides below
            ' which student field, if any, also receives the number.
            Tipo = InovarMais.Core.SQL.Q(InovarMais.Core.Shared.BdItem.Profissional, "Select Tipo FROM D_EncarregadoEducacao where PK_EncarregadoEducacao = @IdEE", InovarMais.Core.SQL.Parameter("IdEE", obj.IdEE)).FirstCell(Of Integer)(0)
            alterou = True
        End If

        If alterou Then
            ' Tipo 1 writes SnsPai and Tipo 2 writes SnsMae. Any other Tipo changes only the
            ' guardian record.
            If Tipo = 1 OrElse Tipo = 2 Then
                ' The student is found in the ident DAL by process number whichever App the
                ' guardian came from.
                Dim aluno As New InovarDal.DALIDENT.IdentAluno(InovarDal.DALIDENT.IdentAluno.Columns.NumeroProcesso, obj.Processo)
                ' alunoAntes is loaded separately by primary key as the unchanged "before" copy for
                ' the audit log. It must not be the same instance as aluno, or the log would show
                ' no difference.
                Dim alunoAntes As New InovarDal.DALIDENT.IdentAluno(aluno.Pk_IdentAluno)
                ' IsNew means no student matched the process number. In that case nothing is
                ' logged or saved.
                If Not aluno.IsNew Then
                    If Tipo = 1 Then
                        aluno.SnsPai = novoSNS
                    ElseIf Tipo = 2 Then
                        aluno.SnsMae = novoSNS
                    End If
                    ' The order is: SetLog with the guid and the before copy, then
                    ' LogIdentificacao comparing the before copy with the changed one, then Save.
                    Dim newObj = New InovarServices.EnsinoBasico.LogService(user, Ip)
                    newObj.SetLog(guid, alunoAntes)
                    InovarServices.LogIdentificacao.Log(alunoAntes, aluno, Nothing, Nothing, Nothing, Nothing, idUtilizador, Ip)
                    aluno.Save(InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, Ip, 255))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same load, log and save sequence as the student part of UpdateSNS. It sets N_Benef,
    ''' the field GetAlunos read as SNSAluno, and leaves the guardian untouched.
    ''' </summary>
    Public Shared Sub UpdateSNSAluno(ByVal novoSNS As String, ByVal obj As ObjValidacaoSNS, ByVal idUtilizador As Integer, ByVal user As String, ByVal Ip As String, ByVal guid As String)
        Dim aluno As New InovarDal.DALIDENT.IdentAluno(InovarDal.DALIDENT.IdentAluno.Columns.NumeroProcesso, obj.Processo)
        Dim alunoAntes As New InovarDal.DALIDENT.IdentAluno(aluno.Pk_IdentAluno)
        If Not aluno.IsNew Then
            aluno.N_Benef = novoSNS
            Dim newObj = New InovarServices.EnsinoBasico.LogService(user, Ip)
            newObj.SetLog(guid, alunoAntes)
            InovarServices.LogIdentificacao.Log(alunoAntes, aluno, Nothing, Nothing, Nothing, Nothing, idUtilizador, Ip)
            aluno.Save(InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, Ip, 255))
        End If
    End Sub

    ''' <summary>
    ''' Carries one candidate row from GetAlunos to the update methods. Those methods rely only on
    ''' Processo, IdEE and App.
    ''' </summary>
    Public Class ObjValidacaoSNS
        Public Property Processo As Integer
        Public Property NomeAluno As String
        Public Property NomeEE As String
        Public Property SNSEE As String
        Public Property IdEE As Integer
        Public Property App As InovarMais.Core.Shared.AppItem
        Public Property AnoLetivo As Integer
        Public Property IdTurma As Integer
        Public Property SNSAluno As String
        Public Property IdTipoId As Integer
        Public Property IdTipoIdAluno As Integer

        ''' <summary>
        ''' A value passes when it is non-empty, longer than 4 characters after trimming, and does
        ''' not begin with seven zeros. For example, "1234" fails on length and "0000000123" fails
        ''' on prefix. The prefix test uses the untrimmed value, so a leading space avoids it.
        ''' </summary>
        Public Function Valido() As Boolean
            Return Not String.IsNullOrEmpty(SNSEE) AndAlso SNSEE.Trim.Length > 4 AndAlso Not SNSEE.StartsWith("0000000")
        End Function
        Public Function ValidoAluno() As Boolean
            ' Checks for eight zeros rather than seven. "0000000123" passes here even though
            ' Valido would reject it.
            Return Not String.IsNullOrEmpty(SNSAluno) AndAlso SNSAluno.Trim.Length > 4 AndAlso Not SNSAluno.StartsWith("00000000")
        End Function
        Public Function Ordem() As Integer
            ' Records with a guardian get 0 and the others get 1, which makes this usable as a
            ' sort key.
            If IdEE <> 0 Then Return 0 Else Return 1
        End Function
    End Class
End Class
