Namespace EXP_Aluno_IGEFE
''' <summary>
''' Root of the exported JSON: the extraction header fields, followed by the pupil list.
''' </summary>
Public Class JS_Aluno_v2

    Public Property dt_ext As String    ' Data da extração dos dados ; 
    Public Property sw As String        ' SW utilizado na extração
    Public Property sw_ver As String    ' Versão do SW utilizado na extração; ex V.2018.1810.2.1
    Public Property uo As String        ' Código da UO
    Public Property ano_let As String

    Public Property p_alns As List(Of PAln_v2) ' List of Alunos que vêm no json

    Public Sub New(ByVal dt_ext As String, ByVal sw As String, ByVal sw_ver As String, ByVal uo As String, ByVal ano_let As String, ByVal p_alns As List(Of PAln_v2))
        Me.dt_ext = dt_ext
        Me.sw = sw
        Me.sw_ver = sw_ver
        Me.uo = uo
        Me.ano_let = ano_let
        ' The list is kept by reference, so pupils added before serialisation are also exported.
        Me.p_alns = p_alns
    End Sub
End Class
End Namespace
