' Stand-in for the extension modules of InovarMais.Core.Extensions, with the members the library
' calls.
Imports System.Runtime.CompilerServices

Namespace InovarMais.Core.Extensions

    Public Module Dates

        ''' <summary>Day, month and four-digit year, zero-padded, with no separator: 01011900.</summary>
        <Extension>
        Public Function To_ddmmyyyy_ZeroPadded(d As Date) As String
            Return d.ToString("ddMMyyyy")
        End Function

        ''' <summary>A date and time as shown to the user: 15/01/2024 10:30:00.</summary>
        <Extension>
        Public Function To_ddmmyyyyhhmmss(d As Date) As String
            Return d.ToString("dd/MM/yyyy HH:mm:ss")
        End Function

        ''' <summary>The day as a SQL date literal's text: yyyy-MM-dd.</summary>
        <Extension>
        Public Function ToSqlDate(d As Date) As String
            Return d.ToString("yyyy-MM-dd")
        End Function

        ''' <summary>The date with a time of day given as text ("10:50") added to it.</summary>
        <Extension>
        Public Function AddTime(d As Date, hora As String) As Date
            Return d.Add(TimeSpan.Parse(hora, Globalization.CultureInfo.InvariantCulture))
        End Function

    End Module

    Public Module Collections

        ''' <summary>The value under key, or [default] when the key is absent.</summary>
        <Extension>
        Public Function [Try](Of TKey, TValue)(d As IDictionary(Of TKey, TValue), key As TKey, [default] As TValue) As TValue
            Dim value As TValue = Nothing
            Return If(d.TryGetValue(key, value), value, [default])
        End Function

        <Extension>
        Public Function IsIn(Of T)(value As T, ParamArray values() As T) As Boolean
            Return values.Contains(value)
        End Function

    End Module

    Public Module Strings

        ''' <summary>The text without its accents: "apresentação" gives "apresentacao".</summary>
        <Extension>
        Public Function StripAccents(s As String) As String
            Return New String(s.Normalize(System.Text.NormalizationForm.FormD).Where(Function(c) System.Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> System.Globalization.UnicodeCategory.NonSpacingMark).ToArray()).Normalize()
        End Function

    End Module

    Public Module Numbers

        ''' <summary>Whether lo &lt;= value &lt;= hi.</summary>
        <Extension>
        Public Function Between(value As Integer, lo As Integer, hi As Integer) As Boolean
            Return value >= lo AndAlso value <= hi
        End Function

    End Module

End Namespace
