' Stand-in for the lookups of InovarServices.EnsinoBasico.UtilService: records of several tables
' by id, read in one query each.
Imports InovarMais.Core.Extensions.Data
Imports SubSonic

Namespace InovarServices.EnsinoBasico

    Partial Public Class UtilService

        Public Shared Function HashCodigoPostal(ids As List(Of Int32)) As Dictionary(Of Int32, InovarDal.DALMISI.T_Codigos_Postai)
            Return Hash(Of InovarDal.DALMISI.T_Codigos_Postai)(InovarDal.DALMISI.T_Codigos_Postai.Schema, InovarDal.DALMISI.T_Codigos_Postai.Columns.Id, ids)
        End Function

        Public Shared Function HashNomeAnoEscolar(ids As List(Of Integer)) As Dictionary(Of Integer, InovarDal.DALIDENT.NomeAnoEscolar)
            Return Hash(Of InovarDal.DALIDENT.NomeAnoEscolar)(InovarDal.DALIDENT.NomeAnoEscolar.Schema, InovarDal.DALIDENT.NomeAnoEscolar.Columns.Pk_NomeAnoEscolar, ids)
        End Function

        Public Shared Function HashEncEdc(ids As List(Of Integer)) As Dictionary(Of Integer, InovarDal.DALIDENT.EncarregadoEducacao)
            Return Hash(Of InovarDal.DALIDENT.EncarregadoEducacao)(InovarDal.DALIDENT.EncarregadoEducacao.Schema, InovarDal.DALIDENT.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao, ids)
        End Function

        Public Shared Function HashEncEdcProfissional(ids As List(Of Integer)) As Dictionary(Of Integer, InovarProfissionalDAL.DAL.EncarregadoEducacao)
            Return Hash(Of InovarProfissionalDAL.DAL.EncarregadoEducacao)(InovarProfissionalDAL.DAL.EncarregadoEducacao.Schema, InovarProfissionalDAL.DAL.EncarregadoEducacao.Columns.Pk_EncarregadoEducacao, ids)
        End Function

        Public Shared Function HashEscolaAgrupamento(ids As List(Of Integer)) As Dictionary(Of Integer, InovarDal.DALIDENT.EscolasAgrupamento)
            Return Hash(Of InovarDal.DALIDENT.EscolasAgrupamento)(InovarDal.DALIDENT.EscolasAgrupamento.Schema, InovarDal.DALIDENT.EscolasAgrupamento.Columns.Pk_EscolaAgrupamento, ids)
        End Function

        ''' <summary>
        ''' The records of the ids, by id. Id 0 (a NULL reference) and ids with no row get an empty
        ''' record, as a record loaded by a missing key is: callers index by the id they hold.
        ''' </summary>
        Private Shared Function Hash(Of T As New)(schema As TableSchema.Table, pk As String, ids As List(Of Integer)) As Dictionary(Of Integer, T)
            Dim dt = New [Select]().From(schema).Where(pk).In(ids).ExecuteDataSet().Tables(0)
            Dim result = dt.Rows.Cast(Of DataRow)().Select(Function(r) r.Try(pk, 0)).Zip(dt.ToTypedList(Of T)()).ToDictionary(Function(x) x.First, Function(x) x.Second)
            For Each id In ids.Append(0).Where(Function(i) Not result.ContainsKey(i))
                result(id) = New T
            Next
            Return result
        End Function

    End Class

End Namespace
