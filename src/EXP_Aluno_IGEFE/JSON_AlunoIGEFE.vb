' Plain data classes that hold two nested trees of values. Each tree is built bottom-up through
' constructors and read back through public properties. JS_Instrumento is one root: it holds a
' list of pesc, each pesc holds a list of ptrm, each ptrm a list of pdscpl, and each pdscpl a list
' of pinstr. JS_Aluno is the other root: a list of PEsc, each holding PAln entries, which in turn
' hold PDi and TrmPAlu lists, and each TrmPAlu holds DscplsTrm entries. No class has a
' parameterless constructor, so callers must create the innermost objects first and pass them
' upward. When serialized with Json.NET's default settings, each property name becomes the JSON
' key as written, so renaming a property changes the output.
Imports MilaLia.Core.Utils
Imports Newtonsoft.Json
Namespace EXP_Aluno_IGEFE

    ''' <summary>
    ''' Root of the first tree. Its six values arrive only through the constructor or the setters,
    ''' and none of them is checked, so Nothing strings and a Nothing p_esc list pass through
    ''' unchanged.
    ''' </summary>
    Public Class JS_Instrumento

#Region "VARIÁVEIS E PROPRIEDADES DE CLASSE"
        Private _dt_ext As String
        Public Property dt_ext() As String
            Get
                Return _dt_ext
            End Get
            Set(ByVal value As String)
                _dt_ext = value
            End Set
        End Property

        Private _sw As String
        Public Property sw() As String
            Get
                Return _sw
            End Get
            Set(ByVal value As String)
                _sw = value
            End Set
        End Property

        Private _sw_ver As String
        Public Property sw_ver() As String
            Get
                Return _sw_ver
            End Get
            Set(ByVal value As String)
                _sw_ver = value
            End Set
        End Property

        Private _uo As String
        Public Property uo() As String
            Get
                Return _uo
            End Get
            Set(ByVal value As String)
                _uo = value
            End Set
        End Property

        Private _ano_let As String
        Public Property ano_let() As String
            Get
                Return _ano_let
            End Get
            Set(ByVal value As String)
                _ano_let = value
            End Set
        End Property

        ''' <summary>
        ''' Keeps the list object the caller passed rather than a copy, so Add or Remove calls the
        ''' caller makes on that list later are visible through this property as well.
        ''' </summary>
        Private _p_esc As List(Of pesc)
        Public Property p_esc() As List(Of pesc)
            Get
                Return _p_esc
            End Get
            Set(ByVal value As List(Of pesc))
                _p_esc = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' The parameter order is dt_ext, sw, sw_ver, uo, ano_let, p_esc. JS_Aluno takes the same
        ''' header values in a different order, so a positional call written for one class cannot be
        ''' reused for the other.
        ''' </summary>
        Sub New(dt_ext As String, sw As String, sw_ver As String, uo As String, ano_let As String, p_esc As List(Of pesc))
            Me.dt_ext = dt_ext
            Me.sw = sw
            Me.sw_ver = sw_ver
            Me.uo = uo
            Me.ano_let = ano_let
            Me.p_esc = p_esc
        End Sub

        ''' <summary>
        ''' Nested type of JS_Instrumento. VB names ignore case, so inside JS_Instrumento both pesc
        ''' and PEsc resolve to this nested class, while JS_Aluno's List(Of PEsc) refers to the
        ''' namespace-level class further down.
        ''' </summary>
        Public Class pesc

#Region "VARIÁVEIS E PROPRIEDADES DE CLASSE"
            Private _esc As String
            Public Property esc() As String
                Get
                    Return _esc
                End Get
                Set(ByVal value As String)
                    _esc = value
                End Set
            End Property

            ''' <summary>
            ''' Each pesc carries its own ptrm list. A Nothing list is stored as is, so readers
            ''' walking the tree must allow for Nothing as well as for an empty list.
            ''' </summary>
            Private _p_trm As List(Of ptrm)
            Public Property p_trm() As List(Of ptrm)
                Get
                    Return _p_trm
                End Get
                Set(ByVal value As List(Of ptrm))
                    _p_trm = value
                End Set
            End Property
#End Region

            Sub New(esc As String, p_trm As List(Of ptrm))
                Me.esc = esc
                Me.p_trm = p_trm
            End Sub

        End Class

        ''' <summary>
        ''' Middle level of the first tree. It pairs the two strings trm_cod and trm_cod_me with the
        ''' pdscpl list that belongs under them.
        ''' </summary>
        Public Class ptrm

#Region "VARIÁVEIS E PROPRIEDADES DE CLASSE"

            Private _trm_cod As String
            Public Property trm_cod() As String
                Get
                    Return _trm_cod
                End Get
                Set(ByVal value As String)
                    _trm_cod = value
                End Set
            End Property

            Private _trm_cod_me As String
            Public Property trm_cod_me() As String
                Get
                    Return _trm_cod_me
                End Get
                Set(ByVal value As String)
                    _trm_cod_me = value
                End Set
            End Property

            Private _p_dscpl As List(Of pdscpl)
            Public Property p_dscpl() As List(Of pdscpl)
                Get
                    Return _p_dscpl
                End Get
                Set(ByVal value As List(Of pdscpl))
                    _p_dscpl = value
                End Set
            End Property
#End Region

            ''' <summary>
            ''' Assigns through Me because the parameters share the property names, and without Me
            ''' each parameter would be assigned to itself.
            ''' </summary>
            Sub New(trm_cod As String, trm_cod_me As String, p_dscpl As List(Of pdscpl))
                Me.trm_cod = trm_cod
                Me.trm_cod_me = trm_cod_me
                Me.p_dscpl = p_dscpl
            End Sub
        End Class

        ''' <summary>
        ''' Fourth level of the first tree: one code string, one integer and the list of pinstr
        ''' leaves beneath them.
        ''' </summary>
        Public Class pdscpl

#Region "VARIÁVEIS E PROPRIEDADES DE CLASSE"

            Private _cod_dscpl As String
            Public Property cod_dscpl() As String
                Get
                    Return _cod_dscpl
                End Get
                Set(ByVal value As String)
                    _cod_dscpl = value
                End Set
            End Property

            ''' <summary>
            ''' Being an Integer, nif_doc defaults to 0 rather than Nothing and holds at most
            ''' 2,147,483,647. A nine-digit value such as 123456789 fits, but any leading zero of a
            ''' digit string is lost once it is parsed into this field, so "007" is stored as 7.
            ''' </summary>
            Private _nif_doc As Integer
            Public Property nif_doc() As Integer
                Get
                    Return _nif_doc
                End Get
                Set(ByVal value As Integer)
                    _nif_doc = value
                End Set
            End Property

            Private _p_instr As List(Of pinstr)
            Public Property p_instr() As List(Of pinstr)
                Get
                    Return _p_instr
                End Get
                Set(ByVal value As List(Of pinstr))
                    _p_instr = value
                End Set
            End Property
