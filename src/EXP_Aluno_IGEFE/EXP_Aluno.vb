' Defines plain data holders for two document shapes, with no logic beyond constructors that copy
' every argument into a public property of the same name. JS_Matricula_v2 is the root of a nested
' tree: PEsc_v2 items hold PAln_v2 records, which hold PrfPAlu_v2 and TrmPAlu_v2 lists, and the
' latter carry TrmPCrs_v2 and DscplsTrm_v2 lists, with DscplsTrmAvl_v2 at the bottom.
' JS_Calendario repeats the same header fields and holds pesc items that each hold pcal entries.
' Callers build each tree bottom-up, because every constructor expects its child lists to exist
' already.
Namespace EXP_Aluno_IGEFE
#Region "json"
    ''' <summary>
    ''' Root of the first tree, where every value, dates included, is a String. Formatting and
    ''' validation therefore belong to whoever builds the object. The nested classes below are the
    ''' element types of its lists.
    ''' </summary>
    Public Class JS_Matricula_v2
        '//////////////////EXP_Matricula
        Public Property dt_ext As String
        Public Property sw As String
        Public Property sw_ver As String
        Public Property uo As String
        Public Property ano_let As String
        Public Property p_esc As List(Of PEsc_v2)

        ''' <summary>
        ''' p_esc is stored as the same list instance the caller passes, because assigning a List
        ''' does not copy it. Later additions to that list show up here, and a Nothing argument
        ''' stays Nothing, so code walking the tree must check each list.
        ''' </summary>
        Public Sub New(dt_ext As String, sw As String, sw_ver As String, uo As String, ano_let As String, p_esc As List(Of PEsc_v2))
            Me.dt_ext = dt_ext
            Me.sw = sw
            Me.sw_ver = sw_ver
            Me.uo = uo
            Me.ano_let = ano_let
            Me.p_esc = p_esc
        End Sub

        ''' <summary>
        ''' Groups a list of PAln_v2 records under a single esc string.
        ''' </summary>
        Public Class PEsc_v2
            Public Property esc As String
            Public Property p_alns As List(Of PAln_v2)

            Public Sub New(esc As String, palns As List(Of PAln_v2))
                Me.esc = esc
                Me.p_alns = palns
            End Sub
        End Class

        ''' <summary>
        ''' Per-record node carrying twelve String fields and two child lists, one of PrfPAlu_v2 and
        ''' one of TrmPAlu_v2.
        ''' </summary>
        Public Class PAln_v2
            Public Property cod_al_me As String
            Public Property sit_esc As String
            Public Property dt_ini_al_esc As String
            Public Property dt_fim_al_esc As String
            Public Property ccl As String
            Public Property ae As String
            Public Property mdl As String
            Public Property tp_ens As String
            Public Property tp_crs As String
            Public Property cod_crs As String
            Public Property regime As String
            Public Property area_rch As String
            Public Property prf_p_alu As List(Of PrfPAlu_v2)
            Public Property trm_p_alu As List(Of TrmPAlu_v2)

            ''' <summary>
            ''' area_rch is assigned last, but the assignment order has no effect. Callers must
            ''' still pass it before the two lists, as in New(..., regime, area_rch, prfList,
            ''' trmList).
            ''' </summary>
            Public Sub New(cod_al_me As String, sit_esc As String, dt_ini_al_esc As String, dt_fim_al_esc As String, ccl As String, ae As String, mdl As String, tp_ens As String, tp_crs As String, cod_crs As String, regime As String, area_rch As String, prf_p_alu As List(Of PrfPAlu_v2), trm_p_alu As List(Of TrmPAlu_v2))
                Me.cod_al_me = cod_al_me
                Me.sit_esc = sit_esc
                Me.dt_ini_al_esc = dt_ini_al_esc
                Me.dt_fim_al_esc = dt_fim_al_esc
                Me.ccl = ccl
                Me.ae = ae
                Me.mdl = mdl
                Me.tp_ens = tp_ens
                Me.tp_crs = tp_crs
                Me.cod_crs = cod_crs
                Me.regime = regime
                Me.prf_p_alu = prf_p_alu
                Me.trm_p_alu = trm_p_alu
                Me.area_rch = area_rch
            End Sub
        End Class

        ''' <summary>
        ''' Leaf node with four String values and no child lists.
        ''' </summary>
        Public Class PrfPAlu_v2
            Public Property tp_prf_alu As String
            Public Property val_prl_alu As String
            Public Property dt_ini_prf As String
            Public Property dt_fim_prf As String

            Public Sub New(tp_prf_alu As String, val_prl_alu As String, dt_ini_prf As String, dt_fim_prf As String)
                Me.tp_prf_alu = tp_prf_alu
                Me.val_prl_alu = val_prl_alu
                Me.dt_ini_prf = dt_ini_prf
                Me.dt_fim_prf = dt_fim_prf
            End Sub
        End Class

        ''' <summary>
        ''' Second child list of PAln_v2. Each instance owns its own TrmPCrs_v2 and DscplsTrm_v2
        ''' lists.
        ''' </summary>
        Public Class TrmPAlu_v2
            Public Property trm_cod As String
            Public Property trm_cod_me As String
            Public Property trm_des As String
            Public Property dt_ini_trm As String
            Public Property dt_fim_trm As String
            Public Property trm_p_crs As List(Of TrmPCrs_v2)
            Public Property dscpls_trm As List(Of DscplsTrm_v2)

            ''' <summary>
            ''' trm_cod_me is the seventh and last parameter even though it is the second property,
            ''' so a positional call reads New(trm_cod, trm_des, ini, fim, crsList, dscplList,
            ''' trm_cod_me). Swapping it with trm_des still compiles, because both are String.
            ''' </summary>
            Public Sub New(trm_cod As String, trm_des As String, dt_ini_trm As String, dt_fim_trm As String, trm_p_crs As List(Of TrmPCrs_v2), dscpls_trm As List(Of DscplsTrm_v2), trm_cod_me As String)
                Me.trm_cod = trm_cod
                Me.trm_des = trm_des
                Me.dt_ini_trm = dt_ini_trm
                Me.dt_fim_trm = dt_fim_trm
                Me.trm_p_crs = trm_p_crs
                Me.dscpls_trm = dscpls_trm
                Me.trm_cod_me = trm_cod_me
            End Sub
        End Class

        Public Class TrmPCrs_v2
            Public Property trm_ccl As String
            Public Property trm_ae As String
            Public Property trm_mdl As String
            Public Property trm_tp_crs As String
            Public Property trm_cod_crs As String

            Public Sub New(trm_ccl As String, trm_ae As String, trm_mdl As String, trm_tp_crs As String, trm_cod_crs As String)
                Me.trm_ccl = trm_ccl
                Me.trm_ae = trm_ae
                Me.trm_mdl = trm_mdl
                Me.trm_tp_crs = trm_tp_crs
                Me.trm_cod_crs = trm_cod_crs
            End Sub
        End Class

        ''' <summary>
        ''' Middle level under TrmPAlu_v2. It holds five String values plus its own DscplsTrmAvl_v2
        ''' list.
        ''' </summary>
        Public Class DscplsTrm_v2
            Public Property cod_dscpl As String
            Public Property dt_avrb As String
            Public Property tp_avrb As String
            Public Property param_dscpl As String
            Public Property formacao As String
            Public Property dscpls_trm_avl As List(Of DscplsTrmAvl_v2)

            Public Sub New(cod_dscpl As String, dt_avrb As String, tp_avrb As String, param_dscpl As String, formacao As String, dscpls_trm_avl As List(Of DscplsTrmAvl_v2))
                Me.cod_dscpl = cod_dscpl
                Me.dt_avrb = dt_avrb
                Me.tp_avrb = tp_avrb
                Me.param_dscpl = param_dscpl
                Me.formacao = formacao
                Me.dscpls_trm_avl = dscpls_trm_avl
            End Sub
        End Class

        ''' <summary>
        ''' Deepest leaf in the tree, with three String values and no lists.
        ''' </summary>
        Public Class DscplsTrmAvl_v2
            Public Property dt_avl As String
            Public Property tp_avl As String
            Public Property val_avl As String

            Public Sub New(dt_avl As String, tp_avl As String, val_avl As String)
                Me.dt_avl = dt_avl
                Me.tp_avl = tp_avl
                Me.val_avl = val_avl
            End Sub
        End Class
    End Class

#End Region
    ''' <summary>
    ''' Shares the five header fields of JS_Matricula_v2 but is a separate class. A change to one
    ''' header's properties is not reflected in the other.
    ''' </summary>
    Public Class JS_Calendario
        Public Property dt_ext As String
        Public Property sw As String
        Public Property sw_ver As String
        Public Property uo As String
        Public Property ano_let As String
        Public Property p_esc As List(Of pesc)

        Public Sub New(dt_ext As String, sw As String, sw_ver As String, uo As String, ano_let As String, p_esc As List(Of pesc))
            Me.dt_ext = dt_ext
            Me.sw = sw
            Me.sw_ver = sw_ver
            Me.uo = uo
            Me.ano_let = ano_let
            Me.p_esc = p_esc
        End Sub

        ''' <summary>
        ''' Unrelated to PEsc_v2 despite the similar name, so instances of the two are not
        ''' interchangeable. tp_org_esc is the only field here that PEsc_v2 lacks.
        ''' </summary>
        Public Class pesc
            Public Property esc As String
            Public Property tp_org_esc As String
            Public Property p_cal As List(Of pcal)

            Public Sub New(esc As String, tp_org_esc As String, p_cal As List(Of pcal))
                Me.esc = esc
                Me.tp_org_esc = tp_org_esc
                Me.p_cal = p_cal
            End Sub
        End Class

        ''' <summary>
        ''' Calendar entry whose two dates are kept as strings. Whatever fills it decides their
        ''' format.
        ''' </summary>
        Public Class pcal
            Public Property tp_cal As String
            Public Property ae As String
            Public Property mdl As String
            Public Property dt_ini_cal As String
            Public Property dt_fim_cal As String

            Public Sub New(tp_cal As String, ae As String, mdl As String, dt_ini_cal As String, dt_fim_cal As String)
                Me.tp_cal = tp_cal
                Me.ae = ae
                Me.mdl = mdl
                Me.dt_ini_cal = dt_ini_cal
                Me.dt_fim_cal = dt_fim_cal
            End Sub
        End Class
        ''' <summary>
        ''' Has the same fields as pcal, but dt_ini_cal and dt_fim_cal are typed as Date. Because
        ''' Date is a value type, passing Nothing stores Date.MinValue rather than a null. Turning
        ''' an instance into a pcal requires formatting both dates into strings.
        ''' </summary>
        Public Class pcaltemp
            Public Property tp_cal As String
            Public Property ae As String
            Public Property mdl As String
            Public Property dt_ini_cal As Date
            Public Property dt_fim_cal As Date
            Public Sub New(tp_cal As String, ae As String, mdl As String, dt_ini_cal As Date, dt_fim_cal As Date)
                Me.tp_cal = tp_cal
                Me.ae = ae
                Me.mdl = mdl
                Me.dt_ini_cal = dt_ini_cal
                Me.dt_fim_cal = dt_fim_cal
            End Sub
        End Class
    End Class

End Namespace
