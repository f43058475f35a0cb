' Finds enrolled students whose guardian tax number fails a check-digit test, whose own tax number
' fails it, or whose own number repeats, and writes corrected numbers back. GetAlunos merges rows
' from the regular database, and from the professional and recurrent databases when the SharedVars
' flags are set, into one record per process number. AnalisaNIFs filters that list in one of three
' modes, using ValidaNIF through each record's Valido and ValidoAluno. UpdateNIF and
' UpdateNIFAluno take a record from that list, and UpdateNIF uses its App to choose which database
' to write.
Imports InovarDal
Imports InovarDal.DALIDENT
Imports InovarMais.Core
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Extensions.Data
Imports System.Data.SqlClient
Public Class ValidacaoNIFs

    ''' <summary>
    ''' The modes are checked in priority order: VerificarDuplicacoes wins over ValidaNIFAluno, and
    ''' the guardian check runs only when both are False.
    ''' </summary>
    Public Shared Function AnalisaNIFs(lAnos As List(Of Integer), ValidaNIFAluno As Boolean, VerificarDuplicacoes As Boolean) As List(Of ObjValidacaoNif)
        Dim lAlunos As List(Of ObjValidacaoNif) = GetAlunos(lAnos)

        If (VerificarDuplicacoes) Then
            ' A record is kept when at least one other record has the same NIFAluno, so both
            ' members of a pair are returned. Records sharing any value, including 0, all appear.
            ' The inner search makes this quadratic in the list size.
            Return lAlunos.FindAll(Function(x)
                                       Return lAlunos.FindAll(Function(f) f.NIFAluno = x.NIFAluno).Count > 1
                                   End Function)
        ElseIf ValidaNIFAluno Then
            Return lAlunos.Where(Function(x) Not x.ValidoAluno).ToList
        Else
            ' Only guardians whose document type is 1 or 5 are checked; other types are never
            ' reported, whatever their NIF.
            Return lAlunos.Where(Function(x) {1, 5}.Contains(x.TipoDocIdentEE) AndAlso Not x.Valido).ToList
        End If
    End Function
    ''' <summary>
    ''' The first eight digits are weighted and summed, and the remainder mod 11 must equal the
    ''' ninth digit, with a remainder of 10 requiring 0.
    ''' </summary>
    Public Shared Function ValidaNIF(nif As Integer) As Boolean
        ' Any value below 100000000, including 0, is rejected here. Every 9-digit value fits in
        ' Integer.
        If Len(CStr(nif)) <> 9 Then
            Return False
        End If

        ' Right converts the Integer to text, and the assignment converts its last character back,
        ' giving the check digit.
        Dim ch As Integer = Right(nif, 1) 'carateres remanescentes
        Dim n As String = nif

        Dim i, s As Integer
        s = 0
        ' Digit i-1 gets weight i, so weights run 2 to 9. For 123456789 the sum is
        ' 2+6+12+20+30+42+56+72 = 240, and 240 mod 11 = 9, which matches the last digit, so the
        ' number is valid.
        For i = 2 To 9
            s = s + i * CInt(Mid(n, i - 1, 1))
        Next

        Dim resto As Integer = s Mod 11
        ' A remainder of 10 cannot be one digit, so the check digit must be 0.
        If resto = 10 Then
            Return ch = 0
        End If
        Return ch = resto
    End Function
    ''' <summary>
    ''' Builds one record per process number across up to three databases. Sources are read in a
    ''' fixed order, regular, then professional, then recurrent. Each query is sorted newest year first, so
    ''' the first row seen for a process number wins and later rows are dropped.
    ''' </summary>
    Private Shared Function GetAlunos(lAnos As List(Of Integer)) As List(Of ObjValidacaoNif)
        Dim lAlunos As New List(Of ObjValidacaoNif)
        Dim sqlText As String

        ' Only enrolments with ExportaAlunoMISI = 1 are read. The student and guardian tables live
        ' in the database named by SQL.GetBdName(BdItem.Ident). Rows are ordered by year only, so
        ' within one year the row order is the database's.
        sqlText = "select i.numeroprocesso, i.nome, ee.nome NomeEE, ee.NIF, ee.IdTipoDoc, FK_SituacaoDaMatricula, PK_EncarregadoEducacao, AnoLectivo, t.PK_Turma, i.NFiscal " &
            "from M_Matricula m join M_Turma t on m.FK_Turma = PK_Turma " &
            "join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " &
            "left join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_EncarregadoEducacao EE on EE.PK_EncarregadoEducacao = m.FK_EncarregadoEducacao " &
            "where AnoLectivo IN (" & String.Join(", ", lAnos) & ") and m.ExportaAlunoMISI = 1 order by anolectivo desc"
        Dim dt As DataTable = SQL.Q(BdItem.Regular, sqlText, SQL.EmptyParam)

        ' Shared by all three sources, so a process number taken from the regular database blocks
        ' the same number in later sources.
        Dim lProcessos As New List(Of Integer)

        For Each r As DataRow In dt.Rows
            Dim sitMat As Integer = DataRows.Try(r, "FK_SituacaoDaMatricula", 0)
            ' The situation filter runs before the duplicate check. If a process's newest row has
            ' an excluded situation, an older row with an allowed situation can still represent
            ' it.
            If {1, 7, 3, 4}.Contains(sitMat) Then
                Dim obj As New ObjValidacaoNif
                obj.Processo = DataRows.Try(r, "numeroprocesso", 0)
                obj.NomeAluno = DataRows.Try(r, "nome")
                obj.NomeEE = DataRows.Try(r, "NomeEE")
                obj.NIFEE = DataRows.Try(r, "NIF", 0)
                obj.IdEE = DataRows.Try(r, "PK_EncarregadoEducacao", 0)
                obj.App = BdItem.Regular
                obj.AnoLetivo = DataRows.Try(r, "AnoLectivo", 0)
                obj.IdTurma = DataRows.Try(r, "PK_Turma", 0)
                obj.NIFAluno = DataRows.Try(r, "NFiscal", 0)
                obj.TipoDocIdentEE = DataRows.Try(r, "IdTipoDoc", 0)

                If Not lProcessos.Contains(obj.Processo) Then
                    lProcessos.Add(obj.Processo)

                    lAlunos.Add(obj)
                End If
            End If
        Next

        If SharedVars.temProfissional Then
            ' Differs from the regular query. It reaches the class through LinhaMatricula,
            ' OfertaTurno and OfertaCurricular, and it reads the guardian from this database's own
            ' D_EncarregadoEducacao. It has no ExportaAlunoMISI filter, and the document type
            ' comes from TipoDocumentoIdentificacao.
            sqlText = "select distinct i.numeroprocesso, i.nome, ee.nome NomeEE, ee.NIF, ee.TipoDocumentoIdentificacao, FK_SituacaoMatricula, PK_EncarregadoEducacao, AnoLectivo, t.PK_Turma, i.NFiscal " &
                "from M_Matricula m  join M_LinhaMatricula lm on PK_Matricula = FK_Matricula  join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno  join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular  join M_Turma t on oc.FK_Turma = PK_Turma " &
                "join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno  left join D_EncarregadoEducacao EE on EE.PK_EncarregadoEducacao = m.EncarregadoEducacao where AnoLectivo IN (" & String.Join(", ", lAnos) & ")  order by anolectivo desc"
            ' This source is filtered by the same years, passed in lAnos.
            For Each r As DataRow In SQL.Q(BdItem.Profissional, sqlText, SQL.EmptyParam).Rows
                Dim sitMat As Integer = DataRows.Try(r, "FK_SituacaoMatricula", 0)
                ' Allowed situations here are 1, 6, 3 and 4, unlike the regular set.
                If {1, 6, 3, 4}.Contains(sitMat) Then
                    Dim obj As New ObjValidacaoNif
                    obj.Processo = DataRows.Try(r, "numeroprocesso", 0)
                    obj.NomeAluno = DataRows.Try(r, "nome")
                    obj.NomeEE = DataRows.Try(r, "NomeEE")
                    obj.NIFEE = DataRows.Try(r, "NIF", 0)
                    obj.IdEE = DataRows.Try(r, "PK_EncarregadoEducacao", 0)
                    obj.App = BdItem.Profissional
                    obj.AnoLetivo = DataRows.Try(r, "AnoLectivo", 0)
                    obj.IdTurma = DataRows.Try(r, "PK_Turma", 0)
                    obj.NIFAluno = DataRows.Try(r, "NFiscal", 0)
                    obj.TipoDocIdentEE = DataRows.Try(r, "TipoDocumentoIdentificacao", 0)

                    If Not lProcessos.Contains(obj.Processo) Then
                        lProcessos.Add(obj.Processo)

                        lAlunos.Add(obj)
                    End If
                End If
            Next
        End If

        If SharedVars.temRecorrente Then
            ' Uses the same join path as the professional query, but reads the document type from
            ' IdTipoDoc.
            sqlText = "select distinct i.numeroprocesso, i.nome, ee.nome NomeEE, ee.NIF, ee.IdTipoDoc, FK_SituacaoMatricula, PK_EncarregadoEducacao, AnoLectivo, t.PK_Turma, i.NFiscal " &
                " from M_Matricula m " &
                "join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " &
                " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " &
                " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " &
                " join M_Turma t on oc.FK_Turma = PK_Turma " &
                " join " & SQL.GetBdName(BdItem.Ident) & ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " &
                " left join D_EncarregadoEducacao EE on EE.PK_EncarregadoEducacao = m.EncarregadoEducacao where AnoLectivo IN (" & String.Join(", ", lAnos) & ")  order by anolectivo desc"

            Dim codigoEscola As Integer = SQL.Q(BdItem.Recorrente, "select CodigoEscola from D_Escola", SQL.EmptyParam).FirstCell(Of Integer)(0)
            codigoEscola.ToString()
            For Each r As DataRow In SQL.Q(BdItem.Recorrente, sqlText, SQL.EmptyParam).Rows
                Dim sitMat As Integer = DataRows.Try(r, "FK_SituacaoMatricula", 0)
                ' This source accepts the widest set of situations.
                If {1, 10, 3, 4, 6, 7}.Contains(sitMat) Then
                    Dim obj As New ObjValidacaoNif
                    obj.Processo = DataRows.Try(r, "numeroprocesso", 0)
                    obj.NomeAluno = DataRows.Try(r, "nome")
                    obj.NomeEE = DataRows.Try(r, "NomeEE")
                    obj.NIFEE = DataRows.Try(r, "NIF", 0)
                    obj.IdEE = DataRows.Try(r, "PK_EncarregadoEducacao", 0)
                    obj.App = BdItem.Recorrente
                    obj.AnoLetivo = DataRows.Try(r, "AnoLectivo", 0)
                    obj.IdTurma = DataRows.Try(r, "PK_Turma", 0)
                    obj.NIFAluno = DataRows.Try(r, "NFiscal", 0)
                    obj.TipoDocIdentEE = DataRows.Try(r, "IdTipoDoc", 0)

                    If Not lProcessos.Contains(obj.Processo) Then
                        lProcessos.Add(obj.Processo)

                        lAlunos.Add(obj)
                    End If
                End If
            Next
        End If

        ' An IdEE of 0 means the left join found no guardian. The placeholder is applied after all
        ' sources are merged, so it covers every source.
        lAlunos.ForEach(Sub(x)
                            If x.IdEE = 0 Then x.NomeEE = "Sem Enc. Educação"
                        End Sub)
        Return lAlunos
    End Function
    ''' <summary>
    ''' Writes the guardian NIF in the database given by obj.App. When the guardian's Tipo is 1 or
    ''' 2, it also mirrors the number onto the student's NFiscalPAI or NFiscalMAE.
    ''' </summary>
    Public Shared Sub UpdateNIF(novoNif As Integer, obj As ObjValidacaoNif, idUtilizador As Integer, user As String, Ip As String, guid As String)

        Dim tp As Integer = 0
        Dim alterou As Boolean = False
        If obj.App = BdItem.Regular Then
            Dim new_ee As New EncarregadoEducacao(obj.IdEE)
            new_ee.Nif = novoNif


            ' The regular guardian is updated through its entity object, and Tipo is read from
            ' that same object after saving.
            new_ee.Save(InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, Ip, 255))
            tp = new_ee.Tipo
            alterou = True
        End If
        If obj.App = BdItem.Profissional Then
            SQL.X(BdItem.Profissional, "update D_EncarregadoEducacao set NIF = @novoNif where PK_EncarregadoEducacao = @IdEE", SQL.Parameter("novoNif", novoNif), SQL.Parameter("IdEE", obj.IdEE))


            ' The Tipo read back decides below whether the student record is touched. Any value
            ' other than 1 or 2 leaves the student unchanged.
            tp = SQL.Q(BdItem.Profissional, "Select Tipo FROM D_EncarregadoEducacao where PK_EncarregadoEducacao = @IdEE", SQL.Parameter("IdEE", obj.IdEE)).FirstCell(Of Integer)(0)
            alterou = True
        End If
        If obj.App = BdItem.Recorrente Then
            SQL.X(BdItem.Recorrente, "update D_EncarregadoEducacao set NIF = @novoNif where PK_EncarregadoEducacao = @IdEE", SQL.Parameter("novoNif", novoNif), SQL.Parameter("IdEE", obj.IdEE))


            tp = SQL.Q(BdItem.Recorrente, "Select Tipo FROM D_EncarregadoEducacao where PK_EncarregadoEducacao = @IdEE", SQL.Parameter("IdEE", obj.IdEE)).FirstCell(Of Integer)(0)
            alterou = True
        End If

        ' alterou stays False only when App matches none of the three sources, and then nothing
        ' else is written.
        If alterou Then
            If tp = 1 OrElse tp = 2 Then
                Dim aluno As New IdentAluno(IdentAluno.Columns.NumeroProcesso, obj.Processo)
                ' alunoAntes is loaded separately by primary key, so it keeps the stored values.
                ' The student is changed first, then the old and new states are logged, and only
                ' then is the change saved.
                Dim alunoAntes As New IdentAluno(aluno.Pk_IdentAluno)
                ' IsNew means no student with this process number was found, so nothing is logged
                ' or saved.
                If Not aluno.IsNew Then
                    If tp = 1 Then
                        aluno.NFiscalPAI = novoNif
                    ElseIf tp = 2 Then
                        aluno.NFiscalMAE = novoNif
                    End If
                    Call (New InovarServices.EnsinoBasico.LogService(user, Ip)).SetLog(Of IdentAluno)(guid, alunoAntes)
                    InovarServices.LogIdentificacao.Log(alunoAntes, aluno, Nothing, Nothing, Nothing, Nothing, idUtilizador, Ip)
                    aluno.Save(InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, Ip, 255))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes the student's own NFiscal through the same load, log and save sequence as UpdateNIF.
    ''' obj.App is not consulted.
    ''' </summary>
    Public Shared Sub UpdateNIFAluno(novoNif As Integer, obj As ObjValidacaoNif, idUtilizador As Integer, user As String, Ip As String, guid As String)

        Dim aluno As New IdentAluno(IdentAluno.Columns.NumeroProcesso, obj.Processo)
        Dim alunoAntes As New IdentAluno(aluno.Pk_IdentAluno)
        If Not aluno.IsNew Then
            aluno.NFiscal = novoNif
            Call (New InovarServices.EnsinoBasico.LogService(user, Ip)).SetLog(Of IdentAluno)(guid, alunoAntes)
            InovarServices.LogIdentificacao.Log(alunoAntes, aluno, Nothing, Nothing, Nothing, Nothing, idUtilizador, Ip)
            aluno.Save(InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, Ip, 255))
        End If

    End Sub
    ''' <summary>
    ''' One row of the merged list. App records the source database that UpdateNIF routes writes to,
    ''' and IdEE is 0 when there is no guardian.
    ''' </summary>
    Public Class ObjValidacaoNif
        Public Property Processo As Integer
        Public Property NomeAluno As String
        Public Property NomeEE As String
        Public Property NIFEE As Integer
        Public Property IdEE As Integer
        Public Property App As AppItem
        Public Property AnoLetivo As Integer
        Public Property IdTurma As Integer

        Public Property NIFAluno As Integer
        Public Property TipoDocIdentEE As Integer
        Public Function Valido() As Boolean
            Return ValidaNIF(NIFEE)
        End Function
        Public Function ValidoAluno() As Boolean
            Return ValidaNIF(NIFAluno)
        End Function
        ''' <summary>
        ''' Returns 0 for records with a guardian and 1 for those without, so sorting ascending on
        ''' it lists records with a guardian first.
        ''' </summary>
        Public Function Ordem() As Integer
            If IdEE <> 0 Then
                Return 0
            End If
            Return 1
        End Function
    End Class
End Class
