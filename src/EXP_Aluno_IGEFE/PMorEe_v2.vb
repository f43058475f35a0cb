' Holds one p_mor_ee address of a guardian; instances go in PEe_v2.p_mor_ee. The constructor
' assigns each of the six strings unchanged, so cp4_ee and cp3_ee stay two separate values as
' given.
Namespace EXP_Aluno_IGEFE
Public Class PMorEe_v2

    Public Property tp_mor_ee As String     ' ATRIBUTO p_mor_ee/@tp_mor_ee ; 
    ''' <summary>
    ''' The Max=200 note is not applied here; the value is kept at whatever length it is passed in.
    ''' </summary>
    Public Property pais_mor_ee As String   ' ATRIBUTO p_mor_ee/@pais_mor_ee  ; Max=200 ! 
    Public Property morada_ee As String     ' ATRIBUTO p_mor_ee/@morada_ee ; 
    Public Property cp4_ee As String        ' ATRIBUTO p_mor_ee/@cp4_ee ; 
    Public Property cp3_ee As String        ' ATRIBUTO p_mor_ee/@cp3_ee ; 
    Public Property local_mor_ee As String  ' ATRIBUTO p_mor_ee/@local_mor_ee ; Max=200 ! 

    Public Sub New(ByVal tp_mor_ee As String, ByVal pais_mor_ee As String, ByVal morada_ee As String, ByVal cp4_ee As String,
                   ByVal cp3_ee As String, ByVal local_mor_ee As String)
        Me.tp_mor_ee = tp_mor_ee
        Me.pais_mor_ee = pais_mor_ee
        Me.morada_ee = morada_ee
        Me.cp4_ee = cp4_ee
        Me.cp3_ee = cp3_ee
        Me.local_mor_ee = local_mor_ee
    End Sub

End Class
End Namespace
