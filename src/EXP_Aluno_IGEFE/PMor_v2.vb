' Holds one p_mor address of the student, kept in PAln_v2.p_mor. It mirrors PMorEe_v2 field for
' field, minus the _ee suffix. The constructor copies the six strings as given, without trimming
' or validation.
Namespace EXP_Aluno_IGEFE

Public Class PMor_v2

    Public Property tp_mor As String     ' ATRIBUTO p_mor/@tp_mor ; 
    Public Property pais_mor As String   ' ATRIBUTO p_mor/@pais_mor  ; Max=200 ! 
    Public Property morada As String     ' ATRIBUTO p_mor/@morada ; 
    Public Property cp4 As String        ' ATRIBUTO p_mor/@cp4 ; 
    Public Property cp3 As String        ' ATRIBUTO p_mor/@cp3 ; 
    Public Property local_mor As String  ' ATRIBUTO p_mor/@local_mor ; Max=200 ! 

    Public Sub New(ByVal tp_mor As String, ByVal pais_mor As String, ByVal morada As String, ByVal cp4 As String,
                   ByVal cp3 As String, ByVal local_mor As String)
        Me.tp_mor = tp_mor
        Me.pais_mor = pais_mor
        Me.morada = morada
        Me.cp4 = cp4
        Me.cp3 = cp3
        Me.local_mor = local_mor
    End Sub

End Class
End Namespace
