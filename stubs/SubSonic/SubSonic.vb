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

    End Class

    Public Class SqlQuery
        Private ReadOnly columns As String()
        Private table As TableSchema.Table
        Private ReadOnly conditions As New List(Of String)
        Private ReadOnly parameters As New List(Of DbParameter)

        Public Sub New(ParamArray columns() As String)
            Me.columns = columns
        End Sub

        Public Function From(table As TableSchema.Table) As SqlQuery
            Me.table = table
            Return Me
        End Function

        Public Function Where(column As String) As Constraint
            Return New Constraint(Me, column)
        End Function

        Public Function [And](column As String) As Constraint
            Return New Constraint(Me, column)
        End Function

        ''' <summary>Adds a parameter for value and returns its placeholder.</summary>
        Private Function AddParameter(value As Object) As String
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

        Public Function BuildSqlStatement() As String
            Return "SELECT " & If(columns.Length = 0, "*", String.Join(", ", columns)) & " FROM " & table.Name &
                If(conditions.Count = 0, "", " WHERE " & String.Join(" AND ", conditions))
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

    Friend Interface IRecordList
        Sub Fill(dt As DataTable)
    End Interface

    ''' <summary>A loaded list of table rows, as the generated collection classes are.</summary>
    Public MustInherit Class ActiveList(Of T As New, TList As ActiveList(Of T, TList))
        Inherits List(Of T)
        Implements IRecordList

        Private ReadOnly schema As TableSchema.Table

        Protected Sub New(schema As TableSchema.Table)
            Me.schema = schema
        End Sub

        Public Function Load() As TList
            Fill(New [Select]().From(schema).ExecuteDataSet().Tables(0))
            Return CType(Me, TList)
        End Function

        Public Function GetList() As List(Of T)
            Return Me.ToList()
        End Function

        Private Sub Fill(dt As DataTable) Implements IRecordList.Fill
            AddRange(dt.ToTypedList(Of T)())
        End Sub
    End Class

End Namespace
