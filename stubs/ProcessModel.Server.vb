' Stand-in for the library ICS.Libraries.ProcessModel (the virtual transfer server that answers
' orders from an offline store of values): a small working replacement written for this project.
Imports ICS.Libraries.EventLog

Namespace ICS.Libraries.ProcessModel

	''' <summary>
	''' The server of a mirror. As long as no device answers, it carries out orders itself on an
	''' offline store of values: a read takes the stored values, a write stores the order's values.
	''' </summary>
	Public MustInherit Class CVirtualTransServer
		Implements IProcessProvider

		Private m_Mirror As CProcessMirror = Nothing
		Private m_EventLog As IEventLog = Nothing
		Private m_Store As New Hashtable
		Private m_nLastTagId As Integer = 0

		Public ReadOnly Property Mirror() As CProcessMirror
			Get
				Return m_Mirror
			End Get
		End Property

		Friend Sub SetMirror(ByVal aMirror As CProcessMirror)
			m_Mirror = aMirror
		End Sub

		Public Property EventLog() As IEventLog Implements IProcessProvider.EventLog
			Get
				Return m_EventLog
			End Get
			Protected Set(ByVal Value As IEventLog)
				m_EventLog = Value
			End Set
		End Property

		Protected MustOverride Function CreateModelBase() As CProcessModelBase

		Protected Overridable Function InitASR() As Boolean
			Return Not m_Mirror Is Nothing
		End Function

		Protected Overridable Function ReadProcessOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState
			Return ProcessVirtual(aOrder, apCallback, True)
		End Function

		Protected Overridable Function WriteProcessOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState
			Return ProcessVirtual(aOrder, apCallback, False)
		End Function

		''' <summary>Nothing runs here that could be cancelled.</summary>
		Protected Overridable Function CancelTransaction(ByVal astrInvokeId As String) As Boolean
			Return False
		End Function

		Private Function ProcessVirtual(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate, ByVal abRead As Boolean) As CProcessOrder.eState
			SyncLock m_Store
				For i As Integer = 0 To aOrder.Tags.Count - 1
					Dim aTag As CProcessTag = aOrder.Tags(i)
					If Not abRead Then
						m_Store(aTag.Name) = aTag.Value
					ElseIf m_Store.Contains(aTag.Name) Then
						aTag.Value = DirectCast(m_Store(aTag.Name), CProcessValue)
					End If
					aTag.ErrorCode = New CProcessTagErrorCode(0, CProcessTagErrorCode.eTier.App, String.Empty)
				Next
			End SyncLock
			If Not apCallback Is Nothing Then apCallback(aOrder)
			Return CProcessOrder.eState.Done
		End Function

		Public Overridable ReadOnly Property ConnectState() As Integer Implements IProcessProvider.ConnectState
			Get
				Return 0
			End Get
		End Property

		Public Overridable Function CreateProcessOrder() As CProcessOrder Implements IProcessProvider.CreateProcessOrder
			Return New CProcessOrder(m_Mirror.MaxTransId.MirrorId)
		End Function

		''' <summary>A new defined id for the mirror of aTransId.</summary>
		Public Overridable Function GetTransId(ByVal astrBlockName As String, ByVal astrTagName As String, ByVal aType As System.TypeCode, ByVal aTransId As IProcessTransId) As IProcessTransId Implements IProcessProvider.GetTransId
			Return New CProcessTransId(aTransId.MirrorId, Threading.Interlocked.Increment(m_nLastTagId))
		End Function

#Region "IProcessProvider"
		Private Function IProcessProvider_CreateModelBase() As CProcessModelBase Implements IProcessProvider.CreateModelBase
			Return CreateModelBase()
		End Function

		Private Function IProcessProvider_InitASR() As Boolean Implements IProcessProvider.InitASR
			Return InitASR()
		End Function

		Private Function IProcessProvider_ReadProcessOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState Implements IProcessProvider.ReadProcessOrder
			Return ReadProcessOrder(aOrder, apCallback)
		End Function

		Private Function IProcessProvider_WriteProcessOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState Implements IProcessProvider.WriteProcessOrder
			Return WriteProcessOrder(aOrder, apCallback)
		End Function

		Private Function IProcessProvider_WriteProcessOrder(ByVal aOrder As CProcessOrder) As Boolean Implements IProcessProvider.WriteProcessOrder
			Return WriteProcessOrder(aOrder, Nothing) <> CProcessOrder.eState.Cancel
		End Function

		Private Function IProcessProvider_CancelTransaction(ByVal astrInvokeId As String) As Boolean Implements IProcessProvider.CancelTransaction
			Return CancelTransaction(astrInvokeId)
		End Function
#End Region

	End Class

End Namespace