#End Region

            Sub New(cod_dscpl As String, nif_doc As Integer, p_instr As List(Of pinstr))
                Me.cod_dscpl = cod_dscpl
                Me.nif_doc = nif_doc
                Me.p_instr = p_instr
            End Sub
        End Class

        ''' <summary>
        ''' Leaf of the first tree, with three strings and no further nesting. dt_instr is a String,
        ''' so no date format is enforced at this level.
        ''' </summary>
        Public Class pinstr

#Region "VARIÁVEIS E PROPRIEDADES DE CLASSE"
            Private _tp_instr As String
            Public Property tp_instr() As String
                Get
                    Return _tp_instr
                End Get
                Set(ByVal value As String)
                    _tp_instr = value
                End Set
            End Property

            Private _des_instr As String
            Public Property des_instr() As String
                Get
                    Return _des_instr
                End Get
                Set(ByVal value As String)
                    _des_instr = value
                End Set
            End Property

            Private _dt_instr As String
            Public Property dt_instr() As String
                Get
                    Return _dt_instr
                End Get
                Set(ByVal value As String)
                    _dt_instr = value
                End Set
            End Property
#End Region

            ''' <summary>
            ''' Sets all three properties in declaration order. Because every argument is a String,
            ''' swapping two of them still compiles.
            ''' </summary>
            Sub New(tp_instr As String, des_instr As String, dt_instr As String)
                Me.tp_instr = tp_instr
                Me.des_instr = des_instr
                Me.dt_instr = dt_instr
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' A pair of strings attached to a PAln through its p_dis list. A PAln may carry any number of
    ''' these, including none.
    ''' </summary>
    Public Class PDi

