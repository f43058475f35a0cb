' Holds four Integer header properties and a messages list of nested ErrorType string pairs, which
' stays Nothing until assigned.
Namespace EXP_Aluno_IGEFE_Preparacao
Public Class ErrorClass_v2
	Public Class ErrorType
		Property cod_msg As String
		Property msg As String
	End Class

	Property ws_id As Integer
	Property ws_name As Integer
	Property ws_version As Integer
	Property ws_date_stamp As Integer
	Property messages As List(Of ErrorType)
End Class
End Namespace
