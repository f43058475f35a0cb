Namespace EXP_Aluno_IGEFE
Public Class PConEe_v2

    ' tem de ser comunicação de EE: o elemento de veracidade do contacto tem de ser 1  
    Public Property tp_con_ee As String     ' ATRIBUTO p_con_ee/@tp_con_ee ; A – E-mail; B – Telemóvel; C – Telefone 
    Public Property val_con_ee As String    ' ATRIBUTO p_con_ee/@val_con_ee; Max=200 ! 

    ''' <summary>
    ''' Values are stored as given; the 200-character limit and the allowed type codes are not
    ''' checked here.
    ''' </summary>
    Public Sub New(ByVal tp_con_ee As String, ByVal val_con_ee As String)
        Me.tp_con_ee = tp_con_ee
        Me.val_con_ee = val_con_ee
    End Sub

End Class
End Namespace
