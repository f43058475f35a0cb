' Plain data shapes with no behaviour of their own. OutClass carries header strings and a list of
' PAln records, and each PAln carries personal fields and a list of PDi pairs, so the data nests
' three levels deep. InClass holds ws_ header values and a list of Aluno rows. ErrorClass holds
' ws_ header values and a list of nested ErrorType code-and-message pairs. Nothing here validates
' or converts any value.
Namespace EXP_Aluno_IGEFE_Preparacao
    Public Class PDi
        Public Property di As String
        Public Property n_di As String

        ''' <summary>
        ''' PDi, PAln and OutClass have only constructors that require every value, so they cannot
        ''' be built empty and filled in later.
        ''' </summary>
        Public Sub New(di As String, n_di As String)
            Me.di = di
            Me.n_di = n_di
        End Sub
    End Class

    Public Class PAln
        Public Property cod_al_me As String
        Public Property num_al_ext As String
        Public Property nome As String
        Public Property dt_nasc As String
        Public Property gen As String
        Public Property nac As String
        Public Property cp4 As String
        Public Property cp3 As String
        ''' <summary>
        ''' The list passed to the constructor is stored by reference, so later changes to the
        ''' caller's list show up here.
        ''' </summary>
        Public Property p_dis As List(Of PDi)

        Public Sub New(cod_al_me As String, num_al_ext As String, nome As String, dt_nasc As String, gen As String, nac As String, cp4 As String, cp3 As String, p_dis As List(Of PDi))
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

    ''' <summary>
    ''' Unlike the other classes, OutClass exposes public fields rather than properties.
    ''' </summary>
    Public Class OutClass
        Public dt_ext As String
        Public sw_ver As String
        Public uo As String
        Public ano_let As String
        Public p_alns As List(Of PAln)

        Public Sub New(dt_ext As String, sw_ver As String, uo As String, ano_let As String, p_alns As List(Of PAln))
            Me.dt_ext = dt_ext
            Me.sw_ver = sw_ver
            Me.uo = uo
            Me.ano_let = ano_let
            Me.p_alns = p_alns
        End Sub
    End Class

    ''' <summary>
    ''' Aluno, InClass and ErrorClass declare no constructor and get the implicit parameterless one,
    ''' so every member starts as Nothing or 0 until it is set.
    ''' </summary>
    Public Class Aluno
        Public Property seq As Integer
        Public Property num_al_ext As String
        Public Property nome As String
        Public Property res As Integer
        Public Property cod_al_me As String
        Public Property msg1 As String
    End Class
    Public Class InClass
        Public Property ws_id As String
        Public Property ws_name As String
        Public Property ws_version As String
        Public Property ws_date_stamp As String
        ''' <summary>
        ''' The type name matches the Aluno class, because Visual Basic ignores case.
        ''' </summary>
        Public Property alunos As List(Of aluno)

    End Class
    Public Class ErrorClass
        Public Property ws_id As Integer
        Public Property ws_name As Integer
        Public Property ws_version As Integer
        Public Property ws_date_stamp As Integer
        Public Property messages As List(Of ErrorType)

        ''' <summary>
        ''' Being nested, this type is named ErrorClass.ErrorType from outside ErrorClass.
        ''' </summary>
        Public Class ErrorType
            Public Property cod_msg As String
            Public Property msg As String
        End Class
    End Class
End Namespace
