Namespace EXP_Aluno_IGEFE
''' <summary>
''' One exported pupil. cod_al_me must be unique in the file, but nothing here checks for
''' duplicates.
''' </summary>
Public Class PAln_v2
    Public Property cod_al_me As String         ' ATRIBUTO p_aln/@cod_al_me  ; CHAVE UNIVOCA DO ALUNO (DtMatriculas.codigo_matricula_al)
    Public Property num_al_ext As String
    Public Property nome As String              ' ATRIBUTO p_aln/@nome ; 
    Public Property dt_nasc As String           ' ATRIBUTO p_aln/@dt_nasc ; yyyy-MM-dd (*1)
    Public Property sexo As String              ' ATRIBUTO p_aln/@sexo ; M ou F TEM DE SER PREENCHIDO OBRIGATORIAMENTE!
    Public Property pais_nasc As String         ' ATRIBUTO p_aln/@pais_nasc ; OBRIGATORIO – PREENCHER (*2)
    Public Property nac As String               ' ATRIBUTO p_aln/@nac ; OBRIGATORIO - PREENCHER (*2)
    ''' <summary>
    ''' This is a String, not a Boolean, so the exact text the caller passes is what gets exported.
    ''' </summary>
    Public Property anonimizacao As String       ' NÃO PODE DIVULGAR O NOME

    Public Property p_dis As List(Of PDi_v2)
    Public Property p_ee As List(Of PEe_v2)
    Public Property p_mor As List(Of PMor_v2)
    Public Property p_con As List(Of PCon_v2)

    ''' <summary>
    ''' The four lists are kept by reference, not copied.
    ''' </summary>
    Public Sub New(ByVal cod_al_me As String, ByVal num_al_ext As String, ByVal nome As String, ByVal dt_nasc As String, ByVal sexo As String,
                   ByVal pais_nasc As String, ByVal nac As String, ByVal anonimiz As String, ByVal p_dis As List(Of PDi_v2),
                   ByVal p_ee As List(Of PEe_v2), ByVal p_mor As List(Of PMor_v2), ByVal p_con As List(Of PCon_v2))
        Me.cod_al_me = cod_al_me
        Me.nome = nome
        Me.dt_nasc = dt_nasc
        Me.sexo = sexo
        Me.pais_nasc = pais_nasc
        Me.nac = nac
        Me.num_al_ext = num_al_ext
        Me.p_dis = p_dis
        Me.p_ee = p_ee
        Me.p_mor = p_mor
        Me.p_con = p_con
        anonimizacao = anonimiz ' Se no ficheiro anterior o aluno estava anonimizado e neste vem com o seu nome, então tem de ser enviado FALSE
    End Sub
End Class
End Namespace
