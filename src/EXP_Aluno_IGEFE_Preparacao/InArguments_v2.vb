' InClass_v2 holds four String header properties and a list of Aluno_v2 rows, each with two
' Integer fields, three other strings and fifteen message strings msg1 to msg15.
Namespace EXP_Aluno_IGEFE_Preparacao
Public Class Aluno_v2
	Property seq As Integer
	Property num_al_ext As String
	Property nome As String
	Property res As Integer
	Property cod_al_me As String
	Property msg1 As String
	Property msg2 As String
	Property msg3 As String
	Property msg4 As String
	Property msg5 As String
	Property msg6 As String
	Property msg7 As String
	Property msg8 As String
	Property msg9 As String
	Property msg10 As String
	Property msg11 As String
	Property msg12 As String
	Property msg13 As String
	Property msg14 As String
	Property msg15 As String
End Class

Public Class InClass_v2
	''' <summary>
	''' These header names match ErrorClass_v2, but here they are typed String rather than Integer.
	''' </summary>
	Property ws_id As String
	Property ws_name As String
	Property ws_version As String
	Property ws_date_stamp As String
	Property alunos As List(Of Aluno_v2)
End Class
End Namespace
