' Declares two data holders whose properties are all Strings, set once through the constructor
' without validation or conversion, so callers must pass values already formatted as text.
Namespace EXP_Aluno_IGEFE
Public Class PDi_v2
    Public Property tp_di As String
    Public Property n_di As String
    Public Property n_di_cd As String
    Public Property nif As String
    Public Property niss As String
    Public Property sns As String
    Public Property dt_val_di As String
    Public Property pais_emi_di As String
    Public Sub New(tp_di As String, n_di As String, n_di_cd As String, nif As String, niss As String, sns As String, dt_val_di As String, pais_emi_di As String)
        Me.tp_di = tp_di
        Me.n_di = n_di
        Me.n_di_cd = n_di_cd
        Me.nif = nif
        Me.niss = niss
        Me.sns = sns
        Me.dt_val_di = dt_val_di
        Me.pais_emi_di = pais_emi_di
    End Sub

End Class

Public Class DscplsTrm_v2
    Public Property cod_dscpl As String
    Public Property dt_avrb As String
    Public Property tp_avrb As String
    Public Property param_misi As String
    Public Property formacao As String
    ''' <summary>
    ''' Parameter names differ from the properties they fill: tipoFormacaoSecundario goes into
    ''' formacao and paramMISI into param_misi. Argument position, not naming, decides which
    ''' property gets which value.
    ''' </summary>
    Sub New(coddscpl As String, dtavrb As String, tpavrb As String, paramMISI As String, tipoFormacaoSecundario As String)
        Me.cod_dscpl = coddscpl
        Me.dt_avrb = dtavrb
        Me.tp_avrb = tpavrb
        Me.param_misi = paramMISI
        Me.formacao = tipoFormacaoSecundario
    End Sub

End Class

End Namespace
