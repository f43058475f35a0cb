Public Class IGEFEAlunosConfig
    Private Const ModelPersistenceKey As String = "IGEFE_Config"

    Public Class DadosConfig
        Public Property PermEnvioFinalistas As Boolean
    End Class

    ''' <summary>
    ''' Returns the stored settings, or a new instance whose flag defaults to False when nothing is
    ''' stored; that new instance is not saved here.
    ''' </summary>
    Public Shared Function GetConfig(ByVal UtilizadorLOG As String, ByVal IP As String) As DadosConfig
        Return GetConfigOrNew(UtilizadorLOG, IP)
    End Function

    Public Shared Sub SetConfig(ByVal permEnvioFinalistas As Boolean, ByVal UtilizadorLOG As String, ByVal IP As String)
        ' The current value is loaded first so the private overload can compare old and new; e.g.
        ' stored True, new False writes a log entry "Autorizou: False".
        SetConfig(GetConfigOrNew(UtilizadorLOG, IP), permEnvioFinalistas, UtilizadorLOG, IP)
    End Sub

    Private Shared Sub SetConfig(ByVal cfig As DadosConfig, ByVal permEnvioFinalistas As Boolean, ByVal UtilizadorLOG As String, ByVal IP As String)
        ' Must be computed before the assignment below, otherwise both sides would always match
        ' and no change would ever be logged.
        Dim LogUpd As Boolean = Not cfig.PermEnvioFinalistas = permEnvioFinalistas
        cfig.PermEnvioFinalistas = permEnvioFinalistas

        ' Saved on every call, even when the value is unchanged.
        InovarServices.NewModelPersistence.SerializeModel(Of DadosConfig)(cfig, ModelPersistenceKey)
        If LogUpd Then
            Dim ls = New InovarServices.EnsinoBasico.LogService(UtilizadorLOG, IP)
            ls.SetLog("AUTORIZACAO ENVIO FINALISTAS SECUNDARIO AO IGEFE", "Autorizou: " & permEnvioFinalistas, Nothing, "")
        End If
    End Sub

    Private Shared Function GetConfigOrNew(ByVal UtilizadorLOG As String, ByVal IP As String) As DadosConfig
        Dim cfig As DadosConfig = InovarServices.NewModelPersistence.DeSerializeModel(Of DadosConfig)(ModelPersistenceKey)
        If cfig Is Nothing Then
            cfig = New DadosConfig()
        Else
            If (cfig.PermEnvioFinalistas) Then
                ' Passing the value it already holds writes no log entry; the settings are only
                ' saved again.
                SetConfig(cfig, True, UtilizadorLOG, IP) 'Há dados antigos. Reset aos dados antigos
            End If
        End If
        Return cfig
    End Function
End Class
