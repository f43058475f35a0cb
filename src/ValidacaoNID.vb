' Loads the enrolments of the given school years, with each student's and guardian's identity
' document, and screens those documents. GetAlunos reads the regular database and, when
' SharedVars.temProfissional is set, a second Profissional database, marking each row by App.
' AnalisaDuplicados, AnalisaNID and AnalisaTipoIdentEE_Dif each reload that list and filter it.
' UpdateDocIdent writes a corrected student document. UpdateDocIdentEE writes a guardian document
' to the database that App names, and for guardian Tipo 1 or 2 it also copies the document onto
' the student's father or mother fields, with logging.
Imports InovarMais.Core
Imports InovarMais.Core.Extensions.Data
Imports InovarDal
Imports InovarServices

Public Class ValidacaoNID
    ''' <summary>
    ''' One row per enrolment, holding the student document fields and the guardian fields; App
    ''' records the source database, which UpdateDocIdentEE uses to choose how to write.
    ''' </summary>
    Public Class ObjValidacaoNID
        Public Property IdAluno As Integer
        Public Property Processo As Integer
        Public Property NomeAluno As String
        Public Property IDTipo As Integer
        Public Property NID As String
        Public Property App As [Shared].AppItem
        Public Property AnoLetivo As Integer
        Public Property IdTurma As Integer
        Public Property IdEE As Integer
        Public Property NomeEE As String
        Public Property IdTipoEE As Integer
        Public Property NIDEE As String
        Public Property NIFEE As String

        ''' <summary>
        ''' Guardians accept type codes 1, 3, 4, 5 and 6, and students accept the same set without
        ''' 1. So a student with IDTipo = 1 fails here even when ValidaBI would accept the number.
        ''' </summary>
        Public Function ValidoIdTipo(isEE As Boolean) As Boolean
            If isEE Then
                If {1, 3, 4, 5, 6}.Contains(IdTipoEE) Then
                    Return True
                Else
                    Return False
                End If
            Else
                If {3, 4, 5, 6}.Contains(IDTipo) Then
                    Return True
                Else
                    Return False
                End If
            End If

        End Function

        ''' <summary>
        ''' Reads the student or guardian pair according to isEE. Type 1 goes through ValidaBI and
        ''' type 5 through ValidaCC; any other type passes as long as the string is not empty.
        ''' </summary>
        Public Function Valido(isEE As Boolean) As Boolean
            Dim Tipo = If(isEE, IdTipoEE, IDTipo)
            Dim DocIdent = If(isEE, NIDEE, NID)

            If Tipo = 1 Then
                Return ValidaBI(DocIdent)
            ElseIf Tipo = 5 Then
                Return ValidaCC(DocIdent)
            Else
                Return Not String.IsNullOrEmpty(DocIdent)
            End If
        End Function

    End Class

    ''' <summary>
    ''' Grouping uses the document uppercased with spaces removed, so "ab 12" and "AB12" share a
    ''' key. Every row from a group of two or more is returned, which includes one student enrolled
    ''' in several of the requested years.
    ''' </summary>
    Public Shared Function AnalisaDuplicados(lAnos As List(Of Integer), ValidaEE As Boolean) As List(Of ObjValidacaoNID)
        Dim Result As List(Of ObjValidacaoNID) = GetAlunos(lAnos)

        Return Result.GroupBy(Function(x) x.NID.ToUpper().Replace(" ", "")).Where(Function(x) x.Count > 1).SelectMany(Function(x) x).ToList()
    End Function
    Public Shared Function AnalisaNID(lAnos As List(Of Integer), ValidaEE As Boolean) As List(Of ObjValidacaoNID)
        Dim Result As List(Of ObjValidacaoNID) = GetAlunos(lAnos)

        ' A row is reported when either the document content or its type code fails for the side
        ' chosen by ValidaEE.
        Return Result.Where(Function(x) Not x.Valido(ValidaEE) OrElse Not x.ValidoIdTipo(ValidaEE)).ToList()
    End Function
    ''' <summary>
    ''' Collects rows whose guardian NIF appears more than once with differing guardian document
    ''' types. Example: three rows with NIF "123456789" and IdTipoEE 1, 1 and 5 are all added.
    ''' </summary>
    Public Shared Function AnalisaTipoIdentEE_Dif(lAnos As List(Of Integer)) As List(Of ObjValidacaoNID)
        Dim Result As List(Of ObjValidacaoNID) = GetAlunos(lAnos)
        Dim retorno As New List(Of ObjValidacaoNID)

        For Each nifee As String In Result.Select(Function(x) x.NIFEE).Distinct().ToList()
            ' NIFs shorter than 6 characters after trimming are skipped; Trim turns Nothing into
            ' an empty string, so missing NIFs are skipped too.
            If Trim(nifee).Length >= 6 Then
                ' Matching uses the untrimmed value, so only exactly equal strings are grouped,
                ' although the length test used the trimmed one.
                Dim temp = Result.Where(Function(x) x.NIFEE = nifee)
                If temp IsNot Nothing AndAlso temp.Count > 1 AndAlso temp.Select(Function(x) x.IdTipoEE).Distinct().ToList().Count > 1 Then
                    retorno.AddRange(temp)
                End If
            End If
        Next

        Return retorno
    End Function

    Public Shared Function ValidaCC(ndoc As String) As Boolean
        Dim uS As New InovarServices.GLOBAL_.UtilService()
        Return uS.VerificaCCValido(ndoc)
    End Function
    ''' <summary>
    ''' After trimming, the value must be 8 or 9 characters long and pass IsNumeric. Example:
    ''' "12345678" passes, while "1234567" and "1234567A" fail.
    ''' </summary>
    Public Shared Function ValidaBI(ndoc As String) As Boolean
        Dim val = Trim(ndoc)
        If val.Length < 8 OrElse val.Length > 9 OrElse val = "" OrElse Not IsNumeric(val) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Regular source: enrolments with ExportaAlunoMISI = 1 in the listed years, joined to the
    ''' student in the Ident database and left-joined to the guardian, so rows without a guardian
    ''' are still returned. The years are joined into the IN list.
    ''' </summary>
    Private Shared Function GetAlunos(lAnos As List(Of Integer)) As List(Of ObjValidacaoNID)
        Dim Result As New List(Of ObjValidacaoNID)
        Dim query As String = "select pk_identaluno, i.numeroprocesso, i.nome, outrodocident, ID_TipoDocIdent, FK_SituacaoDaMatricula, AnoLectivo, t.PK_Turma, EE.IdTipoDoc, EE.DocIdent, EE.Nome NomeEE, EE.Pk_EncarregadoEducacao IdEE," +
            " EE.NIF from M_Matricula m join M_Turma t on m.FK_Turma = PK_Turma join " + SQL.GetBdName([Shared].BdItem.Ident) + ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno left join " + SQL.GetBdName([Shared].BdItem.Ident) +
            ".dbo.D_EncarregadoEducacao EE on EE.PK_EncarregadoEducacao = m.FK_EncarregadoEducacao where AnoLectivo IN (" + String.Join(", ", lAnos) + ") and m.ExportaAlunoMISI = 1"

        Dim dt = SQL.Q([Shared].BdItem.Regular, query)
        For Each dr As DataRow In dt.Rows
            Dim SituacaoMatricula As Integer = dr.Try("FK_SituacaoDaMatricula", 0)
            ' Only enrolment situations 1, 3 and 4 are kept; this filter runs in code, not in the
            ' SQL.
            If {1, 3, 4}.Contains(SituacaoMatricula) Then
                Dim obj As New ObjValidacaoNID
                obj.IdAluno = dr.Try("pk_identaluno", 0)
                obj.Processo = dr.Try("numeroprocesso", 0)
                obj.NomeAluno = dr.Try("nome")
                obj.IDTipo = dr.Try("ID_TipoDocIdent", 0)
                obj.NID = dr.Try("outrodocident")
                obj.App = [Shared].AppItem.Regular
                obj.AnoLetivo = dr.Try("AnoLectivo", 0)
                obj.IdTurma = dr.Try("PK_Turma", 0)

                obj.IdEE = dr.Try("IdEE", 0)
                obj.IdTipoEE = dr.Try("IdTipoDoc", 0)
                obj.NIDEE = dr.Try("DocIdent")
                obj.NomeEE = dr.Try("NomeEE")
                obj.NIFEE = dr.Try("NIF")

                Result.Add(obj)
            End If
        Next

        ' The second source is read only when SharedVars.temProfissional is set. Its query is
        ' limited to the same years, and it uses different column names for the enrolment
        ' situation and the guardian document type.
        If SharedVars.temProfissional Then
            ' Uses distinct because the joins through enrolment lines and offers can repeat one
            ' enrolment. Unlike the regular query, this one reads the guardian table from the
            ' Profissional database itself and has no ExportaAlunoMISI filter.
            query = "select distinct pk_identaluno, i.numeroprocesso, i.nome, outrodocident, ID_TipoDocIdent, FK_SituacaoMatricula, AnoLectivo, t.PK_Turma, EE.TipoDocumentoIdentificacao, EE.DocIdent, EE.Nome NomeEE, Pk_EncarregadoEducacao IdEE, EE.NIF " +
            " from M_Matricula m " +
            " join M_LinhaMatricula lm on PK_Matricula = FK_Matricula " +
            " join M_OfertaTurno on FK_OfertaTurno = PK_OfertaTurno " +
            " join M_OfertaCurricular oc on FK_OfertaCurricular = PK_OfertaCurricular " +
            " join M_Turma t on oc.FK_Turma = PK_Turma join " + SQL.GetBdName([Shared].BdItem.Ident) + ".dbo.I_IdentAluno i on FK_Aluno = PK_IdentAluno " +
            " left join D_EncarregadoEducacao EE on EE.PK_EncarregadoEducacao = m.EncarregadoEducacao where AnoLectivo IN (" + String.Join(", ", lAnos) + ")"

            Dim dtProfissional = SQL.Q([Shared].BdItem.Profissional, query)
            For Each dr As DataRow In dtProfissional.Rows
                Dim SituacaoMatricula As Integer = dr.Try("FK_SituacaoMatricula", 0)
                If {1, 3, 4}.Contains(SituacaoMatricula) Then
                    Dim obj As New ObjValidacaoNID
                    obj.IdAluno = dr.Try("pk_identaluno", 0)
                    obj.Processo = dr.Try("numeroprocesso", 0)
                    obj.NomeAluno = dr.Try("nome")
                    obj.IDTipo = dr.Try("ID_TipoDocIdent", 0)
                    obj.NID = dr.Try("outrodocident")
                    obj.App = [Shared].AppItem.Profissional
                    obj.AnoLetivo = dr.Try("AnoLectivo", 0)
                    obj.IdTurma = dr.Try("PK_Turma", 0)

                    obj.IdEE = dr.Try("IdEE", 0)
                    obj.IdTipoEE = dr.Try("TipoDocumentoIdentificacao", 0)
                    obj.NIDEE = dr.Try("DocIdent")
                    obj.NomeEE = dr.Try("NomeEE")
                    obj.NIFEE = dr.Try("NIF")

                    Result.Add(obj)
                End If

            Next
        End If

        Return Result
    End Function

    Public Shared Sub UpdateDocIdent(idTipo As Integer, novoDocIdent As String, obj As ObjValidacaoNID, user As String, ip As String)
        ' Loads the student by IdAluno, replaces the document and its type, and saves through
        ' AlunoService. The audit user text is prefixed and cut to 50 characters by Left.
        Dim idA As New DALIDENT.IdentAluno(obj.IdAluno)
        idA.OutroDocIdent = novoDocIdent
        idA.Id_TipoDocIdent = idTipo
        Dim alunoService As New InovarServices.GLOBAL_.AlunoService()
        alunoService.GravaAlunoBasico(idA, , , Left("Val.IGEFE" + user, 50), ip, "3CB4096078B34C06A507D1BBF58B7D90")
    End Sub

    ''' <summary>
    ''' Writes the guardian through whichever branch matches obj.App: the Regular branch saves the
    ''' entity, and the Profissional branch runs a parameterised update and then reads Tipo. For any
    ''' other App value, Sucesso stays False and nothing more happens.
    ''' </summary>
    Public Shared Sub UpdateDocIdentEE(idTipo As Integer, novoDocIdent As String, obj As ObjValidacaoNID, idUtilizador As Integer, user As String, Ip As String, guid As String)
        Dim tipoFiliacao As Integer = 0
        Dim Sucesso As Boolean = False

        If obj.App = [Shared].AppItem.Regular Then
            Dim ee As New DALIDENT.EncarregadoEducacao(obj.IdEE)
            ee.IdTipoDoc = idTipo
            ee.DocIdent = novoDocIdent

            ee.Save(InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, Ip))
            tipoFiliacao = ee.Tipo
            Sucesso = True

        End If

        If obj.App = [Shared].AppItem.Profissional Then
            SQL.X([Shared].BdItem.Profissional, "update D_EncarregadoEducacao set TipoDocumentoIdentificacao = @IdTipoDoc, DocIdent = @DocIdent  where PK_EncarregadoEducacao = @IdEE",
                  SQL.Parameter("DocIdent", novoDocIdent), SQL.Parameter("IdTipoDoc", idTipo), SQL.Parameter("IdEE", obj.IdEE))
            tipoFiliacao = SQL.Q([Shared].BdItem.Profissional, "Select Tipo FROM D_EncarregadoEducacao where PK_EncarregadoEducacao = @IdEE", SQL.Parameter("IdEE", obj.IdEE)).FirstCell(Of Integer)(0)
            Sucesso = True
        End If

        If Sucesso Then
            If tipoFiliacao = 1 OrElse tipoFiliacao = 2 Then 'Pai ou Mae
                ' The student is found by process number rather than by IdAluno.
                Dim aluno As New DALIDENT.IdentAluno(DALIDENT.IdentAluno.Columns.NumeroProcesso, obj.Processo)
                ' A separately loaded copy by the same key, kept unchanged so the logs below can
                ' record the state before the update.
                Dim alunoAntes As New DALIDENT.IdentAluno(aluno.Pk_IdentAluno)

                ' IsNew means no student with that process number was found; in that case nothing
                ' is changed or logged.
                If Not aluno.IsNew Then
                    If tipoFiliacao = 1 Then 'Pai
                        aluno.IdTipoDocPai = idTipo
                        aluno.DocIdent_Pai = novoDocIdent
                    ElseIf tipoFiliacao = 2 Then
                        aluno.IdTipoDocMae = idTipo
                        aluno.DocIdent_Mae = novoDocIdent
                    End If

                    ' Both logs run before Save, so they are written even if the later save fails.
                    Dim lS As New EnsinoBasico.LogService(user, Ip)
                    lS.SetLog(guid, alunoAntes)

                    LogIdentificacao.Log(alunoAntes, aluno, , , , , idUtilizador, Ip)
                    aluno.Save(InovarServices.EnsinoBasico.UtilService.BuildBySubSonic(user, Ip))
                End If
            End If
        End If
    End Sub
End Class
