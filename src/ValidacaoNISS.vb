' Finds enrolled students for the given school years whose guardian NISS or own NISS is missing or
' too short, and writes corrected values back. GetAlunos reads the regular database and, when
' SharedVars.temProfissional is set, the Profissional database too, keeping one row per process
' number. AnalisaNISSs filters those rows. Each row's App records its source database, and
' UpdateNISS uses it to choose where the guardian value is written. For guardian types 1 and 2,
' UpdateNISS also copies the value into the student identity record.
Imports InovarDal
Imports InovarDal.DALIDENT
Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Data
Imports InovarServices
Imports InovarServices.EnsinoBasico
Imports SubSonic

Public Class ValidacaoNISS

    ''' <summary>
    ''' One row per student process number, combining the student, the guardian and the
    ''' document-type ids.
    ''' </summary>
    Public Class ObjValidacaoNiss
        Public Property Processo As Integer
        Public Property NomeAluno As String
        Public Property NomeEE As String
        Public Property NISSEE As String
        Public Property IdEE As Integer
        Public Property App As [Shared].AppItem
        Public Property AnoLetivo As Integer
        Public Property IdTurma As Integer
        Public Property NISSAluno As String
        Public Property IdTipoId As Integer
        Public Property IdTipoIdAluno As Integer

        ''' <summary>
        ''' True only when the trimmed text is longer than 4 characters, so Nothing, "" and " 1234 "
        ''' all fail.
        ''' </summary>
        Public Function Valido() As Boolean
            Return Not String.IsNullOrEmpty(NISSEE) AndAlso NISSEE.Trim.Length > 4
        End Function

        Public Function ValidoAluno() As Boolean
            Return Not String.IsNullOrEmpty(NISSAluno) AndAlso NISSAluno.Trim.Length > 4
        End Function

        ''' <summary>
        ''' Returns 0 when a guardian was joined (IdEE not 0) and 1 when none was.
        ''' </summary>
        Public Function Ordem() As Integer
            If IdEE <> 0 Then
                Return 0
            End If
            Return 1
        End Function
    End Class

    ''' <summary>
    ''' The flag chooses whether the student's or the guardian's NISS is tested. A row is returned
    ''' only when that NISS fails the length check and the matching document-type id is exactly 5.
    ''' </summary>
    Public Shared Function AnalisaNISSs(lAnos As List(Of Integer), ValidaNISSAluno As Boolean) As List(Of ObjValidacaoNiss)
        Dim lAlunos = GetAlunos(lAnos)
        Return If(ValidaNISSAluno,
               lAlunos.Where(Function(x) Not x.ValidoAluno AndAlso x.IdTipoIdAluno = 5).ToList,
               lAlunos.Where(Function(x) Not x.Valido AndAlso x.IdTipoId = 5).ToList)
    End Function


    Private Shared Function GetAlunos(lAnos As List(Of Integer)) As List(Of ObjValidacaoNiss)
        Dim lret As New List(Of ObjValidacaoNiss)
        ' The years are joined into the SQL text, so {2023, 2024} becomes "IN (2023, 2024)" and
        ' lAnos must be non-empty. Rows come newest year first. The guardian is left-joined, so
        ' students without one still appear with IdEE 0.
        Dim query = "select i.numeroprocesso, i.nome, ee.nome NomeEE, ee.niss, FK_SituacaoDaMatricula, PK_EncarregadoEducacao, AnoLectivo, " +
                    "t.PK_Turma, i.SubsidioNumero, ID_TipoDocIdent, EE.IdTipoDoc " +
                    "from M_Matricula m " +
                    "join M_Turma t on m.FK_Turma = PK_Turma " +
                    "join " + SQL.GetBdName([Shared].BdItem.Ident) + ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " +
                    "left join " + SQL.GetBdName([Shared].BdItem.Ident) + ".dbo.D_EncarregadoEducacao EE on EE.PK_EncarregadoEducacao = m.FK_EncarregadoEducacao " +
                    "where AnoLectivo IN (" + String.Join(", ", lAnos) + ") and m.ExportaAlunoMISI = 1 " +
                    "order by anolectivo desc"
        Dim dt = SQL.Q([Shared].BdItem.Regular, query, SQL.EmptyParam)
        ' Process numbers already taken, shared by both passes. Because rows arrive newest year
        ' first, the row kept is the latest year's, and the regular database wins over
        ' Profissional.
        Dim lProc As New List(Of Integer)
        For Each Item As DataRow In dt.Rows
            Dim SituMat = Item.Try("FK_SituacaoDaMatricula", 0)
            ' Only enrolment situation ids 1, 7, 3 and 4 are kept; the Profissional pass uses 1,
            ' 6, 3 and 4 instead.
            If {1, 7, 3, 4}.Contains(SituMat) Then
                Dim objAluno As New ObjValidacaoNiss
                objAluno.Processo = Item.Try("numeroprocesso", 0)
                objAluno.NomeAluno = Item.Try("nome")
                objAluno.NomeEE = Item.Try("NomeEE")
                objAluno.NISSEE = Item.Try("niss")
                objAluno.IdEE = Item.Try("PK_EncarregadoEducacao", 0)
                objAluno.App = [Shared].AppItem.Regular
                objAluno.AnoLetivo = Item.Try("AnoLectivo", 0)
                objAluno.IdTurma = Item.Try("PK_Turma", 0)
                objAluno.NISSAluno = Item.Try("SubsidioNumero")
                objAluno.IdTipoId = Item.Try("IdTipoDoc", 0)
                objAluno.IdTipoIdAluno = Item.Try("ID_TipoDocIdent", 0)

                If Not lProc.Contains(objAluno.Processo) Then
                    lProc.Add(objAluno.Processo)
                    lret.Add(objAluno)
                End If
            End If
        Next

        ' The Profissional schema reaches the class through enrolment lines and offers, uses
        ' different column names, and reads guardians from its own database instead of the
        ' identity database.
        If SharedVars.temProfissional Then
            query = "select distinct i.numeroprocesso, i.nome, ee.nome NomeEE, ee.Niss, " +
                    "FK_SituacaoMatricula, PK_EncarregadoEducacao, AnoLectivo, t.PK_Turma, " +
                    "i.SubsidioNumero, ID_TipoDocIdent, ee.TipoDocumentoIdentificacao " +
                    "from M_Matricula m " +
                    " join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " +
                    " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " +
                    " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " +
                    " join M_Turma t on oc.FK_Turma = PK_Turma " +
                    "join " + SQL.GetBdName([Shared].BdItem.Ident) + ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " +
                    " left join D_EncarregadoEducacao EE on EE.PK_EncarregadoEducacao = m.EncarregadoEducacao " +
                    "where AnoLectivo IN (" + String.Join(", ", lAnos) + ") " +
                    " order by anolectivo desc"
            For Each Item As DataRow In SQL.Q([Shared].BdItem.Profissional, query, SQL.EmptyParam).Rows
                Dim SituMat = Item.Try("FK_SituacaoMatricula", 0)
                If {1, 6, 3, 4}.Contains(SituMat) Then
                    Dim objAluno As New ObjValidacaoNiss
                    objAluno.Processo = Item.Try("numeroprocesso", 0)
                    objAluno.NomeAluno = Item.Try("nome")
                    objAluno.NomeEE = Item.Try("NomeEE")
                    objAluno.NISSEE = Item.Try("Niss")
                    objAluno.IdEE = Item.Try("PK_EncarregadoEducacao", 0)
                    objAluno.App = [Shared].AppItem.Profissional
                    objAluno.AnoLetivo = Item.Try("AnoLectivo", 0)
                    objAluno.IdTurma = Item.Try("PK_Turma", 0)
                    objAluno.NISSAluno = Item.Try("SubsidioNumero")
                    objAluno.IdTipoId = Item.Try("TipoDocumentoIdentificacao", 0)
                    objAluno.IdTipoIdAluno = Item.Try("ID_TipoDocIdent", 0)
                    If Not lProc.Contains(objAluno.Processo) Then
                        lProc.Add(objAluno.Processo)
                        lret.Add(objAluno)
                    End If
                End If
            Next
        End If

        ' Runs after both passes, so rows without a guardian from either database get the
        ' placeholder name.
        lret.ForEach(Sub(x)
                         If x.IdEE = 0 Then
                             x.NomeEE = "Sem Enc. Educação"
                         End If
                     End Sub)
        Return lret
    End Function

    ''' <summary>
    ''' Writes the guardian NISS into whichever database obj.App names, then reads that guardian's
    ''' Tipo. If App is neither Regular nor Profissional, alterou stays False and nothing changes.
    ''' </summary>
    Public Shared Sub UpdateNISS(novoNiss As String, obj As ObjValidacaoNiss, idUtilizador As Integer, user As String, Ip As String, guid As String)
        Dim tipoEE = 0
        Dim alterou As Boolean = False
        If obj.App = [Shared].AppItem.Regular Then
            Dim qEE As New DALIDENT.EncarregadoEducacao(obj.IdEE)
            qEE.Niss = novoNiss
            qEE.Save(UtilService.BuildBySubSonic(user, Ip, 255))
            tipoEE = qEE.Tipo
            alterou = True
        End If
        If obj.App = [Shared].AppItem.Profissional Then
            SQL.X([Shared].BdItem.Profissional, "update D_EncarregadoEducacao set NISS = @novoNiss where PK_EncarregadoEducacao = @IdEE",
                  SQL.Parameter("novoNiss", novoNiss), {SQL.Parameter("IdEE", obj.IdEE)})
            tipoEE = SQL.Q([Shared].BdItem.Profissional, "Select Tipo FROM D_EncarregadoEducacao where PK_EncarregadoEducacao = @IdEE", SQL.Parameter("IdEE", obj.IdEE)).FirstCell(Of Integer)(0)
            alterou = True
        End If
        If alterou Then
            ' Tipo 1 updates NissPai and Tipo 2 updates NissMae on the student; any other Tipo
            ' changes only the guardian record.
            If tipoEE = 1 OrElse tipoEE = 2 Then
                Dim qIdent As New DALIDENT.IdentAluno(DALIDENT.IdentAluno.Columns.NumeroProcesso, obj.Processo)
                ' Loaded separately by primary key before qIdent is modified, so it keeps the old
                ' values for both log calls.
                Dim alunoAntes As New DALIDENT.IdentAluno(qIdent.Pk_IdentAluno)
                ' IsNew means no student has this process number, so nothing is logged or saved.
                If Not qIdent.IsNew Then
                    If tipoEE = 1 Then
                        qIdent.NissPai = novoNiss
                    ElseIf tipoEE = 2 Then
                        qIdent.NissMae = novoNiss
                    End If

                    ' Both log calls run before Save, receiving the old snapshot and the modified
                    ' record.
                    Call New LogService(user, Ip).SetLog(Of DALIDENT.IdentAluno)(guid, alunoAntes)
                    LogIdentificacao.Log(alunoAntes, qIdent, Nothing, Nothing, Nothing, Nothing, idUtilizador, Ip)
                    qIdent.Save(UtilService.BuildBySubSonic(user, Ip, 255))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the student's own NISS into SubsidioNumero, the column GetAlunos reads into
    ''' NISSAluno. It follows the same load, snapshot, log and save order as UpdateNISS, whatever
    ''' obj.App is.
    ''' </summary>
    Public Shared Sub UpdateNISSAluno(novoNiss As String, obj As ObjValidacaoNiss, idUtilizador As Integer, user As String, Ip As String, guid As String)
        Dim qIdent As New DALIDENT.IdentAluno(DALIDENT.IdentAluno.Columns.NumeroProcesso, obj.Processo)
        Dim alunoAntes As New DALIDENT.IdentAluno(qIdent.Pk_IdentAluno)
        If Not qIdent.IsNew Then
            qIdent.SubsidioNumero = novoNiss
            Call New LogService(user, Ip).SetLog(Of DALIDENT.IdentAluno)(guid, alunoAntes)
            LogIdentificacao.Log(alunoAntes, qIdent, Nothing, Nothing, Nothing, Nothing, idUtilizador, Ip)
            qIdent.Save(UtilService.BuildBySubSonic(user, Ip, 255))
        End If
    End Sub

End Class
