' Stand-in for the ICS ProcessModel library: the process values a communication reads and
' writes, and the keys that name them on the server.
Namespace ProcessModel

	Public Interface IProcessTransId
		ReadOnly Property ServerKey() As String
	End Interface

	Public Class CProcessTransIdList
		Inherits List(Of IProcessTransId)
	End Class

	Public Class CProcessValue

		Public Sub New(ByVal aValue As Object)

			Value = aValue

		End Sub

		Public ReadOnly Property Value() As Object

	End Class ' CProcessValue

	Public Class CProcessTagErrorCode

		Public Const SuccessCode As Integer = 0

	End Class ' CProcessTagErrorCode

End Namespace