#Region "VARIÁVEIS E PROPRIEDADES DE CLASSE"

        Private _di As String
        Public Property di() As String
            Get
                Return _di
            End Get
            Set(ByVal value As String)
                _di = value
            End Set
        End Property

        Private _n_di As String
        Public Property n_di() As String
            Get
                Return _n_di
            End Get
            Set(ByVal value As String)
                _n_di = value
            End Set
        End Property
#End Region

        Sub New(di As String, ndi As String)
            Me.di = di
            ' Works without Me because the parameter is named ndi and so does not shadow the n_di
            ' property.
            n_di = ndi
        End Sub
    End Class

    ''' <summary>
    ''' Leaf of the second tree, reached through TrmPAlu.dscpls_trm. All five values are strings,
    ''' with no format rules applied.
    ''' </summary>
    Public Class DscplsTrm

#Region "VARIÁVEIS E PROPRIEDADES DE CLASSE"

        Private _cod_dscpl As String
        Public Property cod_dscpl() As String
            Get
                Return _cod_dscpl
            End Get
            Set(ByVal value As String)
                _cod_dscpl = value
            End Set
        End Property

        Private _dt_avrb As String
        Public Property dt_avrb() As String
            Get
                Return _dt_avrb
            End Get
            Set(ByVal value As String)
                _dt_avrb = value
            End Set
        End Property

        Private _tp_avrb As String
        Public Property tp_avrb() As String
            Get
                Return _tp_avrb
            End Get
            Set(ByVal value As String)
                _tp_avrb = value
            End Set
        End Property

        Private _param_misi As String
        Public Property param_misi() As String
            Get
                Return _param_misi
            End Get
            Set(ByVal value As String)
                _param_misi = value
            End Set
        End Property

        Private _formacao As String
        Public Property formacao() As String
            Get
                Return _formacao
            End Get
            Set(ByVal value As String)
                _formacao = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' The parameter names differ from the property names (for example paramMISI versus
        ''' param_misi), so the bare assignments reach the properties without Me. The fifth
        ''' argument, tipoFormacaoSecundario, is stored in formacao.
        ''' </summary>
        Sub New(coddscpl As String, dtavrb As String, tpavrb As String, paramMISI As String, tipoFormacaoSecundario As String)
            cod_dscpl = coddscpl
            dt_avrb = dtavrb
            tp_avrb = tpavrb
            param_misi = paramMISI
            formacao = tipoFormacaoSecundario
        End Sub
    End Class

    ''' <summary>
    ''' One entry of PAln.trm_p_alu. It holds strings describing the entry, an integer trm_ae and
    ''' the DscplsTrm list under it.
    ''' </summary>
    Public Class TrmPAlu

#Region "VARIÁVEIS E PROPRIEDADES DE CLASSE"

        Private _c_trm_sl As String
        Public Property c_trm_sl() As String
            Get
                Return _c_trm_sl
            End Get
            Set(ByVal value As String)
                _c_trm_sl = value
            End Set
        End Property

        Private _trm_ccl As String
        Public Property trm_ccl() As String
            Get
                Return _trm_ccl
            End Get
            Set(ByVal value As String)
                _trm_ccl = value
            End Set
        End Property

        Private _trm_mdl As String
        Public Property trm_mdl() As String
            Get
                Return _trm_mdl
            End Get
            Set(ByVal value As String)
                _trm_mdl = value
            End Set
        End Property

        Private _tp_trm_crs As String
        Public Property tp_trm_crs() As String
            Get
                Return _tp_trm_crs
            End Get
            Set(ByVal value As String)
                _tp_trm_crs = value
            End Set
        End Property

        Private _trm_cod_crs As String
        Public Property trm_cod_crs() As String
            Get
                Return _trm_cod_crs
            End Get
            Set(ByVal value As String)
                _trm_cod_crs = value
            End Set
        End Property

        ''' <summary>
        ''' An Integer, so trm_ae is 0 until it is set and cannot express "no value" the way
        ''' PAln.contato_ee can.
        ''' </summary>
        Private _trm_ae As Integer
        Public Property trm_ae() As Integer
            Get
                Return _trm_ae
            End Get
            Set(ByVal value As Integer)
                _trm_ae = value
            End Set
        End Property

        Private _dscpls_trm As List(Of DscplsTrm)
        Public Property dscpls_trm() As List(Of DscplsTrm)
            Get
                Return _dscpls_trm
            End Get
            Set(ByVal value As List(Of DscplsTrm))
                _dscpls_trm = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' tptrmcrs comes last even though tp_trm_crs is declared before trm_cod_crs. A call New
        ''' TrmPAlu(a, b, c, d, 1, lst, e) stores d in trm_cod_crs and e in tp_trm_crs. Both are
        ''' strings, so swapping them compiles without error.
        ''' </summary>
        Sub New(ctrmsl As String, trmccl As String, trmmdl As String, trmcodcrs As String, trmae As Integer, dscplstrm As List(Of DscplsTrm), tptrmcrs As String)
            c_trm_sl = ctrmsl
            trm_ccl = trmccl
            trm_mdl = trmmdl
            trm_cod_crs = trmcodcrs
            trm_ae = trmae
            dscpls_trm = dscplstrm
            tp_trm_crs = tptrmcrs
        End Sub
    End Class

    ''' <summary>
    ''' The largest record of the second tree: mostly flat string fields plus two child lists, p_dis
    ''' and trm_p_alu. Each PEsc groups any number of these records.
    ''' </summary>
    Public Class PAln

