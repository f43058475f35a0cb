' Plain data for a classes-and-rooms export: JS_TurmaSala holds schools, each school its classes
' or rooms (PTrmSl), and each of those the subjects taught with their duration. Constructors only
' assign their arguments, without validation or copying of the lists. PDscpl, PTrmSl and PEsc are
' distinct from the same-named types in the other export namespaces.
Namespace EXP_TurmaSala_IGEFE

    ''' <summary>
    ''' Classe que consubstancia uma disciplina lecionada numa turma ou sala
    ''' </summary>
    Public Class PDscpl

        Public Property cod_dscpl As String
        Public Property param_misi As String
        Public Property formacao As String
        ''' <summary>
        ''' dis_drc_tl is a Double while the class-level drc_tl is an Integer, so a subject duration
        ''' can hold fractions that the class total cannot.
        ''' </summary>
        Public Property dis_drc_tl As Double

        ''' <summary>
        ''' Argument order differs from property order: the Double duration comes second, before the
        ''' two string codes.
        ''' </summary>
        Public Sub New(ByVal coddscpl As String, ByVal disdrctl As Double, ByVal paramMISI As String, ByVal tipoFormacaoSecundario As String)
            cod_dscpl = coddscpl
            dis_drc_tl = disdrctl
            param_misi = paramMISI
            formacao = tipoFormacaoSecundario
        End Sub

    End Class

    ''' <summary>
    ''' Classe que consubstancia uma turma ou sala
    ''' </summary>
    Public Class PTrmSl

        Public Property c_trm_sl As String
        Public Property des As String
        Public Property ccl As String
        Public Property [mod] As String
        Public Property cod_crs As String
        Public Property ano_esc As Integer
        Public Property rgm As String
        Public Property drc_tl As Integer
        Public Property p_dscpls As List(Of PDscpl)

        ''' <summary>
        ''' anoesc and drctl are both Integers, and ccl, [mod] and codcrs are consecutive strings,
        ''' so swapping any of them still compiles without error.
        ''' </summary>
        Public Sub New(ByVal ctrmsl As String, ByVal des As String, ByVal ccl As String, ByVal [mod] As String, ByVal codcrs As String, ByVal anoesc As Integer, ByVal rgm As String, ByVal drctl As Integer, ByVal pdscpls As List(Of PDscpl))
            c_trm_sl = ctrmsl
            Me.des = des
            Me.ccl = ccl
            Me.mod = [mod]
            cod_crs = codcrs
            ano_esc = anoesc
            Me.rgm = rgm
            drc_tl = drctl
            p_dscpls = pdscpls
        End Sub

    End Class

    ''' <summary>
    ''' Classe que consubstancia uma escola 
    ''' </summary>
    Public Class PEsc

        Public Property esc As String
        Public Property p_trm_sl As List(Of PTrmSl)

        Public Sub New(ByVal esc As String, ByVal ptrmsl As List(Of PTrmSl))
            Me.esc = esc
            p_trm_sl = ptrmsl
        End Sub

    End Class

    ''' <summary>
    ''' Classe que consubstancia um ficheiro JSON de turmas e salas
    ''' </summary>
    Public Class JS_TurmaSala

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
