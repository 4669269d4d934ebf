' Stand-in for the ICS EventLog library: the host's event log, and a trace that writes to
' standard error.
Namespace EventLog

	Public Interface IEventLog
	End Interface

	Public Class CTraceLog

		Public Shared Sub TraceError(ByVal astrFormat As String, ByVal ParamArray aArgs As Object())

			Console.Error.WriteLine(astrFormat, aArgs)

		End Sub

	End Class ' CTraceLog

End Namespace