#Region "VARIÁVEIS E PROPRIEDADES DE CLASSE"

        Private _cod_al_me As String
        Public Property cod_al_me() As String
            Get
                Return _cod_al_me
            End Get
            Set(ByVal value As String)
                _cod_al_me = value
            End Set
        End Property

        Private _num_al_ext As String
        Public Property num_al_ext() As String
            Get
                Return _num_al_ext
            End Get
            Set(ByVal value As String)
                _num_al_ext = value
            End Set
        End Property

        Private _sit_esc As String
        Public Property sit_esc() As String
            Get
                Return _sit_esc
            End Get
            Set(ByVal value As String)
                _sit_esc = value
            End Set
        End Property

        Private _nome As String
        Public Property nome() As String
            Get
                Return _nome
            End Get
            Set(ByVal value As String)
                _nome = value
            End Set
        End Property

        Private _dt_nasc As String
        Public Property dt_nasc() As String
            Get
                Return _dt_nasc
            End Get
            Set(ByVal value As String)
                _dt_nasc = value
            End Set
        End Property

        Private _gen As String
        Public Property gen() As String
            Get
                Return _gen
            End Get
            Set(ByVal value As String)
                _gen = value
            End Set
        End Property

        Private _nac As String
        Public Property nac() As String
            Get
                Return _nac
            End Get
            Set(ByVal value As String)
                _nac = value
            End Set
        End Property

        Private _cp4 As String
        Public Property cp4() As String
            Get
                Return _cp4
            End Get
            Set(ByVal value As String)
                _cp4 = value
            End Set
        End Property

        Private _cp3 As String
        Public Property cp3() As String
            Get
                Return _cp3
            End Get
            Set(ByVal value As String)
                _cp3 = value
            End Set
        End Property

        Private _ite As String
        Public Property ite() As String
            Get
                Return _ite
            End Get
            Set(ByVal value As String)
                _ite = value
            End Set
        End Property

        Private _nee As String
        Public Property nee() As String
            Get
                Return _nee
            End Get
            Set(ByVal value As String)
                _nee = value
            End Set
        End Property

        Private _ase As String
        Public Property ase() As String
            Get
                Return _ase
            End Get
            Set(ByVal value As String)
                _ase = value
            End Set
        End Property

        Private _n_proc As String
        Public Property n_proc() As String
            Get
                Return _n_proc
            End Get
            Set(ByVal value As String)
                _n_proc = value
            End Set
        End Property

        Private _n_mtrc As String
        Public Property n_mtrc() As String
            Get
                Return _n_mtrc
            End Get
            Set(ByVal value As String)
                _n_mtrc = value
            End Set
        End Property

        ''' <summary>
        ''' Stores the caller's list reference unchanged. An empty list and Nothing are both
        ''' accepted and remain distinguishable.
        ''' </summary>
        Private _p_dis As List(Of PDi)
        Public Property p_dis() As List(Of PDi)
            Get
                Return _p_dis
            End Get
            Set(ByVal value As List(Of PDi))
                _p_dis = value
            End Set
        End Property

        Private _ccl As String
        Public Property ccl() As String
            Get
                Return _ccl
            End Get
            Set(ByVal value As String)
                _ccl = value
            End Set
        End Property

        Private _mdl As String
        Public Property mdl() As String
            Get
                Return _mdl
            End Get
            Set(ByVal value As String)
                _mdl = value
            End Set
        End Property

        Private _tp_crs As String
        Public Property tp_crs() As String
            Get
                Return _tp_crs
            End Get
            Set(ByVal value As String)
                _tp_crs = value
            End Set
        End Property

        Private _cod_crs As String
        Public Property cod_crs() As String
            Get
                Return _cod_crs
            End Get
            Set(ByVal value As String)
                _cod_crs = value
            End Set
        End Property

        ''' <summary>
        ''' Like TrmPAlu.trm_ae, ae is a plain Integer that defaults to 0, so 0 and "not given" look
        ''' the same.
        ''' </summary>
        Private _ae As Integer
        Public Property ae() As Integer
            Get
                Return _ae
            End Get
            Set(ByVal value As Integer)
                _ae = value
            End Set
        End Property

        Private _di_ee As String
        Public Property di_ee() As String
            Get
                Return _di_ee
            End Get
            Set(ByVal value As String)
                _di_ee = value
            End Set
        End Property

        Private _n_di_ee As String
        Public Property n_di_ee() As String
            Get
                Return _n_di_ee
            End Get
            Set(ByVal value As String)
                _n_di_ee = value
            End Set
        End Property

        ''' <summary>
        ''' Nullable(Of Integer), so unlike ae it can hold Nothing when no value exists. A value
        ''' parsed from a digit string drops leading zeros ("007" becomes 7), and anything above
        ''' 2,147,483,647 does not fit.
        ''' </summary>
        Private _contato_ee As Nullable(Of Integer)
        Public Property contato_ee() As Nullable(Of Integer)
            Get
                Return _contato_ee
            End Get
            Set(ByVal value As Nullable(Of Integer))
                _contato_ee = value
            End Set
        End Property

        Private _email_ee As String
        Public Property email_ee() As String
            Get
                Return _email_ee
            End Get
            Set(ByVal value As String)
                _email_ee = value
            End Set
        End Property

        Private _nif_ee As String
        Public Property nif_ee() As String
            Get
                Return _nif_ee
            End Get
            Set(ByVal value As String)
                _nif_ee = value
            End Set
        End Property

        ''' <summary>
        ''' Child list of TrmPAlu entries. Each entry carries its own DscplsTrm list, so this is the
        ''' deepest branch of the second tree.
        ''' </summary>
        Private _trm_p_alu As List(Of TrmPAlu)
        Public Property trm_p_alu() As List(Of TrmPAlu)
            Get
                Return _trm_p_alu
            End Get
            Set(ByVal value As List(Of TrmPAlu))
                _trm_p_alu = value
            End Set
        End Property
#End Region


        ''' <summary>
        ''' Takes 26 parameters and sets every one of the 26 properties, but in an order unlike the
        ''' declaration order: nome comes first, while cod_al_me, num_al_ext, sit_esc and tp_crs
        ''' come last, after trmpalu. Almost all are String, so a misplaced positional argument
        ''' compiles silently, and named arguments such as cod_al_me:=x avoid that.
        ''' </summary>
        Sub New(nome As String, dtnasc As String, gen As String, nac As String, cp4 As String, cp3 As String, ite As String, nee As String, ase As String, nproc As String, nmtrc As String, pdis As List(Of PDi), ccl As String, mdl As String, codcrs As String, ae As Integer, di_ee As String, n_di_ee As String, contato_ee As Nullable(Of Integer), email_ee As String, nif_ee As String, trmpalu As List(Of TrmPAlu), cod_al_me As String, num_al_ext As String, sit_esc As String, tp_crs As String)
            ' Me is required on these lines because parameters such as nome, gen and ccl carry the
            ' property names, and a bare assignment would write the parameter to itself.
            Me.cod_al_me = cod_al_me
            Me.num_al_ext = num_al_ext
            Me.nome = nome
            Me.dt_nasc = dtnasc
            Me.gen = gen
            Me.nac = nac
            Me.cp4 = cp4
            Me.cp3 = cp3
            Me.ite = ite
            Me.nee = nee
            Me.ase = ase
            Me.n_proc = nproc
            Me.n_mtrc = nmtrc
            Me.p_dis = pdis
            Me.ccl = ccl
            Me.mdl = mdl
            Me.cod_crs = codcrs
            Me.ae = ae
            Me.di_ee = di_ee
            Me.n_di_ee = n_di_ee
            Me.contato_ee = contato_ee
            Me.email_ee = email_ee
            Me.nif_ee = nif_ee
            Me.trm_p_alu = trmpalu
            Me.sit_esc = sit_esc
            Me.tp_crs = tp_crs
        End Sub
    End Class

    ''' <summary>
    ''' Namespace-level counterpart of JS_Instrumento.pesc, used by JS_Aluno. It groups the PAln
    ''' records under one esc string.
    ''' </summary>
    Public Class PEsc
#Region "VARIÁVEIS E PROPRIEDADES DE CLASSE"

        Private _esc As String
        Public Property esc() As String
            Get
                Return _esc
            End Get
            Set(ByVal value As String)
                _esc = value
            End Set
        End Property

        Private _p_alns As List(Of PAln)
        Public Property p_alns() As List(Of PAln)
            Get
                Return _p_alns
            End Get
            Set(ByVal value As List(Of PAln))
                _p_alns = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' The parameter palns differs from the property name p_alns, yet Me is still used, which
        ''' is harmless here.
        ''' </summary>
        Sub New(esc As String, palns As List(Of PAln))
            Me.esc = esc
            Me.p_alns = palns
        End Sub
    End Class

    ''' <summary>
    ''' Root of the second tree. It has the same five header strings as JS_Instrumento, but its
    ''' p_esc list holds the namespace-level PEsc rather than the nested pesc.
    ''' </summary>
    Public Class JS_Aluno

#Region "VARIÁVEIS E PROPRIEDADES DE CLASSE"

        Private _dt_ext As String
        Public Property dt_ext() As String
            Get
                Return _dt_ext
            End Get
            Set(ByVal value As String)
                _dt_ext = value
            End Set
        End Property

        Private _sw_ver As String
        Public Property sw_ver() As String
            Get
                Return _sw_ver
            End Get
            Set(ByVal value As String)
                _sw_ver = value
            End Set
        End Property

        Private _sw As String
        Public Property sw() As String
            Get
                Return _sw
            End Get
            Set(ByVal value As String)
                _sw = value
            End Set
        End Property

        Private _uo As String
        Public Property uo() As String
            Get
                Return _uo
            End Get
            Set(ByVal value As String)
                _uo = value
            End Set
        End Property

        Private _ano_let As String
        Public Property ano_let() As String
            Get
                Return _ano_let
            End Get
            Set(ByVal value As String)
                _ano_let = value
            End Set
        End Property

        ''' <summary>
        ''' Stores the caller's list of PEsc as given. The tree below it is not copied, so later
        ''' changes made through any shared child list are visible from this root.
        ''' </summary>
        Private _p_esc As List(Of PEsc)
        Public Property p_esc() As List(Of PEsc)
            Get
                Return _p_esc
            End Get
            Set(ByVal value As List(Of PEsc))
                _p_esc = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Takes sw last, after pesc, unlike JS_Instrumento. The parameter pesc differs from the
        ''' type PEsc only in case, which VB treats as the same identifier, so inside this body pesc
        ''' names the parameter, while the As clause still resolves to the type.
        ''' </summary>
        Sub New(dtext As String, swver As String, uo As String, anolet As String, pesc As List(Of PEsc), sw As String)
            Me.dt_ext = dtext
            Me.sw_ver = swver
            Me.uo = uo
            Me.sw = sw
            Me.ano_let = anolet
            Me.p_esc = pesc
        End Sub

    End Class

End Namespace
