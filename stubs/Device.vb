' Stand-in for the field device: a simulated device written for this project. It answers read and
' write commands from a table of values per server key (and request-parameter values), after a delay.
Imports System.Threading
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.CommunicationModel

Namespace DeviceSimulation

	Public Class CSimulatedDevice
		''' <summary>The response of a read of a value the device does not hold.</summary>
		Public Const RESPONSE_INVALID_SELECTION As Integer = 2
		''' <summary>The communication status of every command while the device is offline.</summary>
		Public Const COMM_NO_ANSWER As Integer = 4

		Private m_Values As New Hashtable
		Private m_Running As New Hashtable
		Private m_nRequestCount As Integer = 0

		''' <summary>Milliseconds until the device answers a command list.</summary>
		Public Property ResponseDelay() As Integer = 20
		Public Property IsOffline() As Boolean = False

		Public ReadOnly Property RequestCount() As Integer
			Get
				Return m_nRequestCount
			End Get
		End Property

		Private Shared Function ValueKey(ByVal astrServerKey As String, ByVal astrRequest As String) As String
			If astrRequest = String.Empty Then Return astrServerKey
			Return astrServerKey & "|" & astrRequest
		End Function

		''' <summary>The value of a key; astrRequest is "P1=v1;P2=v2" for request parameters.</summary>
		Public Sub SetValue(ByVal astrServerKey As String, ByVal astrValue As String, Optional ByVal astrRequest As String = "")
			SyncLock m_Values
				m_Values(ValueKey(astrServerKey, astrRequest)) = astrValue
			End SyncLock
		End Sub

		Public Function GetValue(ByVal astrServerKey As String, Optional ByVal astrRequest As String = "") As String
			SyncLock m_Values
				Return DirectCast(m_Values(ValueKey(astrServerKey, astrRequest)), String)
			End SyncLock
		End Function

		''' <summary>Answers the list's commands after the delay, then calls aDone with the result.</summary>
		Public Sub Execute(ByVal aList As CCommandList, ByVal aDone As Action(Of CCommandList.eTransResult))
			SyncLock m_Running
				m_Running(aList) = False
			End SyncLock
			ThreadPool.QueueUserWorkItem(Sub(state)
											 Thread.Sleep(ResponseDelay)
											 Dim bCanceled As Boolean
											 SyncLock m_Running
												 bCanceled = CBool(m_Running(aList))
												 m_Running.Remove(aList)
											 End SyncLock
											 If bCanceled Then
												 aDone(CCommandList.eTransResult.Canceled)
												 Return
											 End If
											 For i As Integer = 0 To aList.Count - 1
												 Answer(aList(i))
											 Next
											 aDone(If(IsOffline, CCommandList.eTransResult.Failed, CCommandList.eTransResult.Success))
										 End Sub)
		End Sub

		''' <summary>Cancels a list that has not been answered yet; False if there is none.</summary>
		Public Function Cancel(ByVal aList As CCommandList) As Boolean
			SyncLock m_Running
				If Not m_Running.Contains(aList) Then Return False
				m_Running(aList) = True
				Return True
			End SyncLock
		End Function

		Private Sub Answer(ByVal aCommand As CCommand)
			Interlocked.Increment(m_nRequestCount)
			If IsOffline Then
				aCommand.SetResponse(COMM_NO_ANSWER, 0, 0, Nothing)
				Return
			End If
			Dim aRequest As New List(Of String)
			For i As Integer = 0 To aCommand.RequestKeys.Length - 1
				aRequest.Add(aCommand.RequestKeys(i) & "=" & aCommand.RequestValues(i).ToString())
			Next
			Dim strKey As String = ValueKey(aCommand.ServerKey, String.Join(";", aRequest))
			SyncLock m_Values
				If aCommand.Type = CCommand.eType.ctWrite Then
					m_Values(strKey) = aCommand.Value.ToString()
					aCommand.SetResponse(0, 0, 0, Nothing)
				ElseIf m_Values.Contains(strKey) Then
					aCommand.SetResponse(0, 0, 0, New CProcessValue(m_Values(strKey)))
				Else
					aCommand.SetResponse(0, 0, RESPONSE_INVALID_SELECTION, Nothing)
				End If
			End SyncLock
		End Sub
	End Class

End Namespace
