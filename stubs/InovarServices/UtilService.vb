' Stand-in for InovarServices.GLOBAL_.UtilService, with the members the library calls.
Imports System.Text.RegularExpressions

Namespace InovarServices.GLOBAL_

    Public Enum TipoIdentificacaoEnum
        CC_BI
        OADI
    End Enum

    Public Class UtilService

        ''' <summary>
        ''' The kind of identity document a number can be: a citizen card (8 digits, a check digit,
        ''' two letters or digits and a check digit) or an identity card (7 to 9 digits) is CC_BI;
        ''' anything else is another document (OADI).
        ''' </summary>
        Public Shared Function VerificaTipoDocumentoPossivel(doc As String) As TipoIdentificacaoEnum
            Dim n = Regex.Replace(If(doc, ""), "[\s-]", "").ToUpper()
            Return If(Regex.IsMatch(n, "^(\d{7,9}|\d{9}[A-Z0-9]{2}\d)$"), TipoIdentificacaoEnum.CC_BI, TipoIdentificacaoEnum.OADI)
        End Function

    End Class

End Namespace
