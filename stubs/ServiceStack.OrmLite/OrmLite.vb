' Stand-in for ServiceStack.OrmLite (the old API the library calls): a connection factory, an
' audited insert, a select built from a lambda and the typed list it reads. Tables are named as
' their model types; every statement runs through the SQL runner stand-in on the factory's database.
Imports System.Globalization
Imports System.Linq.Expressions
Imports System.Runtime.CompilerServices
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data
Imports Npgsql

Namespace ServiceStack.OrmLite

    Public Class OrmLiteConnectionFactory
        Private ReadOnly bd As BdItem

        Public Sub New(bd As BdItem)
            Me.bd = bd
        End Sub

        Public Function OpenDbConnection() As IDbConnection
            Return SQL.Open(bd)
        End Function
    End Class

    Public Module OrmLiteExtensions

        ''' <summary>Inserts the model's set values (not its Id), with who created it and when.</summary>
        <Extension>
        Public Sub Insert(Of T)(db As IDbConnection, obj As T, createdBy As String)
            Dim valores = GetType(T).GetProperties().Where(Function(p) p.Name <> "Id" AndAlso p.GetValue(obj) IsNot Nothing).
                ToDictionary(Function(p) p.Name, Function(p) If(TypeOf p.GetValue(obj) Is Boolean, CShort(If(CBool(p.GetValue(obj)), 1, 0)), p.GetValue(obj)))
            valores("CreatedBy") = createdBy
            valores("CreatedOn") = Now
            Dim nomes = valores.Keys.ToList()
            SQL.Command(CType(db, NpgsqlConnection), $"insert into {GetType(T).Name} ({String.Join(", ", nomes)}) values ({String.Join(", ", nomes.Select(Function(n, i) "@v" & i))})",
                        nomes.Select(Function(n, i) SQL.Parameter("v" & i, valores(n))).ToArray()).ExecuteNonQuery()
        End Sub

        <Extension>
        Public Function CreateExpression(Of T)(db As IDbConnection) As SqlExpressionVisitor(Of T)
            Return New SqlExpressionVisitor(Of T)
        End Function

        ''' <summary>The rows of a select, one T per row, columns matched to properties by name.</summary>
        <Extension>
        Public Function SqlList(Of T As New)(db As IDbConnection, sql As String) As List(Of T)
            Using rd = InovarMais.Core.SQL.Command(CType(db, NpgsqlConnection), sql, InovarMais.Core.SQL.EmptyParam).ExecuteReader()
                Dim dt As New DataTable
                dt.Load(rd)
                Return dt.ToTypedList(Of T)()
            End Using
        End Function

    End Module

    ''' <summary>A select of T's table; Where turns a lambda over T's properties into its condition.</summary>
    Public Class SqlExpressionVisitor(Of T)
        Private condicao As String = ""

        Public Function [Select]() As SqlExpressionVisitor(Of T)
            Return Me
        End Function

        Public Function Where(predicado As Expression(Of Func(Of T, Boolean))) As SqlExpressionVisitor(Of T)
            condicao = " WHERE " & Texto(predicado.Body)
            Return Me
        End Function

        Public Function ToSelectStatement() As String
            Return "SELECT * FROM " & GetType(T).Name & condicao
        End Function

        ''' <summary>
        ''' A property of T is its column; a comparison with Nothing is IS (NOT) NULL; any other part
        ''' (a captured local) is evaluated and written as a literal.
        ''' </summary>
        Private Function Texto(e As Expression) As String
            Dim b = TryCast(e, BinaryExpression)
            Select Case e.NodeType
                Case ExpressionType.AndAlso, ExpressionType.And
                    Return "(" & Texto(b.Left) & " AND " & Texto(b.Right) & ")"
                Case ExpressionType.OrElse, ExpressionType.Or
                    Return "(" & Texto(b.Left) & " OR " & Texto(b.Right) & ")"
                Case ExpressionType.Equal, ExpressionType.NotEqual
                    Dim direita = Texto(b.Right)
                    If direita = "NULL" Then Return Texto(b.Left) & If(e.NodeType = ExpressionType.Equal, " IS NULL", " IS NOT NULL")
                    Return Texto(b.Left) & If(e.NodeType = ExpressionType.Equal, " = ", " <> ") & direita
                Case ExpressionType.Convert
                    Return Texto(CType(e, UnaryExpression).Operand)
            End Select
            Dim m = TryCast(e, MemberExpression)
            If m IsNot Nothing AndAlso TypeOf m.Expression Is ParameterExpression Then Return m.Member.Name
            Dim valor = Expression.Lambda(e).Compile().DynamicInvoke()
            If valor Is Nothing Then Return "NULL"
            If TypeOf valor Is String Then Return "'" & CStr(valor).Replace("'", "''") & "'"
            Return Convert.ToString(valor, CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
