Imports Npgsql
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Puts the tests' own rows into the database stand-in, with parameters.</summary>
Public Module Db

    Private ReadOnly Property Connection As String
        Get
            ' The EXPORTACAO_DB variable, when set, replaces the local PostgreSQL connection
            ' string.
            Return If(Environment.GetEnvironmentVariable("EXPORTACAO_DB"), "Host=127.0.0.1;Port=55432;Username=postgres;Database=exportacao")
        End Get
    End Property

    ''' <summary>Empties every table of the five schemas.</summary>
    Public Sub Reset()
        ' Reads tables from pg_tables at run time, so every table in the five schemas is truncated
        ' without naming them.
        Run("do $$ declare r record; begin for r in select schemaname, tablename from pg_tables " &
            "where schemaname in ('regular', 'profissional', 'recorrente', 'ident', 'misi') loop " &
            "execute format('truncate %I.%I', r.schemaname, r.tablename); end loop; end $$")
    End Sub

    ''' <summary>Inserts one row: Row("regular.M_Turma", "PK_Turma, Designacao", 1, "A").</summary>
    Public Sub Row(table As String, columns As String, ParamArray values() As Object)
        ' Placeholders @p0, @p1, … follow the order of values, so columns must list exactly as
        ' many names.
        Dim names = Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i)
        Run($"insert into {table} ({columns}) values ({String.Join(", ", names)})", values)
    End Sub

    Public Sub Run(sql As String, ParamArray values() As Object)
        ' Each statement opens its own connection and commits on its own.
        Using cn As New NpgsqlConnection(Connection)
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                For i = 0 To values.Length - 1
                    ' Nothing becomes DBNull, so the column is stored as NULL.
                    cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module
