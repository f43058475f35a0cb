Namespace EXP_Aluno_IGEFE
''' <summary>
''' Guardian identity document. All identifiers, including the NIF, NISS and SNS numbers, are
''' strings so that leading zeros are kept.
''' </summary>
Public Class PDisEe_v2

    ''' <summary>
    ''' The code is passed as a string and is not checked against the listed values.
    ''' </summary>
    Public Property tp_di_ee As String       ' ATRIBUTO p_di_ee/@tp_di_ee ; 1-BI, 2-Cartão Cidadão, 3-Passaporte, 4-Título Residência, 5-Cartão Crédito Título Residência
    Public Property n_di_ee As String        ' ATRIBUTO p_di_ee/@n_di_ee  ; Max=200 ! 
    Public Property n_di_ee_cd As String     ' ATRIBUTO p_di_ee/@n_di_ee_cd ; 
    Public Property nif_ee As String         ' ATRIBUTO p_di_ee/@nif_ee ; 
    Public Property niss_ee As String        ' ATRIBUTO p_di_ee/@niss_ee ; 
    Public Property sns_ee As String         ' ATRIBUTO p_di_ee/@sns_ee ; 
    Public Property dt_val_di_ee As String   ' ATRIBUTO p_di_ee/@dt_val_di_ee ; 
    Public Property pais_emi_di_ee As String ' ATRIBUTO p_di_ee/@pais_emi_di_ee ; 

    ''' <summary>
    ''' Values are stored unchecked. The caller must keep n_di_ee within 200 characters.
    ''' </summary>
    Public Sub New(ByVal tp_di_ee As String, ByVal n_di_ee As String, ByVal n_di_ee_cd As String, ByVal nif_ee As String,
                   ByVal niss_ee As String, ByVal sns_ee As String, ByVal dt_val_di_ee As String,
                   ByVal pais_emi_di_ee As String)
        Me.tp_di_ee = tp_di_ee
        Me.n_di_ee = n_di_ee
        Me.n_di_ee_cd = n_di_ee_cd
        Me.nif_ee = nif_ee
        Me.niss_ee = niss_ee
        Me.sns_ee = sns_ee
        Me.dt_val_di_ee = dt_val_di_ee
        Me.pais_emi_di_ee = pais_emi_di_ee
    End Sub
End Class
End Namespace
