Imports System
Imports System.Collections.Generic




Namespace EXP_Aluno_IGEFE
Partial Public Class JS_Aulas_v2

    ''' <summary>
    ''' Newtonsoft.Json takes these property names as the JSON keys by default, so renaming one
    ''' changes the exported field name.
    ''' </summary>
    Public Property dt_ext As String
    Public Property sw As String
    Public Property sw_ver As String
    Public Property uo As String
    Public Property ano_let As String
    ''' <summary>
    ''' Unlike ano_let, the month is stored as a number.
    ''' </summary>
    Public Property mes As Integer
    ''' <summary>
    ''' One entry per school, and each entry holds that school's lessons for the month.
    ''' </summary>
    Public Property p_esc As List(Of PEsc_v2)

    ''' <summary>
    ''' The list is kept by reference, so schools added to it after construction still end up in the
    ''' export.
    ''' </summary>
    Public Sub New(ByVal dt_ext As String, ByVal sw As String, ByVal sw_ver As String, ByVal uo As String, ByVal ano_let As String, ByVal mes As Integer, ByVal p_esc As List(Of PEsc_v2))
        Me.dt_ext = dt_ext
        Me.sw = sw
        Me.sw_ver = sw_ver
        Me.uo = uo
        Me.ano_let = ano_let
        Me.p_esc = p_esc
        Me.mes = mes
    End Sub



#Region "JS_Aulas_v1"
    Partial Public Class PAula_v2

        ''' <summary>
        ''' The lists are stored as given and never sorted, so the caller must already have p_trm,
        ''' p_doc and p_sum in ascending order.
        ''' </summary>
        Public Sub New(ByVal cod_dscpl As String, ByVal param_dscpl As String, ByVal formacao As String, ByVal dt_aula As String, ByVal dur_aula As Integer, ByVal p_trm As List(Of PTrm_v2), ByVal p_doc As List(Of PDoc_v2), ByVal p_sum As List(Of PSum_v2), ByVal doc_atrib As String)
            ' Passes Nothing for p_alns, so a lesson built with this overload carries no student
            ' attendance list, not an empty one.
            Me.New(cod_dscpl, param_dscpl, formacao, dt_aula, dur_aula, p_trm, p_doc, p_sum, Nothing, doc_atrib)
        End Sub
        ''' <summary>
        ''' Stores references to the caller's lists, not copies, so changing a list after
        ''' construction changes what this lesson exports.
        ''' </summary>
        Public Sub New(ByVal cod_dscpl As String, ByVal param_dscpl As String, ByVal formacao As String, ByVal dt_aula As String, ByVal dur_aula As Integer, ByVal p_trm As List(Of PTrm_v2), ByVal p_doc As List(Of PDoc_v2), ByVal p_sum As List(Of PSum_v2), ByVal p_alns As List(Of PAln_v2), ByVal doc_atrib As String)
            Me.cod_dscpl = cod_dscpl
            Me.param_dscpl = param_dscpl
            Me.formacao = formacao
            Me.dt_aula = dt_aula
            Me.dur_aula = dur_aula
            Me.p_doc = p_doc
            Me.p_sum = p_sum
            Me.p_alns = p_alns
            Me.p_trm = p_trm
            Me.doc_atrib = doc_atrib

        End Sub

    End Class

    Partial Public Class PAln_v2

        ''' <summary>
        ''' Nothing here checks the values, so the caller must fill tp_falta and just_falta whenever
        ''' alu_pres marks an absence.
        ''' </summary>
        Public Sub New(ByVal cod_al_me As String, ByVal alu_pres As String, ByVal tp_falta As String, ByVal just_falta As String)
            Me.cod_al_me = cod_al_me
            Me.alu_pres = alu_pres
            Me.tp_falta = tp_falta
            Me.just_falta = just_falta

        End Sub

    End Class

    Partial Public Class PEsc_v2

        Public Sub New(ByVal esc As String, ByVal p_aula As List(Of PAula_v2))
            Me.esc = esc
            Me.p_aula = p_aula

        End Sub

    End Class

    Partial Public Class PSum_v2

        Public Sub New(ByVal desc_sum As String, ByVal obs_sum As String)
            Me.desc_sum = desc_sum
            Me.obs_sum = obs_sum

        End Sub

    End Class

    Partial Public Class PTrm_v2

        ''' <summary>
        ''' Stored as given, so the caller must keep the list of class groups in ascending order.
        ''' </summary>
        Public Sub New(ByVal trm_cod As String, ByVal trm_cod_me As String)
            Me.trm_cod = trm_cod
            Me.trm_cod_me = trm_cod_me

        End Sub

    End Class

    Partial Public Class PDoc_v2

        ''' <summary>
        ''' Stored as given, so the caller must keep the list of teachers in ascending order.
        ''' </summary>
        Public Sub New(ByVal nif_doc As Integer, ByVal nome_doc As String, ByVal min_doc As Integer)
            Me.nif_doc = nif_doc
            Me.nome_doc = nome_doc
            Me.min_doc = min_doc

        End Sub

    End Class
