' Translates internal ids and flags into the short codes an export needs, and reads the current
' school year's schools, classes and school-year names from several databases. Most mapping
' functions return an empty string when nothing matches. The query functions take the school year
' and branch flags from SharedVars, so those fields must be set before they run. The three
' GetDicionarioDeAgrupacoes methods map each class id to the id and designation its code should
' use. BuildCodigoTurma reads such maps back through SharedVars.TurmasAgrupadasRegular and
' TurmasAgrupadasProfissional, and GetAnosEscolaresAsDictionary supplies the year records its
' regular path looks up.
Imports InovarDal
Imports InovarMais.Core
Imports InovarMais.Core.SQL
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions.Collections

Public Class SharedFunctions

    ''' <summary>
    ''' Rejects null or blank text, and anything not wrapped in matching {} or [] once trimmed, so
    ''' only object or array text reaches the deserializer. The result is True only when
    ''' ServiceStack.Text's FromJson into T finishes without throwing; the parsed value itself is
    ''' discarded.
    ''' </summary>
    Public Shared Function IsValidJson(Of T)(ByVal strInput As String) As Boolean
        If String.IsNullOrWhiteSpace(strInput) Then Return False
        strInput = strInput.Trim()
        If (strInput.StartsWith("{") AndAlso strInput.EndsWith("}")) OrElse
       (strInput.StartsWith("[") AndAlso strInput.EndsWith("]")) Then
            Try
                ServiceStack.Text.StringExtensions.FromJson(Of T)(strInput)
                Return True
            Catch jex As System.Exception
                'Exception in parsing json
                Return False
            End Try
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Maps an identity-type id to a code using the same table as GetTipoIdent, plus 1 → "BII".
    ''' Both 6 and 55 give "CCE", while 2 and any unlisted id give an empty string.
    ''' </summary>
    Public Shared Function GetTipoIdentEE(idTipo) As String
        Select Case idTipo
            Case 1
                Return "BII"
                Case 3
                    Return "PAS"
                Case 4
                    Return "AUT"
                Case 5
                    Return "CAC"
                Case 6, 55
                    Return "CCE"
                Case Else
                    Return ""
            End Select
    End Function

    ''' <summary>
    ''' Same mapping as GetTipoIdentEE except for id 1, which falls to the empty default here.
    ''' </summary>
    Public Shared Function GetTipoIdent(idTipo) As String
        Select Case idTipo
            Case 3
                Return "PAS"
            Case 4
                Return "AUT"
            Case 5
                Return "CAC"
            Case 6, 55
                Return "CCE"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' The professional flag wins regardless of the other arguments. A call with neither flag set
    ''' returns an empty string, and regular years not listed fall through to "REG". Example: idAno
    ''' 21 with regular True and profissional False gives "CEF2"; idAno 30 gives "REG".
    ''' </summary>
    Public Shared Function Get_tp_crs(idAno As Integer, regular As Boolean, profissional As Boolean) As String
        If profissional Then
            Return "CP"
        Else
            If regular Then
                If {18, 19, 20}.Contains(idAno) Then
                    Return "CEF1"
                ElseIf {21, 22}.Contains(idAno) Then
                    Return "CEF2"
                ElseIf idAno = 23 Then
                    Return "CEF3"
                ElseIf {42, 43}.Contains(idAno) Then
                    Return "CEF5"
                ElseIf idAno = 44 Then
                    Return "CEF6"
                ElseIf idAno = 47 Then
                    Return "CEF4"
                Else
                    'EFA ....
                    Return "REG"
                End If

            Else
                        Return ""
            End If
        End If
    End Function

    ''' <summary>
    ''' Kinship ids 1 to 11 map to fixed three-letter codes; zero, negative ids and anything above
    ''' 11 return an empty string.
    ''' </summary>
    Public Shared Function GetParentesco(idTipo As Integer) As String
        Select Case idTipo
            Case 1
                Return "PAI"
            Case 2
                Return "MAE"
            Case 3
                Return "AVO"
            Case 4
                Return "AVA"
            Case 5
                Return "TIO"
            Case 6
                Return "TIA"
            Case 7
                Return "IMO"
            Case 8
                Return "IMA"
            Case 9
                Return "PRP"
            Case 10
                Return "TUT"
            Case 11
                Return "OTR"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Flags are checked before the level id, in the order profissional, recorrente, efa, and the
    ''' first true one decides. Example: idNivel 15 with only efa True gives "EFA". With all flags
    ''' False, idNivel 15 gives "CEF" and idNivel 40 gives an empty string.
    ''' </summary>
    Public Shared Function GetMdl(idNivel As Integer, profissional As Boolean, recorrente As Boolean, efa As Boolean) As String
        If profissional Then
            Return "CP"
        Else
            If recorrente Then
                Return "ESR"
            Else
                If efa Then
                    Return "EFA"
                Else
                    If idNivel = 1 Then
                        Return "PER"
                    ElseIf idNivel = 5 Then
                        Return "RCH"
                    ElseIf {2, 3, 4}.Contains(idNivel) Then
                        Return "BRG"
                    ElseIf {14, 15, 16, 17, 23, 24, 25}.Contains(idNivel) Then
                        Return "CEF"
                    ElseIf {28, 29, 30, 31, 32}.Contains(idNivel) Then
                        Return "EBV"
                    ElseIf {33, 34, 35}.Contains(idNivel) Then
                        Return "ESV"
                    Else
                        Return ""
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Listed ids go through the explicit table, and every other id is shifted down by 4. Example:
    ''' 19 and 20 both give 6 from the table, while 14 gives 10 from the subtraction. The outer
    ''' Contains repeats the Select Case labels, so an id added only to the Contains list reaches
    ''' the subtraction, and one added only to the Select Case is never reached.
    ''' </summary>
    Public Shared Function RetificaAnoParaExportacao(idAno As Integer) As Integer


        If {18, 19, 20, 21, 22, 23, 42, 43, 44, 47}.Contains(idAno) Then

            Select Case idAno
                Case 18 : Return 5
                Case 19 : Return 6
                Case 20 : Return 6
                Case 21 : Return 8
                Case 22 : Return 9
                Case 23 : Return 9
                Case 42 : Return 11
                Case 43 : Return 12
                Case 44 : Return 12
                Case 47 : Return 9
            End Select
        End If
        Return idAno - 4
    End Function

    ''' <summary>
    ''' Maps a level id to a short code, and several ids share a code: 3, 14, 15, 28 and 30 all give
    ''' "B2". Unlisted ids give an empty string.
    ''' </summary>
    Public Shared Function GetCCL(idNivel As Integer) As String
        Select Case idNivel
            Case 1 : Return "P"
            Case 2 : Return "B1"
            Case 3 : Return "B2"
            Case 4 : Return "B3"
            Case 5 : Return "S"
            Case 14, 15 : Return "B2"
            Case 16, 17 : Return "B3"
            Case 23, 24, 25 : Return "S"
            Case 28, 30 : Return "B2"
            Case 29, 31, 32 : Return "B3"
            Case 33, 34, 35 : Return "S"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Applies the same rules and precedence as GetMdl; a change to one of the two mappings is not
    ''' reflected in the other.
    ''' </summary>
    Public Shared Function GetMod(idNivel As Integer, profissional As Boolean, recorrente As Boolean, efa As Boolean) As String
        If profissional Then
            Return "CP"
        Else
            If recorrente Then
                Return "ESR"
            Else
                If efa Then
                    Return "EFA"
                Else
                    If idNivel = 1 Then
                        Return "PER"
                    ElseIf idNivel = 5 Then
                        Return "RCH"
                    ElseIf {2, 3, 4}.Contains(idNivel) Then
                        Return "BRG"
                    ElseIf {14, 15, 16, 17, 23, 24, 25}.Contains(idNivel) Then
                        Return "CEF"
                    ElseIf {28, 29, 30, 31, 32}.Contains(idNivel) Then
                        Return "EBV"
                    ElseIf {33, 34, 35}.Contains(idNivel) Then
                        Return "ESV"
                    Else
                        Return ""
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the abbreviated class-year name for the id from the Ident database, with "" as the
    ''' FirstCell fallback. Replace is case-sensitive, so it removes every lowercase "ano"
    ''' occurrence and leaves any surrounding spaces in place.
    ''' </summary>
    Public Shared Function GetNomeAno(idAno As Integer) As String
        Return Q(BdItem.Ident, "select " & DALIDENT.NomeAnoEscolar.Columns.NomeAbreviadoParaTurma & " from " & DALIDENT.Tables.NomeAnoEscolar & " where " & DALIDENT.NomeAnoEscolar.Columns.Pk_NomeAnoEscolar & " = @idAno", Parameter("idAno", idAno)).FirstCell("").Replace("ano", "")
    End Function

    ''' <summary>
    ''' Collects school codes for SharedVars.AnoLetivo in two steps. First it reads regular classes
    ''' whose matrix rows in D_DisciplinaTurmaMISI have ExportarParaMISI = 1, joined to the school
    ''' grouping table in the Ident database. Then, only when SharedVars.temProfissional is set, it
    ''' adds every professional class of that year, with no export flag filter.
    ''' </summary>
    Public Shared Function GetEscolasAExportar() As List(Of Integer)
        Dim ret As New List(Of Integer)
        Dim sqlQuery As String = "select DISTINCT e." & DALIDENT.EscolasAgrupamento.Columns.CodigoEscolaMISI & " from " & DALENSINOBASICO.Tables.Turma & " t " &
                            "join " & DALENSINOBASICO.Tables.OfertaCurricular & " on " & DALENSINOBASICO.Turma.Columns.Pk_Turma & " = " & DALENSINOBASICO.OfertaCurricular.Columns.Fk_Turma & " " &
                            "join " & DALENSINOBASICO.Tables.MatrizCurricular & " on " & DALENSINOBASICO.OfertaCurricular.Columns.Fk_MatrizCurricular & " = " & DALENSINOBASICO.MatrizCurricular.Columns.Pk_MatrizCurricular & " " &
                            "join " & SQL.GetBdName(BdItem.Ident) & ".dbo." & DALIDENT.Tables.EscolasAgrupamento & " e on t." & DALENSINOBASICO.Turma.Columns.Fk_Escola & " = " & DALIDENT.EscolasAgrupamento.Columns.Pk_EscolaAgrupamento & " " &
                            "join D_DisciplinaTurmaMISI dtmisi on PK_MatrizCurricular = dtmisi.FK_MatrizCurricular and PK_Turma = dtmisi.FK_Turma where " & DALENSINOBASICO.Turma.Columns.AnoLectivo & " = @AnoLetivo and dtmisi.ExportarParaMISI = 1"

        For Each r As DataRow In Q(BdItem.Regular, sqlQuery, Parameter(Of Integer)("AnoLetivo", SharedVars.AnoLetivo)).Rows
            ' 0 is passed as the Try fallback, so a row without a usable code contributes 0 to the
            ' list.
            ret.Add(r.Try(DALIDENT.EscolasAgrupamento.Columns.CodigoEscolaMISI, 0))
        Next

        If SharedVars.temProfissional Then
            sqlQuery = "select DISTINCT e.CodigoEscolaMISI from M_Turma t " & _
                          "join M_OfertaCurricular on PK_Turma = FK_Turma " & _
                          "join C_DistribuicaoCurricular on FK_DistribuicaoCurricular = PK_DistribuicaoCurricular " & _
                          "join C_MatrizCurricular on fk_matrizcurricular = PK_MatrizCurricular " & _
                          "join " & SQL.GetBdName(BdItem.Ident) & ".dbo.D_EscolasAgrupamento e on FK_EscolaAgrupamento = PK_EscolaAgrupamento " & _
                    "where AnoLectivo = @AnoLetivo"
            For Each r As DataRow In Q(BdItem.Profissional, sqlQuery, Parameter(Of Integer)("AnoLetivo", SharedVars.AnoLetivo)).Rows
                ret.Add(r.Try("CodigoEscolaMISI", 0))
            Next
        End If
        ' Distinct drops codes that appear in both databases or in several rows.
        Return ret.Distinct.ToList
    End Function

    ''' <summary>
    ''' A blank type gives "FG". Otherwise the lower-cased type gives "FG" when it contains "geral"
    ''' or "comum" or equals "leartistica", and "FE" for anything else. Example: "Formação Geral"
    ''' gives "FG", "Especifica" gives "FE".
    ''' </summary>
    Public Shared Function GetFormacaoSecundario(TipoDisciplinaSecundario As String, codDisciplinaMISI As Integer) As String
        Dim s As String = TipoDisciplinaSecundario
        If codDisciplinaMISI = 22309 AndAlso String.IsNullOrWhiteSpace(s) Then
            s = "geral"
        End If

        If String.IsNullOrWhiteSpace(s) Then
            Return "FG"
        Else
            If s.ToLower().Contains("geral") OrElse s.ToLower() = "leartistica" OrElse s.ToLower.Contains("comum") Then
                Return "FG"
            Else
                Return "FE"
            End If
        End If
    End Function

    ''' <summary>
    ''' An instance method, unlike the Shared helpers around it. It first maps every regular class
    ''' of SharedVars.AnoLetivo to its own id and Designacao. It then overwrites the entry of each
    ''' class listed in TurmaAgrupadaParaMISI with Regular non-zero, pointing it at the principal
    ''' class id and that class's Designacao. Example: if class 120 is grouped under class 100 named
    ''' "A", entry 120 becomes (100, "A").
    ''' </summary>
    Public Function GetDicionarioDeAgrupacoesRegular() As Dictionary(Of Integer, Tuple(Of Integer, String))
        Dim dict As New Dictionary(Of Integer, Tuple(Of Integer, String))
        Dim dt As DataTable = DALENSINOBASICO.DB.Select(DALENSINOBASICO.Turma.Columns.Pk_Turma, DALENSINOBASICO.Turma.Columns.Designacao) _
            .From(DALENSINOBASICO.Turma.Schema) _
            .Where(DALENSINOBASICO.Turma.Columns.AnoLectivo).IsEqualTo(SharedVars.AnoLetivo) _
            .ExecuteDataSet().Tables(0)
        Dim idsTurmasRegular As List(Of Integer) = dt.Distinct(DALENSINOBASICO.Turma.Columns.Pk_Turma)
        Dim turmasAgrupadasRegular As List(Of DALENSINOBASICO.TurmaAgrupadaParaMISI) = DALENSINOBASICO.DB.Select.From(DALENSINOBASICO.TurmaAgrupadaParaMISI.Schema) _
            .Where(DALENSINOBASICO.TurmaAgrupadaParaMISI.Columns.Fk_TurmaAgrupada).In(idsTurmasRegular) _
            .And(DALENSINOBASICO.TurmaAgrupadaParaMISI.Columns.Regular).IsNotEqualTo(0) _
            .ExecuteAsCollection(Of DALENSINOBASICO.TurmaAgrupadaParaMISICollection)() _
            .GetList
        'todas turmas regulares
        For Each r As DataRow In dt.Rows
            Dim idTurma As Integer = r.Try(DALENSINOBASICO.Turma.Columns.Pk_Turma, 0)
            Dim Designacao As String = r.Try(DALENSINOBASICO.Turma.Columns.Designacao)
            dict(idTurma) = New Tuple(Of Integer, String)(idTurma, Designacao)
        Next
        'agrupamentos das turmas regulares
        For Each t As DALENSINOBASICO.TurmaAgrupadaParaMISI In turmasAgrupadasRegular
            ' Runs one query per grouping row. This loop must come after the first one so that the
            ' grouping overwrites the identity entry, and an unknown principal class gets the
            ' empty FirstCell fallback.
            Dim designacao As String = DALENSINOBASICO.DB.Select(DALENSINOBASICO.Turma.Columns.Designacao).From(DALENSINOBASICO.Turma.Schema) _
                .Where(DALENSINOBASICO.Turma.Columns.Pk_Turma).IsEqualTo(t.Fk_TurmaPrincipal) _
                .ExecuteDataSet().Tables(0).FirstCell("")
            dict(t.Fk_TurmaAgrupada) = New Tuple(Of Integer, String)(t.Fk_TurmaPrincipal, designacao)
        Next
        Return dict
    End Function
    ''' <summary>
    ''' Uses the same two-pass build as the regular version, but the classes come from the
    ''' professional database. The grouping rows are still read through DALENSINOBASICO, filtered on
    ''' Profissional non-zero.
    ''' </summary>
    Public Function GetDicionarioDeAgrupacoesProfissional() As Dictionary(Of Integer, Tuple(Of Integer, String))
        Dim dict As New Dictionary(Of Integer, Tuple(Of Integer, String))
        Dim dt As DataTable = SQL.Q(BdItem.Profissional, "select PK_Turma, Designacao from m_turma where anolectivo = @AnoLetivo", SQL.Parameter(Of Integer)("AnoLetivo", SharedVars.AnoLetivo))
        Dim idsTurmas As List(Of Integer) = dt.Distinct("PK_Turma")
        Dim turmasAgrupadas As List(Of DALENSINOBASICO.TurmaAgrupadaParaMISI) = DALENSINOBASICO.DB.Select.From(DALENSINOBASICO.TurmaAgrupadaParaMISI.Schema) _
            .Where(DALENSINOBASICO.TurmaAgrupadaParaMISI.Columns.Fk_TurmaAgrupada).In(idsTurmas) _
            .And(DALENSINOBASICO.TurmaAgrupadaParaMISI.Columns.Profissional).IsNotEqualTo(0) _
            .ExecuteAsCollection(Of DALENSINOBASICO.TurmaAgrupadaParaMISICollection)() _
            .GetList
        'todas turmas
        For Each r As DataRow In dt.Rows
            Dim idTurma As Integer = r.Try("PK_Turma", 0)
            Dim Designacao As String = r.Try("Designacao")
            dict(idTurma) = New Tuple(Of Integer, String)(idTurma, Designacao)
        Next
        'agrupamentos das turmas
        For Each t As DALENSINOBASICO.TurmaAgrupadaParaMISI In turmasAgrupadas
            Dim designacao As String = Q(BdItem.Profissional, "select Designacao from m_turma where pk_turma = @TurmaPrincipalId", Parameter("TurmaPrincipalId", t.Fk_TurmaPrincipal)).FirstCell("")
            dict(t.Fk_TurmaAgrupada) = New Tuple(Of Integer, String)(t.Fk_TurmaPrincipal, designacao)
        Next
        Return dict
    End Function
    ''' <summary>
    ''' Uses the same two-pass build against the recorrente database, filtering grouping rows on
    ''' Recorrente non-zero.
    ''' </summary>
    Public Function GetDicionarioDeAgrupacoesRecorrente() As Dictionary(Of Integer, Tuple(Of Integer, String))
        Dim dict As New Dictionary(Of Integer, Tuple(Of Integer, String))
        Dim dt As DataTable = SQL.Q(BdItem.Recorrente, "select PK_Turma, Designacao from m_turma where anolectivo = @AnoLetivo", SQL.Parameter(Of Integer)("AnoLetivo", SharedVars.AnoLetivo))
        Dim idsTurmas As List(Of Integer) = dt.Distinct("PK_Turma")
        Dim turmasAgrupadas As List(Of DALENSINOBASICO.TurmaAgrupadaParaMISI) = DALENSINOBASICO.DB.Select.From(DALENSINOBASICO.TurmaAgrupadaParaMISI.Schema) _
            .Where(DALENSINOBASICO.TurmaAgrupadaParaMISI.Columns.Fk_TurmaAgrupada).In(idsTurmas) _
            .And(DALENSINOBASICO.TurmaAgrupadaParaMISI.Columns.Recorrente).IsNotEqualTo(0) _
            .ExecuteAsCollection(Of DALENSINOBASICO.TurmaAgrupadaParaMISICollection)() _
            .GetList
        'todas turmas
        For Each r As DataRow In dt.Rows
            Dim idTurma As Integer = r.Try("PK_Turma", 0)
            Dim Designacao As String = r.Try("Designacao")
            dict(idTurma) = New Tuple(Of Integer, String)(idTurma, Designacao)
        Next
        'agrupamentos das turmas
        For Each t As DALENSINOBASICO.TurmaAgrupadaParaMISI In turmasAgrupadas
            Dim designacao As String = Q(BdItem.Recorrente, "select Designacao from m_turma where pk_turma = @TurmaPrincipal", Parameter("TurmaPrincipal", t.Fk_TurmaPrincipal)).FirstCell("")
            dict(t.Fk_TurmaAgrupada) = New Tuple(Of Integer, String)(t.Fk_TurmaPrincipal, designacao)
        Next
        Return dict
    End Function

    ''' <summary>
    ''' Loads every NomeAnoEscolar row and keys it by primary key, giving the shape held in
    ''' SharedVars.AnosEscolares, which the regular path of BuildCodigoTurma looks up.
    ''' </summary>
    Public Shared Function GetAnosEscolaresAsDictionary() As Dictionary(Of Int32, DALIDENT.NomeAnoEscolar)
        Dim collNAE As New DALIDENT.NomeAnoEscolarCollection()
        collNAE.Load()
        Return collNAE.ToDictionary(Function(x) x.Pk_NomeAnoEscolar)
    End Function


    ''' <summary>
    ''' AppItem.Profissional takes the professional path and any other value the regular one. The
    ''' professional year is idAno - 4 only for ids 14, 15 and 16 (10, 11, 12) and is empty
    ''' otherwise. An unknown regular id uses the Designacao of a new empty NomeAnoEscolar.
    ''' </summary>
    Public Shared Function BuildCodigoTurma(app As Integer, idTurma As Integer, idAno As Integer) As String
        If app = AppItem.Profissional Then
            Dim ano As String = If(idAno.IsIn(14, 15, 16), (idAno - 4).ToString(), "")
            Return BuildCodigoTurma(True, idTurma, ano, SharedVars.TurmasAgrupadasProfissional)
        Else
            Dim ano As String = SharedVars.AnosEscolares.Try(idAno, New DALIDENT.NomeAnoEscolar).Designacao
            Return BuildCodigoTurma(False, idTurma, ano, SharedVars.TurmasAgrupadasRegular)
        End If
    End Function


    ''' <summary>
    ''' The dictionary indexer throws KeyNotFoundException when idTurma has no entry, so the map
    ''' passed in must already hold the class. The code is the prefix, then Item1, a hyphen, the
    ''' year text and Item2, so grouped classes share their principal's code. Example: a regular
    ''' class with entry 120 → (100, "A") and ano "7" gives "REG_100-7A".
    ''' </summary>
    Public Shared Function BuildCodigoTurma(profissional As Boolean, idTurma As Integer, ano As String, turmasAgrupadas As Dictionary(Of Integer, Tuple(Of Integer, String))) As String
        Dim e As Tuple(Of Integer, String) = turmasAgrupadas(idTurma)
        If Not profissional Then
            Return SharedVars.regularPrefixTurma & e.Item1 & "-" & ano & e.Item2
        Else
            Return SharedVars.profissionalPrefixTurma & e.Item1 & "-" & ano & e.Item2
        End If
    End Function

End Class
