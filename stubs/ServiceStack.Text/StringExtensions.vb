' Shim for the ServiceStack.Text v3 API the library calls (ServiceStack.Text.StringExtensions),
' handing on to the served ServiceStack.Text package.
Imports System.Runtime.CompilerServices

Namespace ServiceStack.Text

    Public Module StringExtensions

        <Extension>
        Public Function FromJson(Of T)(json As String) As T
            Return JsonSerializer.DeserializeFromString(Of T)(json)
        End Function

    End Module

End Namespace