#End Region



#Region "JS_Aulas_v2"
    Partial Public Class PAula_v2
        ''' <summary>
        ''' Identificação do código da disciplina ou módulo relativo ao programa da disciplina daquele aluno/turma.
        ''' </summary>
        Public Property cod_dscpl As String

        ''' <summary>
        ''' Parâmetro a ESTUDO - AINDA NÃO VALIDADO
        ''' </summary>
        Public Property param_dscpl As String

        ''' <summary>
        ''' Deve-se preencher com “D” ou “F” ou “T”. 
        ''' D=Dentro do Progamar (Programada)
        ''' F=Fora do Programar (Não-Programada)
        ''' T=Fora Atividade Programar (Não-Programada) 
        ''' </summary>
        Public Property formacao As String

        ''' <summary>
        ''' Identificação da data para a aula  dada.
        ''' </summary>
        Public Property dt_aula As String

        ''' <summary>
        ''' Identificação da duração da aula (exemplo -3 em vez de 180 minutos)
        ''' </summary>
        Public Property dur_aula As Integer


        Public Property doc_atrib As String

        ' Alteração 4.6 AulasV2 - elementos associados a PAln, no Aula_v2
        Public Property p_alns As List(Of PAln_v2)
        ''' <summary>
        ''' Identificação do(s) número(s) interno da turma a que acumula a aula. Devem ser colocados por ordem crescente.
        ''' </summary>
        Public Property p_trm As List(Of PTrm_v2)
        ''' <summary>
        ''' Identificação do(s) número(s) interno(s) do(s) docente(s). Devem ser colocados por ordem crescente.
        ''' </summary>
        Public Property p_doc As List(Of PDoc_v2)
        ''' <summary>
        ''' Identificação da(s) opçõa(s) de sumário. Devem ser colocados por ordem crescente.
        ''' </summary>
        Public Property p_sum As List(Of PSum_v2)
    End Class

    Partial Public Class PAln_v2
        ''' <summary>
        ''' Identificação do código interno do aluno.
        ''' </summary>
        Public Property cod_al_me As String
        ''' <summary>
        ''' - default Preencher com “S” ou “F” ou “FJ”.
        ''' S=Presente em Aula
        ''' F=Ausente em Aula 
        ''' FJ=Ausente em Aula Justificado.
        ''' </summary>
        Public Property alu_pres As String
        ''' <summary>
        '''     Este campo é de preenchimento obrigatório se o campo da presente
        '''     tenha sido preenchido com A.Tabela de código de validação está
        '''     inserido no anexo5
        ''' - Preencher os codificadores indicados na tabela do anexo tabelas de apoio. (Codto)
        ''' </summary>
        Public Property tp_falta As String
        ''' <summary>
        ''' Este campo é de preenchimento obrigatório se o campo da presente
        ''' tenha sido preenchido com A.
        ''' </summary>
        Public Property just_falta As String
    End Class


    Partial Public Class PEsc_v2
        ''' <summary>
        ''' Identificação do código da escola.
        ''' </summary>
        Public Property esc As String
        ''' <summary>
        ''' This list is not copied, and each entry is one lesson given at this school.
        ''' </summary>
        Public Property p_aula As List(Of PAula_v2)
    End Class

    Partial Public Class PSum_v2
        ''' <summary>
        ''' Descrição do sumário.
        ''' </summary>
        Public Property desc_sum As String
        Public Property obs_sum As String
    End Class

    Partial Public Class PTrm_v2
        ''' <summary>
        ''' Identificação do(s) número(s) interno da turma a que acumula a aula. Devem ser colocados por ordem crescente.
        ''' </summary>
        Public Property trm_cod As String
        ''' <summary>
        ''' Identificação do(s) número(s) interno da mesma na escola. Devem ser colocados por ordem crescente.
        ''' </summary>
        Public Property trm_cod_me As String
    End Class


    Partial Public Class PDoc_v2
        ''' <summary>
        ''' (Converter para Texto)
        '''     Identificação do(s) número(s) fiscal(ais) do(s) docente(s). Devem
        '''     ser colocados por ordem crescente.
        ''' </summary>
        Public Property nif_doc As Integer
        ''' <summary>
        ''' Nome do docente.
        ''' </summary>
        Public Property nome_doc As String
        ''' <summary>
        ''' Identificação do número do ministério.
        ''' </summary>
        Public Property min_doc As Integer

    End Class
#End Region


End Class

End Namespace
