' Stand-in for the library ICS.Libraries.EventLog (error tracing): a small working replacement
' written for this project, not the original library.

Namespace ICS.Libraries.EventLog

	''' <summary>Where traced errors go.</summary>
	Public Interface IEventLog
		Sub WriteError(ByVal astrMessage As String)
	End Interface

	Public Class CTraceLog
		''' <summary>Writes the formatted error to the log, or to the trace listeners without a log.</summary>
		Public Shared Sub TraceErrorCC(ByVal aEventLog As IEventLog, ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
			Dim strMessage As String = String.Format(astrFormat, aArgs)
			If aEventLog Is Nothing Then
				Trace.WriteLine(strMessage, "Error")
			Else
				aEventLog.WriteError(strMessage)
			End If
		End Sub

		Public Shared Sub TraceErrorExceptionCC(ByVal aEventLog As IEventLog, ByVal aException As Exception)
			TraceErrorCC(aEventLog, "{0}", aException.ToString())
		End Sub
	End Class

End Namespace
