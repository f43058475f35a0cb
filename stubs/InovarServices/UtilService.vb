' Stand-in for InovarServices.GLOBAL_.UtilService, with the members the library calls.
Imports System.Text.RegularExpressions

Namespace InovarServices.GLOBAL_

    Public Enum TipoIdentificacaoEnum
        CC_BI
        OADI
    End Enum

    Public Class UtilService

        ''' <summary>The list with its own parentheses, for "in " & BuildIN(...): (1, 2, 3).</summary>
        Public Shared Function BuildIN(lista As List(Of Integer), aspas As String) As String
            Return "(" & String.Join(", ", lista.Select(Function(i) aspas & i & aspas)) & ")"
        End Function

        ''' <summary>A date as dd-MM-yyyy.</summary>
        Public Shared Function DateTo_ddmmyyyy_ComTracos(d As Date) As String
            Return d.ToString("dd-MM-yyyy")
        End Function

        ''' <summary>The list cut into consecutive pieces of at most size items.</summary>
        Public Function GetSplittedList(Of T)(lista As List(Of T), size As Integer) As List(Of List(Of T))
            Return lista.Chunk(size).Select(Function(c) c.ToList()).ToList()
        End Function

        ''' <summary>
        ''' The kind of identity document a number can be: a citizen card (8 digits, a check digit,
        ''' two letters or digits and a check digit) or an identity card (7 to 9 digits) is CC_BI;
        ''' anything else is another document (OADI).
        ''' </summary>
        Public Shared Function VerificaTipoDocumentoPossivel(doc As String) As TipoIdentificacaoEnum
            Dim n = Regex.Replace(If(doc, ""), "[\s-]", "").ToUpper()
            Return If(Regex.IsMatch(n, "^(\d{7,9}|\d{9}[A-Z0-9]{2}\d)$"), TipoIdentificacaoEnum.CC_BI, TipoIdentificacaoEnum.OADI)
        End Function

        ''' <summary>
        ''' Whether a citizen-card document number is right: the 8 digits of the civil number, its
        ''' check digit, two version characters and a last check digit ("00000000 0 ZZ4"; spaces are
        ''' ignored). From the right, every second character's value (digits 0-9, letters A = 10 to
        ''' Z = 35) is doubled, less 9 when above 9; all the values must add up to a multiple of 10.
        ''' </summary>
        Public Function VerificaCCValido(numeroDocumento As String) As Boolean
            Dim n = Regex.Replace(If(numeroDocumento, ""), "\s", "").ToUpper()
            If Not Regex.IsMatch(n, "^\d{9}[A-Z0-9]{2}\d$") Then Return False
            Dim soma = 0
            For i = 0 To n.Length - 1
                Dim v = If(Char.IsDigit(n(i)), AscW(n(i)) - AscW("0"c), AscW(n(i)) - AscW("A"c) + 10)
                If (n.Length - i) Mod 2 = 0 Then v = If(v * 2 > 9, v * 2 - 9, v * 2)
                soma += v
            Next
            Return soma Mod 10 = 0
        End Function

    End Class

End Namespace
