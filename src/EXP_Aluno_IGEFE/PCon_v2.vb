' Holds one p_con contact entry of the student, kept in PAln_v2.p_con: a type and a value, both
' stored unchanged as strings.
Namespace EXP_Aluno_IGEFE
Public Class PCon_v2

    Public Property tp_con As String     ' ATRIBUTO p_con/@tp_con ; 
    Public Property val_con As String    ' ATRIBUTO p_con/@val_con ; 

    Public Sub New(ByVal tp_con As String, ByVal val_con As String)
        Me.tp_con = tp_con
        Me.val_con = val_con
    End Sub

End Class
End Namespace
