' Stand-in for InovarMais.Core.Extensions.Data: reading DataRows and DataTables by column name,
' converting the values to the types the callers ask for.
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace InovarMais.Core.Extensions.Data

    Public Module DataRows

        ''' <summary>The column as text; "" for NULL or a column the row does not have.</summary>
        <Extension>
        Public Function [Try](row As DataRow, column As String) As String
            Return [Try](row, column, "")
        End Function

        ''' <summary>The column converted to T; [default] for NULL, a value that does not convert or a column the row does not have.</summary>
        <Extension>
        Public Function [Try](Of T)(row As DataRow, column As String, [default] As T) As T
            If Not row.Table.Columns.Contains(column) Then Return [default]
            Try
                Return ConvertTo(row(column), [default])
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                Return [default]
            End Try
        End Function

        Friend Function ConvertTo(Of T)(value As Object, [default] As T) As T
            If value Is Nothing OrElse IsDBNull(value) Then Return [default]
            Return CType(ChangeType(value, GetType(T)), T)
        End Function

        Friend Function ChangeType(value As Object, type As Type) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
            Dim target = If(Nullable.GetUnderlyingType(type), type)
            If target.IsInstanceOfType(value) Then Return value
            Return Convert.ChangeType(value, target, CultureInfo.InvariantCulture)
        End Function

    End Module

    Public Module DataTables

        ''' <summary>The distinct non-NULL values of an integer column.</summary>
        <Extension>
        Public Function Distinct(dt As DataTable, column As String) As List(Of Integer)
            Return dt.Rows.Cast(Of DataRow)().Where(Function(r) Not IsDBNull(r(column))).Select(Function(r) Convert.ToInt32(r(column))).Distinct().ToList()
        End Function

        <Extension>
        Public Function ToDictionary(Of TKey, TValue)(dt As DataTable, keyColumn As String, valueColumn As String) As Dictionary(Of TKey, TValue)
            Dim d As New Dictionary(Of TKey, TValue)
            For Each r As DataRow In dt.Rows
                d(CType(ChangeType(r(keyColumn), GetType(TKey)), TKey)) = ConvertTo(Of TValue)(r(valueColumn), Nothing)
            Next
            Return d
        End Function

        ''' <summary>Row 0, column 0, converted to T; [default] when there is no row or it is NULL.</summary>
        <Extension>
        Public Function FirstCell(Of T)(dt As DataTable, [default] As T) As T
            If dt.Rows.Count = 0 OrElse dt.Columns.Count = 0 Then Return [default]
            Return ConvertTo(dt.Rows(0)(0), [default])
        End Function

        ''' <summary>One T per row, columns matched to writable properties by name, ignoring case.</summary>
        <Extension>
        Public Function ToTypedList(Of T As New)(dt As DataTable) As List(Of T)
            Dim props = GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.CanWrite AndAlso p.GetIndexParameters().Length = 0).ToList()
            Dim list As New List(Of T)
            For Each r As DataRow In dt.Rows
                Dim item As New T
                For Each p In props
                    If dt.Columns.Contains(p.Name) AndAlso Not IsDBNull(r(p.Name)) Then p.SetValue(item, ChangeType(r(p.Name), p.PropertyType))
                Next
                list.Add(item)
            Next
            Return list
        End Function

    End Module

End Namespace
