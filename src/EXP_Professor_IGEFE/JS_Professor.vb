' Plain data holders for a teacher export: JS_Professor holds schools, each school its teachers
' keyed by nif, each teacher the teaching slots (PTl), and each slot the classes or rooms it
' covers. Every constructor just assigns its arguments with no checks, so Nothing lists and empty
' strings are stored as given, and lists are kept by reference, not copied. PEsc and PTrmSl share
' names with types in the other export namespaces but are separate types, so code that mixes them
' must qualify them.
Namespace EXP_Professor_IGEFE

    ''' <summary>
    ''' Classe que consubstancia um professor a lecionar uma turma
    ''' </summary>
    Public Class PTrmSl

        Public Property c_trm_sl As String
        Public Property trm_ccl As String
        Public Property trm_mdl As String
        Public Property trm_cod_crs As String
        ''' <summary>
        ''' trm_ae is an Integer here, while PAe.ae in the curricular plan export is a String, so
        ''' matching the two needs a conversion.
        ''' </summary>
        Public Property trm_ae As Integer

        Public Sub New(ByVal ctrmsl As String, ByVal trmccl As String, ByVal trmmdl As String, ByVal trmcodcrs As String, ByVal trmae As Integer)
            c_trm_sl = ctrmsl
            trm_ccl = trmccl
            trm_mdl = trmmdl
            trm_cod_crs = trmcodcrs
            trm_ae = trmae
        End Sub

    End Class

    ''' <summary>
    ''' Classe que consubstancia uma turma lecionada por um professor
    ''' </summary>
    Public Class PTl

        Public Property n_tl As Integer
        ''' <summary>
        ''' The brackets escape the VB keyword Let. In the constructor, Me. is needed because the
        ''' parameter of the same name hides the property.
        ''' </summary>
        Public Property [let] As String
        Public Property cod_dscpl As String
        Public Property param_misi As String
        Public Property formacao As String
        ''' <summary>
        ''' dt_inicio and dt_fim are kept as text and never parsed here, so their format is whatever
        ''' the caller supplies.
        ''' </summary>
        Public Property dt_inicio As String
        Public Property dt_fim As String
        Public Property p_trm_sl As List(Of PTrmSl)

        ''' <summary>
        ''' Arguments do not follow the property order: paramMISI and tipoFormacaoSecundario come
        ''' last, after ptrmsl. Because they are strings like coddscpl and the dates, a swapped call
        ''' still compiles.
        ''' </summary>
        Public Sub New(ByVal ntl As Integer, ByVal [let] As String, ByVal coddscpl As String, ByVal dtinicio As String, ByVal dtfim As String, ByVal ptrmsl As List(Of PTrmSl), ByVal paramMISI As String, ByVal tipoFormacaoSecundario As String)
            n_tl = ntl
            Me.let = [let]
            cod_dscpl = coddscpl
            dt_inicio = dtinicio
            dt_fim = dtfim
            p_trm_sl = ptrmsl
            param_misi = paramMISI
            formacao = tipoFormacaoSecundario
        End Sub

    End Class

    ''' <summary>
    ''' Classe que consubstancia um professor
    ''' </summary>
    Public Class PPrf

        Public Property nif As String
        Public Property p_tls As List(Of PTl)

        Public Sub New(ByVal nif As String, ByVal ptls As List(Of PTl))
            Me.nif = nif
            p_tls = ptls
        End Sub

    End Class

    ''' <summary>
    ''' Classe que consubstancia uma escola
    ''' </summary>
    Public Class PEsc

        Public Property esc As String
        Public Property p_prfs As List(Of PPrf)

        Public Sub New(ByVal esc As String, ByVal pprfs As List(Of PPrf))
            Me.esc = esc
            p_prfs = pprfs
        End Sub


    End Class

    ''' <summary>
    ''' Classe que consubstancia um ficheiro JSON de professor
    ''' </summary>
    Public Class JS_Professor

        Public Property dt_ext As String
        Public Property sw_ver As String
        Public Property uo As String
        Public Property ano_let As String
        Public Property p_esc As List(Of PEsc)

        Public Sub New(ByVal dtext As String, ByVal swver As String, ByVal uo As String, ByVal anolet As String, ByVal pesc As List(Of PEsc))
            dt_ext = dtext
            sw_ver = swver
            Me.uo = uo
            ano_let = anolet
            p_esc = pesc
        End Sub

    End Class

End Namespace
