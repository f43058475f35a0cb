' Stand-in for InovarServices.NewModelPersistence and ValidationResult: settings models kept as
' JSON under a key (D_ModelPersistence in the regular database), and the outcome of an operation.
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions.Data

Namespace InovarServices

    Public Class NewModelPersistence

        ''' <summary>Stores the model under key, replacing what was stored there.</summary>
        Public Shared Sub SerializeModel(Of T)(model As T, key As String)
            SQL.X(BdItem.Regular, "insert into D_ModelPersistence (Chave, Modelo, ModifiedOn) values (@chave, @modelo, now()) " &
                  "on conflict (Chave) do update set Modelo = excluded.Modelo, ModifiedOn = excluded.ModifiedOn",
                  SQL.Parameter("chave", key), SQL.Parameter("modelo", ServiceStack.Text.JsonSerializer.SerializeToString(model)))
        End Sub

        ''' <summary>The model stored under key; Nothing when there is none.</summary>
        Public Shared Function DeSerializeModel(Of T)(key As String) As T
            Dim json = SQL.Q(BdItem.Regular, "select Modelo from D_ModelPersistence where Chave = @chave", SQL.Parameter("chave", key)).FirstCell("")
            Return If(json = "", Nothing, ServiceStack.Text.JsonSerializer.DeserializeFromString(Of T)(json))
        End Function

    End Class

    Public Class ValidationResult
        Public Property IsValid As Boolean
        Public Property Message As String

        Public Sub New(isValid As Boolean, message As String)
            Me.IsValid = isValid
            Me.Message = message
        End Sub
    End Class

End Namespace
