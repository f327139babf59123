Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' One transaction of the mirror: what it transfers, in which direction, under which invoke id,
''' and whom to tell when the validation succeeded or failed and when the order is complete.
''' </summary>
Public MustInherit Class CTransClient
	Implements IProcessObject

	Public Delegate Function DispatchDelegate(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean

	Private m_pOnValidateSucceeded As DispatchDelegate
	Private m_pOnValidateFailed As DispatchDelegate
	Private m_pOnCompleteOrder As DispatchDelegate
	Private m_strInvokeId As String
	Private m_nDirection As CGroup.eTransDirection

	Protected Sub New(ByVal apOnValidateSucceeded As DispatchDelegate, ByVal apOnValidateFailed As DispatchDelegate, ByVal apOnCompleteOrder As DispatchDelegate, ByVal astrInvokeId As String, ByVal anDirection As CGroup.eTransDirection)
		m_pOnValidateSucceeded = apOnValidateSucceeded
		m_pOnValidateFailed = apOnValidateFailed
		m_pOnCompleteOrder = apOnCompleteOrder
		m_strInvokeId = astrInvokeId
		m_nDirection = anDirection
	End Sub

	Public ReadOnly Property InvokeId() As String Implements IProcessObject.InvokeId
		Get
			Return m_strInvokeId
		End Get
	End Property

	Public ReadOnly Property Direction() As CGroup.eTransDirection
		Get
			Return m_nDirection
		End Get
	End Property

	Public Function OnValidateSucceeded(ByVal aOrder As CProcessOrder) As Boolean
		Return m_pOnValidateSucceeded(Me, aOrder)
	End Function

	Public Function OnValidateFailed(ByVal aOrder As CProcessOrder) As Boolean
		Return m_pOnValidateFailed(Me, aOrder)
	End Function

	Public Overridable Function OnCompleteOrder(ByVal aOrder As CProcessOrder) As Boolean
		If m_pOnCompleteOrder Is Nothing Then Return True
		Return m_pOnCompleteOrder(Me, aOrder)
	End Function

	''' <summary>The tags of the transaction; for the transfer itself only those the device knows
	''' (with a valid transaction id).</summary>
	Public MustOverride Function GetParamList(ByVal abTransfer As Boolean) As CProcessTagList

	Protected Shared Function GetParamList(ByVal aTags As IEnumerable, ByVal abTransfer As Boolean) As CProcessTagList
		Dim aList As New CProcessTagList
		For Each aTag As CProcessTag In aTags
			If Not abTransfer OrElse (Not aTag.TransId Is Nothing AndAlso aTag.TransId.IsValid) Then aList.Add(aTag)
		Next
		Return aList
	End Function
End Class

''' <summary>The transaction of a group, with or without its child groups, cyclic when a job drives it.</summary>
Public Class CTransGroup
	Inherits CTransClient

	Private m_Group As CGroup
	Private m_bIncludeChilds As Boolean
	Private m_Job As CScheduledJob

	Public Sub New(ByVal apOnValidateSucceeded As DispatchDelegate, ByVal apOnValidateFailed As DispatchDelegate, ByVal apOnCompleteOrder As DispatchDelegate, ByVal astrInvokeId As String, _
				   ByVal aGroup As CGroup, ByVal abIncludeChilds As Boolean, ByVal anDirection As CGroup.eTransDirection, Optional ByVal aJob As CScheduledJob = Nothing)
		MyBase.New(apOnValidateSucceeded, apOnValidateFailed, apOnCompleteOrder, astrInvokeId, anDirection)
		m_Group = aGroup
		m_bIncludeChilds = abIncludeChilds
		m_Job = aJob
	End Sub

	Public ReadOnly Property Group() As CGroup
		Get
			Return m_Group
		End Get
	End Property

	Public ReadOnly Property Job() As CScheduledJob
		Get
			Return m_Job
		End Get
	End Property

	''' <summary>True for a group transaction that a cyclic job drives (its progress is IsCyclic).</summary>
	Public Shared Function IsCyclicJob(ByVal aTransClient As CTransClient) As Boolean
		Dim aTransGroup As CTransGroup = TryCast(aTransClient, CTransGroup)
		Return Not aTransGroup Is Nothing AndAlso Not aTransGroup.m_Job Is Nothing
	End Function

	Public Overrides Function GetParamList(ByVal abTransfer As Boolean) As CProcessTagList
		Return GetParamList(m_Group.GetParameters(m_bIncludeChilds), abTransfer)
	End Function
End Class

''' <summary>The transaction of a list of tags.</summary>
Public Class CTransParamList
	Inherits CTransClient

	Private m_Tags As CProcessTagList

	Public Sub New(ByVal apOnValidateSucceeded As DispatchDelegate, ByVal apOnValidateFailed As DispatchDelegate, ByVal apOnCompleteOrder As DispatchDelegate, ByVal astrInvokeId As String, _
				   ByVal aTags As CProcessTagList, ByVal anDirection As CGroup.eTransDirection)
		MyBase.New(apOnValidateSucceeded, apOnValidateFailed, apOnCompleteOrder, astrInvokeId, anDirection)
		m_Tags = aTags
	End Sub

	Public Overrides Function GetParamList(ByVal abTransfer As Boolean) As CProcessTagList
		Return GetParamList(m_Tags, abTransfer)
	End Function
End Class

''' <summary>
''' The transaction of a command flow class. Its statements are carried out one after the other:
''' when an order completes, the next statement is started as the validated transfer was.
''' </summary>
Public Class CTransCommandFlowClass
	Inherits CTransClient

	Private m_Tags As CProcessTagList
	Private m_FlowClass As CCommandFlowClass

	Public Sub New(ByVal apOnValidateSucceeded As DispatchDelegate, ByVal apOnValidateFailed As DispatchDelegate, ByVal apOnCompleteOrder As DispatchDelegate, ByVal astrInvokeId As String, _
				   ByVal aTags As CProcessTagList, ByVal aFlowClass As CCommandFlowClass)
		MyBase.New(apOnValidateSucceeded, apOnValidateFailed, apOnCompleteOrder, astrInvokeId, If(aFlowClass.IsRead, CGroup.eTransDirection.Read, CGroup.eTransDirection.Write))
		m_Tags = aTags
		m_FlowClass = aFlowClass
	End Sub

	Public ReadOnly Property CommandFlowClass() As CCommandFlowClass
		Get
			Return m_FlowClass
		End Get
	End Property

	''' <summary>The tags built from the statement's server keys.</summary>
	Public Overrides Function GetParamList(ByVal abTransfer As Boolean) As CProcessTagList
		Return m_Tags
	End Function

	''' <summary>Reports the statement's items, then starts the next statement unless the order was
	''' cancelled or failed as a whole. An order that did not carry the statement reports its failure.</summary>
	Public Overrides Function OnCompleteOrder(ByVal aOrder As CProcessOrder) As Boolean
		Dim aCommandOrder As CCommandOrder = aOrder
		aCommandOrder.SetFlowClass(m_FlowClass)
		Dim bResult As Boolean = MyBase.OnCompleteOrder(aOrder)
		If aOrder.IsCanceled OrElse aCommandOrder.ErrorCode.IsFailed OrElse Not aCommandOrder.CarriesStatement Then Return bResult
		If m_FlowClass.MoveNextStatement() AndAlso Not m_FlowClass.CurrentStatement Is Nothing Then OnValidateSucceeded(aOrder)
		Return bResult
	End Function
End Class
