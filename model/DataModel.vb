Namespace DataModel

	''' <summary>
	''' Opens the named model file at construction; Database never changes afterwards.
	''' </summary>
	Public Class CZenvitecModelDatabase

		Public Sub New(ByVal astrFileName As String)

			Database = New CZenvitecDatabase(astrFileName)

		End Sub

		Public ReadOnly Property Database() As CZenvitecDatabase

	End Class ' CZenvitecModelDatabase

End Namespace
