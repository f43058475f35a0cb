' Stand-in for the models of IgefeLIB, the system's client library of the IGEFE web service: the
' result of a file sent (Resultado, RespostaEnvio) and the secondary finalists file.
Namespace IgefeLIB.Models

    ''' <summary>The outcome of a file sent: whether the service accepted the call, and its reply.</summary>
    Public Class Resultado(Of T)
        Public Property Success As Boolean
        Public Property Msg As String
    End Class

    ''' <summary>The service's reply to a file sent (the type argument of Resultado).</summary>
    Public Class RespostaEnvio
    End Class

    ''' <summary>
    ''' The secondary finalists file: the extraction header, then per school the IGEFE code of each
    ''' finalist and whether they concluded the course.
    ''' </summary>
    Public Class AlunosFinalistas
        Public Property dt_ext As String
        Public Property sw As String
        Public Property sw_ver As String
        Public Property uo As String
        Public Property ano_let As String
        Public Property p_esc As List(Of PEsc)

        Public Sub New(data As Date, sw_ver As String, sw As String, uo As String, ano_let As String, p_esc As List(Of PEsc))
            dt_ext = data.ToString("ddMMyyyy")
            Me.sw = sw
            Me.sw_ver = sw_ver
            Me.uo = uo
            Me.ano_let = ano_let
            Me.p_esc = p_esc
        End Sub

        Public Class PEsc
            Public Property esc As String
            Public Property p_alns As List(Of PAln)
        End Class

        Public Class PAln
            Public Property cod_al_me As String
            Public Property concluiu As Boolean

            Public Sub New(cod_al_me As String, concluiu As Boolean)
                Me.cod_al_me = cod_al_me
                Me.concluiu = concluiu
            End Sub
        End Class
    End Class

End Namespace
