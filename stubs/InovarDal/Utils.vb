' Stand-in for InovarDal.Utils.UtilService, with the member the library calls.
Namespace InovarDal.Utils

    Public Class UtilService

        ''' <summary>The list cut into consecutive pieces of at most size items.</summary>
        Public Shared Function GetSplittedList(Of T)(lista As List(Of T), size As Integer) As IEnumerable(Of List(Of T))
            Return New InovarServices.GLOBAL_.UtilService().GetSplittedList(lista, size)
        End Function

    End Class

End Namespace
