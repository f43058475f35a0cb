' Models one p_ee record, a guardian of a student, held in the p_ee list of PAln_v2. It has text
' attributes plus four child lists for documents, addresses, contacts and p_cns_ee records. The
' constructor only assigns its arguments, so an instance is filled in a single call. Nothing here
' checks dates, the sexo_ee value or list contents.
Namespace EXP_Aluno_IGEFE
Public Class PEe_v2

    Public Property nome_ee As String      ' ATRIBUTO p_ee/@nome_ee ; 
    Public Property dt_nasc_ee As String   ' ATRIBUTO p_ee/@dt_nasc_ee   
    Public Property sexo_ee As String      ' ATRIBUTO p_ee/@sexo_ee   
    Public Property pais_nasc_ee As String ' ATRIBUTO p_ee/@pais_nasc_ee
    Public Property nac_ee As String       ' ATRIBUTO p_ee/@nac_ee   
    Public Property dt_ini_ee As String    ' ATRIBUTO p_ee/@dt_ini_ee   
    Public Property dt_fim_ee As String    ' ATRIBUTO p_ee/@dt_fim_ee   
    Public Property tp_rel_ee As String    ' ATRIBUTO p_ee/@tp_rel_ee   
    Public Property enq_rel_ee As String   ' ATRIBUTO p_ee/@enq_rel_ee   

    Public Property p_dis_ee As List(Of PDisEe_v2)
    Public Property p_mor_ee As List(Of PMorEe_v2)
    Public Property p_con_ee As List(Of PConEe_v2)
    Public Property p_cns_ee As List(Of PCnsEe_v2)

    Public Sub New(ByVal nome_ee As String, ByVal dt_nasc_ee As String, ByVal sexo_ee As String, ByVal pais_nasc_ee As String,
                   ByVal nac_ee As String, ByVal dt_ini_ee As String, ByVal dt_fim_ee As String, ByVal tp_rel_ee As String,
                   ByVal enq_rel_ee As String,
                   ByVal p_dis_ee As List(Of PDisEe_v2),
                   ByVal p_mor_ee As List(Of PMorEe_v2),
                   ByVal p_con_ee As List(Of PConEe_v2),
                   ByVal p_cns_ee As List(Of PCnsEe_v2))

        Me.nome_ee = nome_ee
        Me.dt_nasc_ee = dt_nasc_ee
        Me.sexo_ee = sexo_ee
        Me.pais_nasc_ee = pais_nasc_ee
        Me.nac_ee = nac_ee
        Me.dt_ini_ee = dt_ini_ee
        Me.dt_fim_ee = dt_fim_ee
        Me.tp_rel_ee = tp_rel_ee
        Me.enq_rel_ee = enq_rel_ee

        ' The four lists are stored by reference, so later changes the caller makes to a list show
        ' through this object. A Nothing argument leaves that property Nothing rather than an
        ' empty list.
        Me.p_dis_ee = p_dis_ee
        Me.p_mor_ee = p_mor_ee
        Me.p_con_ee = p_con_ee
        Me.p_cns_ee = p_cns_ee
    End Sub
End Class
End Namespace
