' Models a nested record tree: OutClass_v2 holds four header strings and a list of PAln_v2
' records, and each PAln_v2 holds string fields and a list of PDi_v2 pairs. Every constructor
' assigns its arguments directly with no checks, so null or empty values pass through unchanged.
Namespace EXP_Aluno_IGEFE_Preparacao
Public Class PDi_v2
    Property di As String
    Property n_di As String
    Sub New(di As String, n_di As String)
        Me.di = di
        Me.n_di = n_di
    End Sub
End Class
Public Class PAln_v2
    Property cod_al_me As String
    Property num_al_ext As String
    Property nome As String
    Property dt_nasc As String
    Property gen As String
    Property nac As String
    Property cp4 As String
    Property cp3 As String
    ''' <summary>
    ''' This stores the caller's list reference, not a copy, so later edits to that list show up
    ''' here.
    ''' </summary>
    Property p_dis As List(Of PDi_v2)

    Sub New(cod_al_me As String, num_al_ext As String, nome As String, dt_nasc As String, gen As String, nac As String, cp4 As String, cp3 As String, p_dis As List(Of PDi_v2))
        Me.cod_al_me = cod_al_me
        Me.num_al_ext = num_al_ext
        Me.nome = nome
        Me.dt_nasc = dt_nasc
        Me.gen = gen
        Me.nac = nac
        Me.cp4 = cp4
        Me.cp3 = cp3
        Me.p_dis = p_dis
    End Sub
End Class
Public Class OutClass_v2
    Public dt_ext As String
    Public sw_ver As String
    Public uo As String
    Public ano_let As String
    Public p_alns As List(Of PAln_v2)

    ''' <summary>
    ''' This uses the same direct assignment, so p_alns shares the caller's list instance.
    ''' </summary>
    Sub New(dt_ext As String, sw_ver As String, uo As String, ano_let As String, p_alns As List(Of PAln_v2))
        Me.dt_ext = dt_ext
        Me.sw_ver = sw_ver
        Me.uo = uo
        Me.ano_let = ano_let
        Me.p_alns = p_alns
    End Sub
End Class
End Namespace
