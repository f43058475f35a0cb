' Stand-in for InovarServices.EnsinoBasico: the users' action log (D_Log in the regular database)
' and the helpers of the regular application that the library calls.
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]

Namespace InovarServices.EnsinoBasico

    Public Class LogService
        Private ReadOnly utilizador As String
        Private ReadOnly ip As String

        Public Sub New(utilizador As String, ip As String)
            Me.utilizador = utilizador
            Me.ip = ip
        End Sub

        ''' <summary>Writes one log row: the action, its text, the object as JSON and an extra note.</summary>
        Public Sub SetLog(accao As String, texto As String, obj As Object, extra As String)
            SQL.X(BdItem.Regular, "insert into D_Log (Utilizador, IP, Accao, Texto, Dados, Extra, CreatedOn) values (@utilizador, @ip, @accao, @texto, @dados, @extra, now())",
                  SQL.Parameter("utilizador", utilizador), SQL.Parameter("ip", ip), SQL.Parameter("accao", accao), SQL.Parameter("texto", texto),
                  SQL.Parameter("dados", If(obj Is Nothing, Nothing, ServiceStack.Text.JsonSerializer.SerializeToString(obj, obj.GetType()))), SQL.Parameter("extra", extra))
        End Sub

        ''' <summary>Keeps a record as it was before a change, under the operation's guid.</summary>
        Public Sub SetLog(Of T)(guid As String, antes As T)
            SetLog(guid, GetType(T).Name, antes, "")
        End Sub
    End Class

    Public Class UtilService

        ''' <summary>The audit text of a change: the user and the address it came from, cut to maxLength.</summary>
        Public Shared Function BuildBySubSonic(utilizador As String, ip As String, Optional maxLength As Integer = 100) As String
            Return Left(utilizador & " (" & ip & ")", maxLength)
        End Function

        ''' <summary>A number written as text (a NIF) as an Integer; 0 when it is not one.</summary>
        Public Shared Function CInteger(valor As String) As Integer
            Dim n As Integer
            Return If(Integer.TryParse(valor, n), n, 0)
        End Function

    End Class

End Namespace
