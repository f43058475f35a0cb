Namespace EXP_PlanoCurricular_IGEFE

    ''' <summary>
    ''' Classe que consubstancia um Plano Curricular
    ''' </summary>
    Public Class PCr

        ''' <summary>
        ''' Newtonsoft.Json uses property names as JSON keys by default, so renaming a property
        ''' changes the exported field.
        ''' </summary>
        Public Property cod_crs As String
        Public Property des_crs As String

        Public Sub New(ByVal codcrs As String, ByVal descrs As String)
            cod_crs = codcrs
            des_crs = descrs
        End Sub

    End Class

    ''' <summary>
    ''' Classe que consubstancia uma Classe
    ''' </summary>
    Public Class PCcl

        Public Property ccl As String
        ''' <summary>
        ''' Mod is a Visual Basic keyword, so the name is bracketed; the property, and so the key,
        ''' is still mod.
        ''' </summary>
        Public Property [mod] As String
        ''' <summary>
        ''' The constructor stores the caller's list by reference without copying it, so later
        ''' changes to that list appear in the export.
        ''' </summary>
        Public Property p_crs As List(Of PCr)


        Public Sub New(ByVal ccl As String, ByVal [mod] As String, ByVal pcrs As List(Of PCr))
            Me.ccl = ccl
            Me.mod = [mod]
            p_crs = pcrs
        End Sub

    End Class

    ''' <summary>
    ''' Clase que consubstancia uma disciplina, como é apresentada no plano curricular
    ''' </summary>
    Public Class PDscpl

        Public Property cod_dscpl As String
        Public Property des_dscpl As String
        Public Property param_misi As String
        Public Property formacao As String


        ''' <summary>
        ''' All four are strings, so a swapped call still compiles.
        ''' </summary>
        Public Sub New(ByVal coddscpl As String, ByVal desdscpl As String, ByVal paramMISI As String, ByVal tipoFormacaoSecundario As String)
            cod_dscpl = coddscpl
            des_dscpl = desdscpl
            param_misi = paramMISI
            formacao = tipoFormacaoSecundario
        End Sub

    End Class

    ''' <summary>
    ''' Classe que consubstancia uma disciplina que tem uma relação com um plano curricular
    ''' </summary>
    Public Class DscplsPCr

        Public Property cod_dscpl As String
        Public Property tp_dscpl As Integer

        Public Sub New(ByVal coddscpl As String, ByVal tpdscpl As Integer)
            cod_dscpl = coddscpl
            tp_dscpl = tpdscpl
        End Sub

    End Class

    ''' <summary>
    ''' Clase que consubstancia a definicção associada a um plano curricular
    ''' </summary>
    Public Class PAe

        Public Property ae As String
        Public Property dscpls_p_crs As List(Of DscplsPCr)

        Public Sub New(ByVal ae As String, ByVal dscplspcrs As List(Of DscplsPCr))
            Me.ae = ae
            dscpls_p_crs = dscplspcrs
        End Sub


    End Class

    ''' <summary>
    ''' Clase que consubstancia as diciplinas de um curso
    ''' </summary>
    Public Class CrsDscpl

        Public Property ccl As String
        Public Property [mod] As String
        Public Property cod_crs As String
        Public Property p_ae As List(Of PAe)

        Public Sub New(ByVal ccl As String, ByVal [mod] As String, ByVal codcrs As String, ByVal pae As List(Of PAe))
            Me.ccl = ccl
            Me.mod = [mod]
            cod_crs = codcrs
            p_ae = pae
        End Sub


    End Class

    ''' <summary>
    ''' Classe que consubstancia as informações de uma escola
    ''' </summary>
    Public Class PEsc

        ''' <summary>
        ''' This PEsc is a different type from the PEsc classes in the teacher and class exports.
        ''' Code that imports more than one of these namespaces must qualify the name.
        ''' </summary>
        Public Property esc As String
        Public Property p_ccl As List(Of PCcl)
        Public Property p_dscpls As List(Of PDscpl)
        Public Property crs_dscpls As List(Of CrsDscpl)

        Public Sub New(ByVal esc As String, ByVal pccl As List(Of PCcl), ByVal pdscpls As List(Of PDscpl), crsdscpls As List(Of CrsDscpl))
            Me.esc = esc
            p_ccl = pccl
            p_dscpls = pdscpls
            crs_dscpls = crsdscpls
        End Sub

    End Class

    ''' <summary>
    ''' Classe que consubstancia um ficheiro JSON de plano curricular
    ''' </summary>
    Public Class JS_PlanoCurricular

        ''' <summary>
        ''' The extraction date is held as text, so the serializer writes it unchanged and the
        ''' caller decides its format.
        ''' </summary>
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
