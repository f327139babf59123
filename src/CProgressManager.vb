Imports ICS.Libraries.Core

''' <summary>
''' Keeps the running transactions of a connected device by the key of their progress and drives
''' that progress from start to finish.
''' </summary>
Public Class CProgressManager
	Public Const cStartedMessage As String = "Transaction started"
	Public Const cFinishedMessage As String = "Transaction finished"

	Private m_Running As New Hashtable

	''' <summary>Marks the device as communicating for the transaction and starts its progress at 0.</summary>
	Public Function StartTransaction(ByVal aProgress As CCommunicationProgress) As Boolean
		If aProgress Is Nothing Then Return False
		SyncLock m_Running
			m_Running(aProgress.Key) = aProgress
		End SyncLock
		Dim aWork As IWorkProgress = aProgress
		aWork.SetMessage(0, cStartedMessage)
		Return True
	End Function

	''' <summary>Finishes the running transaction under the progress's key; False if none runs.</summary>
	Public Function TransactionFinished(ByVal aProgress As CCommunicationProgress) As Boolean
		If aProgress Is Nothing Then Return False
		Dim aWork As IWorkProgress
		SyncLock m_Running
			aWork = DirectCast(m_Running(aProgress.Key), IWorkProgress)
			m_Running.Remove(aProgress.Key)
		End SyncLock
		If aWork Is Nothing Then Return False
		aWork.SetMessage(100, cFinishedMessage)
		aWork.Finished(True)
		Return True
	End Function
End Class
