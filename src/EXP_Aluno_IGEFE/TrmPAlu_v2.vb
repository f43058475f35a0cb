Namespace EXP_Aluno_IGEFE
Public Class TrmPAlu_v2

    Public Property c_trm_sl As String       ' ATRIBUTO trm_p_aln/@c_trm_sl ; Obrigatório. Código do ano letivo no qual o aluno tem trimestres classificado
    Public Property trm_ccl As String        ' ATRIBUTO trm_p_aln/@trm_ccl  ! NOSSO IDCURSOTURMA
    Public Property trm_mdl As String        ' ATRIBUTO trm_p_aln/@trm_mdl  ; 
    Public Property tp_trm_crs As String     ' ATRIBUTO trm_p_aln/@tp_trm_crs ; 
    Public Property trm_cod_crs As String    ' ATRIBUTO trm_p_aln/@trm_cod_crs  CÓDIGO DO CURSO DO ALUNO
    ''' <summary>
    ''' This is an Integer, so it is written as a JSON number rather than a string like the other
    ''' fields.
    ''' </summary>
    Public Property trm_ae As Integer        ' ATRIBUTO trm_p_aln/@trm_ae ; FICA A QUE VEM NO JSON 
    Public Property dscpls_trm As List(Of DscplsTrm_v2) ' Disciplinas de um determinado trimestre de um aluno

    ''' <summary>
    ''' Argument order is not property order: tptrmcrs, which fills tp_trm_crs, comes last, after
    ''' the discipline list.
    ''' </summary>
    Public Sub New(ByVal ctrmsl As String, ByVal trmccl As String, ByVal trmmdl As String, ByVal trmcodcrs As String,
                   ByVal trmae As Integer, ByVal dscplstrm As List(Of DscplsTrm_v2), ByVal tptrmcrs As String)
        c_trm_sl = ctrmsl
        trm_ccl = trmccl
        trm_mdl = trmmdl
        trm_cod_crs = trmcodcrs
        trm_ae = trmae
        dscpls_trm = dscplstrm
        tp_trm_crs = tptrmcrs
    End Sub


End Class
End Namespace
