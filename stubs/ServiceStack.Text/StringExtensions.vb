' Shim for the ServiceStack.Text v3 API the library calls (ServiceStack.Text.StringExtensions),
' handing on to the served ServiceStack.Text package.
Imports System.Runtime.CompilerServices

Namespace ServiceStack.Text

    Public Module StringExtensions

        ''' <summary>JSON of the value's runtime type; properties that are Nothing are left out.</summary>
        <Extension>
        Public Function ToJson(obj As Object) As String
            Return JsonSerializer.SerializeToString(obj, obj.GetType())
        End Function

        <Extension>
        Public Function FromJson(Of T)(json As String) As T
            Return JsonSerializer.DeserializeFromString(Of T)(json)
        End Function

        <Extension>
        Public Function ToCsv(obj As Object) As String
            Return CsvSerializer.SerializeToString(obj)
        End Function

    End Module

End Namespace
