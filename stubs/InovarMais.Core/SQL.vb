' Stand-in for InovarMais.Core.SQL, the system's SQL runner. It runs the library's T-SQL on the
' PostgreSQL stand-in (one schema per SQL Server database, see README), after adapting the syntax
' PostgreSQL cannot take. The setting EXPORTACAO_DB (an Npgsql connection string) points it at the
' database; its default is the one stubs/db/start.sh creates.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports InovarMais.Core.[Shared]
Imports Npgsql
Imports NpgsqlTypes

Namespace InovarMais.Core

    Public NotInheritable Class SQL

        Public Shared ReadOnly EmptyParam As DbParameter() = {}

        Private Shared ReadOnly Property ConnectionString As String
            Get
                Return If(Environment.GetEnvironmentVariable("EXPORTACAO_DB"), "Host=127.0.0.1;Port=55432;Username=postgres;Database=exportacao")
            End Get
        End Property

        ''' <summary>The name spliced before ".dbo.": the schema of the database's role.</summary>
        Public Shared Function GetBdName(bd As BdItem) As String
            Select Case CInt(bd)
                Case 1 : Return "profissional"
                Case 2 : Return "regular"
                Case 9 : Return "ident"
                Case 10 : Return "misi"
                Case 14 : Return "recorrente"
            End Select
            Throw New ArgumentException("No database for BdItem " & CInt(bd))
        End Function

        Public Shared Function Parameter(Of T)(name As String, value As T) As DbParameter
            Return New NpgsqlParameter(name, If(CObj(value), DBNull.Value))
        End Function

        Public Shared Function Q(bd As BdItem, sql As String, ParamArray p() As DbParameter) As DataTable
            Using cn = Open(bd), cmd = Command(cn, sql, p), rd = cmd.ExecuteReader()
                ' Columns keep the select list's names (a repeated name gets a number, as in
                ' ADO.NET); dates come back as Date, as SQL Server's did.
                Dim dt As New DataTable
                For i = 0 To rd.FieldCount - 1
                    Dim name = rd.GetName(i), unique = name, k = 0
                    While dt.Columns.Contains(unique)
                        k += 1
                        unique = name & k
                    End While
                    Dim type = rd.GetFieldType(i)
                    dt.Columns.Add(unique, If(type Is GetType(DateOnly), GetType(Date), type))
                Next
                While rd.Read()
                    Dim values(rd.FieldCount - 1) As Object
                    rd.GetValues(values)
                    dt.Rows.Add(values.Select(Function(v) If(TypeOf v Is DateOnly, CType(v, DateOnly).ToDateTime(TimeOnly.MinValue), v)).ToArray())
                End While
                Return dt
            End Using
        End Function

        Public Shared Function X(bd As BdItem, sql As String, ParamArray p() As DbParameter) As Integer
            Using cn = Open(bd), cmd = Command(cn, sql, p)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' The one place where T-SQL is adapted: db.dbo.table becomes schema.table, top(n) becomes
        ''' limit n, [name] becomes "name", COLLATE database_default is dropped and cast(x as int)
        ''' gives 0 for a blank x, as SQL Server's did.
        ''' </summary>
        Private Shared Function Adapt(sql As String) As String
            sql = Regex.Replace(sql, "(\w+)\.dbo\.", "$1.", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\s+COLLATE\s+database_default\b", "", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\[(\w+)\]", """$1""")
            sql = Regex.Replace(sql, "\bcast\(\s*([\w.]+)\s+as\s+int\s*\)", "cast(case when trim($1::text) = '' then '0' else $1::text end as int)", RegexOptions.IgnoreCase)
            Dim top = Regex.Match(sql, "\btop\s*(\(\s*(\d+)\s*\)|(\d+))", RegexOptions.IgnoreCase)
            If top.Success Then
                sql = sql.Remove(top.Index, top.Length) & " limit " & top.Groups(2).Value & top.Groups(3).Value
            End If
            Return sql
        End Function

        Friend Shared Function Open(bd As BdItem) As NpgsqlConnection
            Dim b As New NpgsqlConnectionStringBuilder(ConnectionString) With {.SearchPath = GetBdName(bd) & ",public"}
            Dim cn As New NpgsqlConnection(b.ConnectionString)
            cn.Open()
            Return cn
        End Function

        Friend Shared Function Command(cn As NpgsqlConnection, sql As String, p() As DbParameter) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(Adapt(sql), cn)
            For Each par In If(p, EmptyParam)
                Dim np As New NpgsqlParameter(par.ParameterName.TrimStart("@"c), If(par.Value, DBNull.Value))
                ' Text is sent untyped, so the server converts it as SQL Server did.
                If TypeOf par.Value Is String Then np.NpgsqlDbType = NpgsqlDbType.Unknown
                cmd.Parameters.Add(np)
            Next
            Return cmd
        End Function

        ''' <summary>Runs a statement given its first parameter apart from the others.</summary>
        Public Shared Function X(bd As BdItem, sql As String, p1 As DbParameter, outros() As DbParameter) As Integer
            Return X(bd, sql, {p1}.Concat(outros).ToArray())
        End Function

    End Class

End Namespace
