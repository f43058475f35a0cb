' Holds one p_cns_ee record belonging to a guardian as four strings. The constructor copies each
' argument into the matching property without parsing, so both dates stay text in whatever format
' the caller supplies.
Namespace EXP_Aluno_IGEFE
Public Class PCnsEe_v2

    Public Property plf_cns As String       ' ATRIBUTO p_cns_ee/@plf_cns ; TT, G, NT
    Public Property tp_cns As String        ' ATRIBUTO p_cns_ee/@tp_cns ; 
    Public Property dt_ini_cns As String    ' ATRIBUTO p_cns_ee/@dt_ini_cns  ; 
    Public Property dt_fim_cns As String    ' ATRIBUTO p_cns_ee/@dt_fim_cns  ; 

    Public Sub New(ByVal plf_cns As String, ByVal tp_cns As String, ByVal dt_ini_cns As String, ByVal dt_fim_cns As String)
        Me.plf_cns = plf_cns
        Me.tp_cns = tp_cns
        Me.dt_ini_cns = dt_ini_cns
        Me.dt_fim_cns = dt_fim_cns
    End Sub

End Class
End Namespace
