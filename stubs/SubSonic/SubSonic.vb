' Stand-in for SubSonic 2, the query builder and active-record base of the system's generated DAL.
' The chains build plain SQL that runs through the SQL runner stand-in on the table's database.
Imports System.Data.Common
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data

Namespace SubSonic

    Public Class TableSchema

        Public Class Table
            Public ReadOnly Property Name As String
            Public ReadOnly Property Bd As BdItem

            Public Sub New(name As String, bd As BdItem)
                Me.Name = name
                Me.Bd = bd
            End Sub
        End Class

        ''' <summary>A column of a table; QualifiedName is "table.column".</summary>
        Public Class TableColumn
            Public ReadOnly Property Table As Table
            Public ReadOnly Property ColumnName As String

            Public Sub New(table As Table, columnName As String)
                Me.Table = table
                Me.ColumnName = columnName
            End Sub

            Public ReadOnly Property QualifiedName As String
                Get
                    Return Table.Name & "." & ColumnName
                End Get
            End Property
        End Class

    End Class

    Public Class SqlQuery
        Private ReadOnly columns As String()
        Private table As TableSchema.Table
        Private ReadOnly joins As New List(Of String)
        Private ReadOnly conditions As New List(Of String)
        Private ReadOnly parameters As New List(Of DbParameter)
        Private ordem As String = ""

        Public Sub New(ParamArray columns() As String)
            Me.columns = columns
        End Sub

        Public Function From(table As TableSchema.Table) As SqlQuery
            Me.table = table
            Return Me
        End Function

        ''' <summary>Joins fromColumn's table on toColumn = fromColumn.</summary>
        Public Function InnerJoin(fromColumn As TableSchema.TableColumn, toColumn As TableSchema.TableColumn) As SqlQuery
            joins.Add(" INNER JOIN " & fromColumn.Table.Name & " ON " & toColumn.QualifiedName & " = " & fromColumn.QualifiedName)
            Return Me
        End Function

        Public Function Where(column As String) As Constraint
            Return New Constraint(Me, column)
        End Function

        Public Function [And](column As String) As Constraint
            Return New Constraint(Me, column)
        End Function

        ''' <summary>Adds a parameter for value and returns its placeholder.</summary>
        Protected Function AddParameter(value As Object) As String
            Dim name = "p" & parameters.Count
            parameters.Add(SQL.Parameter(name, value))
            Return "@" & name
        End Function

        Friend Function AddCondition(column As String, op As String, value As Object) As SqlQuery
            conditions.Add(column & " " & op & " " & AddParameter(value))
            Return Me
        End Function

        Friend Function AddIn(column As String, values As IEnumerable) As SqlQuery
            Dim names = values.Cast(Of Object)().Select(Function(v) AddParameter(v)).ToList()
            conditions.Add(If(names.Count = 0, "1 = 0", column & " IN (" & String.Join(", ", names) & ")"))
            Return Me
        End Function

        Public Overridable Function BuildSqlStatement() As String
            Return "SELECT " & If(columns.Length = 0, "*", String.Join(", ", columns)) & " FROM " & table.Name & Clauses()
        End Function

        ''' <summary>What follows the table: the joins, the conditions and the order.</summary>
        Protected Function Clauses() As String
            Return String.Concat(joins) & If(conditions.Count = 0, "", " WHERE " & String.Join(" AND ", conditions)) & ordem
        End Function

        Public Function ExecuteDataSet() As DataSet
            Dim ds As New DataSet
            ds.Tables.Add(SQL.Q(table.Bd, BuildSqlStatement(), parameters.ToArray()))
            Return ds
        End Function

        Public Function ExecuteAsCollection(Of TList As New)() As TList
            Dim list As New TList
            CType(CObj(list), IRecordList).Fill(ExecuteDataSet().Tables(0))
            Return list
        End Function

        Public Function OrderDesc(ParamArray columns() As String) As SqlQuery
            ' Each call replaces any earlier ORDER BY in this stub, whereas SubSonic 2's OrderDesc
            ' adds its columns to the query's existing order list.
            ordem = " ORDER BY " & String.Join(", ", columns.Select(Function(c) c & " DESC"))
            Return Me
        End Function

        ''' <summary>The first column of the first row; Nothing when there is none or it is NULL.</summary>
        Public Function ExecuteScalar(Of T)() As T
            Return ExecuteDataSet().Tables(0).FirstCell(Of T)(Nothing)
        End Function

        ''' <summary>Runs the statement (an update); the number of rows it changed.</summary>
        Public Function Execute() As Integer
            Return SQL.X(table.Bd, BuildSqlStatement(), parameters.ToArray())
        End Function

        ''' <summary>One T per row, columns matched to properties by name as in ToTypedList.</summary>
        Public Function ExecuteTypedList(Of T As New)() As List(Of T)
            Return ExecuteDataSet().Tables(0).ToTypedList(Of T)()
        End Function
    End Class

    Public Class [Select]
        Inherits SqlQuery

        Public Sub New(ParamArray columns() As String)
            MyBase.New(columns)
        End Sub
    End Class

    Public Class Constraint
        Private ReadOnly query As SqlQuery
        Private ReadOnly column As String

        Friend Sub New(query As SqlQuery, column As String)
            Me.query = query
            Me.column = column
        End Sub

        Public Function IsEqualTo(value As Object) As SqlQuery
            Return query.AddCondition(column, "=", value)
        End Function

        Public Function IsNotEqualTo(value As Object) As SqlQuery
            Return query.AddCondition(column, "<>", value)
        End Function

        Public Function [In](values As IEnumerable) As SqlQuery
            Return query.AddIn(column, values)
        End Function
    End Class

    ''' <summary>An update of a table: Set(column).EqualTo(value) for each column, then Where.</summary>
    Public Class Update
        Inherits SqlQuery
        Private ReadOnly schema As TableSchema.Table
        Private ReadOnly sets As New List(Of String)

        Public Sub New(schema As TableSchema.Table)
            Me.schema = schema
            From(schema)
        End Sub

        Public Function [Set](column As String) As Setting
            Return New Setting(Me, column)
        End Function

        Friend Function AddSet(column As String, value As Object) As Update
            sets.Add(column & " = " & AddParameter(value))
            Return Me
        End Function

        Public Overrides Function BuildSqlStatement() As String
            Return "UPDATE " & schema.Name & " SET " & String.Join(", ", sets) & Clauses()
        End Function
    End Class

    Public Class Setting
        Private ReadOnly consulta As Update
        Private ReadOnly column As String

        Friend Sub New(update As Update, column As String)
            consulta = update
            Me.column = column
        End Sub

        Public Function EqualTo(value As Object) As Update
            Return consulta.AddSet(column, value)
        End Function
    End Class

    ''' <summary>How a collection's Where compares its column; the library uses In only.</summary>
    Public Enum Comparison
        [In]
    End Enum

    Friend Interface IRecordList
        Sub Fill(dt As DataTable)
    End Interface

    ''' <summary>A loaded list of table rows, as the generated collection classes are.</summary>
    Public MustInherit Class ActiveList(Of T As New, TList As ActiveList(Of T, TList))
        Inherits List(Of T)
        Implements IRecordList

        Private ReadOnly query As SqlQuery

        Protected Sub New(schema As TableSchema.Table)
            query = New [Select]().From(schema)
        End Sub

        ''' <summary>Limits the rows Load reads to those whose column is in values (Comparison.In).</summary>
        Public Function Where(column As String, comparison As Comparison, values As Object) As TList
            ' The comparison argument is ignored, and every call adds an IN condition on the
            ' column. SubSonic 2's collections apply whichever Comparison they are given.
            query.Where(column).In(CType(values, IEnumerable))
            Return CType(Me, TList)
        End Function

        Public Function Load() As TList
            Fill(query.ExecuteDataSet().Tables(0))
            Return CType(Me, TList)
        End Function

        Public Function GetList() As List(Of T)
            Return Me.ToList()
        End Function

        Private Sub Fill(dt As DataTable) Implements IRecordList.Fill
            AddRange(dt.ToTypedList(Of T)())
        End Sub
    End Class

    ''' <summary>
    ''' A generated table class that loads one row and saves it back: New(pk) or New(column, value)
    ''' loads the first match (IsNew when there is none), Save(user) inserts or updates the columns
    ''' whose properties changed since the load, with the audit columns the table has.
    ''' </summary>
    Public MustInherit Class ActiveRecord
        Private ReadOnly schema As TableSchema.Table
        Private ReadOnly pkColumn As String
        Private columns As DataColumnCollection
        Private loaded As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Protected Sub New(schema As TableSchema.Table, pkColumn As String)
            Me.schema = schema
            Me.pkColumn = pkColumn
        End Sub

        Public ReadOnly Property IsNew As Boolean = True

        Protected Sub LoadByKey(pk As Object)
            LoadByParam(pkColumn, pk)
        End Sub

        Protected Sub LoadByParam(column As String, value As Object)
            Dim dt = New [Select]().From(schema).Where(column).IsEqualTo(value).ExecuteDataSet().Tables(0)
            columns = dt.Columns
            If dt.Rows.Count > 0 Then
                For Each p In Properties()
                    If Not IsDBNull(dt.Rows(0)(p.Name)) Then p.SetValue(Me, ChangeType(dt.Rows(0)(p.Name), p.PropertyType))
                Next
                _IsNew = False
            End If
            loaded = Valores()
        End Sub

        ''' <summary>The values of the column properties now, by name: what Save compares against.</summary>
        Private Function Valores() As Dictionary(Of String, Object)
            Return Properties().ToDictionary(Function(p) p.Name, Function(p) p.GetValue(Me), StringComparer.OrdinalIgnoreCase)
        End Function

        ''' <summary>The writable properties that are columns of the table.</summary>
        Private Function Properties() As IEnumerable(Of Reflection.PropertyInfo)
            If columns Is Nothing Then columns = SQL.Q(schema.Bd, "select * from " & schema.Name & " where 1 = 0").Columns
            Return [GetType]().GetProperties().Where(Function(p) p.CanWrite AndAlso columns.Contains(p.Name))
        End Function

        Public Sub Save(user As String)
            Dim values As New Dictionary(Of String, Object)
            For Each prop In Properties()
                Dim v = prop.GetValue(Me), before As Object = Nothing
                If Not String.Equals(prop.Name, pkColumn, StringComparison.OrdinalIgnoreCase) AndAlso Not (loaded.TryGetValue(prop.Name, before) AndAlso Equals(v, before)) Then
                    values(prop.Name) = If(TypeOf v Is Boolean, CShort(If(CBool(v), 1, 0)), v)
                End If
            Next
            Dim audit = If(IsNew, {"CreatedOn", "CreatedBy"}, {"ModifiedOn", "ModifiedBy"})
            If columns.Contains(audit(0)) Then values(audit(0)) = Now
            If columns.Contains(audit(1)) Then values(audit(1)) = user
            Dim names = values.Keys.ToList()
            Dim p = names.Select(Function(n, i) SQL.Parameter("v" & i, values(n))).ToArray()
            Dim pk = [GetType]().GetProperty(pkColumn, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
            If IsNew Then
                Dim id = SQL.Q(schema.Bd, "insert into " & schema.Name & " (" & String.Join(", ", names) & ") values (" &
                               String.Join(", ", names.Select(Function(n, i) "@v" & i)) & ") returning " & pkColumn, p).FirstCell(0)
                pk.SetValue(Me, id)
                _IsNew = False
            ElseIf names.Count > 0 Then
                SQL.X(schema.Bd, "update " & schema.Name & " set " & String.Join(", ", names.Select(Function(n, i) n & " = @v" & i)) &
                      " where " & pkColumn & " = @pk", p.Append(SQL.Parameter("pk", pk.GetValue(Me))).ToArray())
            End If
            loaded = Valores()
        End Sub
    End Class

End Namespace
