''' <summary>
''' The address of a HART command: its command number.
''' </summary>
Public Class CHartAddress
	Inherits CCommandAddress

	Public Sub New(ByVal astrCmdNr As String)

		CmdNr = astrCmdNr

	End Sub

	Public ReadOnly Property CmdNr() As String

End Class ' CHartAddress
