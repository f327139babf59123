Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.PrivateFunctions

''' <summary>
''' The process order of the DataServer. For a command flow class it carries one statement at a
''' time: the statement's values go into the order's tags, and the items come back as event args.
''' </summary>
Public Class CCommandOrder
	Inherits COrder

	Public Enum eResponseCode
		coSuccess = 0
		coNoCommand = 1
		coValidateFailed = 2
		coCommError = 3
		coInvNumOfValues = 4
		coNoParameters = 5
		coBusy = 6
		coSDCEmpty = 7
	End Enum

	Private m_FlowClass As CCommandFlowClass = Nothing
	Private m_Statement As ICommandStatement = Nothing
	Private m_bLoaded As Boolean = False
	Private m_Mirror As CMirror

	''' <summary>aMirror translates the texts of the items' response codes.</summary>
	Public Sub New(ByVal anMirrorId As Integer, ByVal aMirror As CMirror)
		MyBase.New(anMirrorId)
		m_Mirror = aMirror
	End Sub

	''' <summary>The dictionary key of the code's text, e.g. "coNoCommand".</summary>
	Public Shared Function GetResponseCodeKey(ByVal anCode As eResponseCode) As String
		Return anCode.ToString()
	End Function

	''' <summary>Client strings as process values; Nothing stays Nothing.</summary>
	Public Shared Function Convert(ByVal astrValues() As String) As CProcessValue()
		If astrValues Is Nothing Then Return Nothing
		Dim aValues(astrValues.Length - 1) As CProcessValue
		For i As Integer = 0 To astrValues.Length - 1
			aValues(i) = New CProcessValue(astrValues(i))
		Next
		Return aValues
	End Function

	''' <summary>
	''' Loads the flow class's current statement: each tag takes the value at its position (in a
	''' read, the given values are request parameters). Until the device answers, each tag counts
	''' as having no command.
	''' </summary>
	Public Sub FirstCommand(ByVal aFlowClass As CCommandFlowClass)
		SetFlowClass(aFlowClass)
		If m_Statement Is Nothing Then Return
		m_bLoaded = True
		Dim aNoCommand As New CProcessTagErrorCode(eResponseCode.coNoCommand, CProcessTagErrorCode.eTier.App, m_Mirror.GetDictonaryText(GetResponseCodeKey(eResponseCode.coNoCommand)))
		For i As Integer = 0 To Math.Min(Tags.Count, m_Statement.Values.Length) - 1
			Tags(i).Value = m_Statement.Values(i)
			Tags(i).ErrorCode = aNoCommand
		Next
	End Sub

	''' <summary>True when FirstCommand loaded a statement into this order.</summary>
	Friend ReadOnly Property CarriesStatement() As Boolean
		Get
			Return m_bLoaded
		End Get
	End Property

	''' <summary>A read of a statement transfers its given values: they are the request parameters.</summary>
	Public Overrides ReadOnly Property TransIdList() As CProcessTransIdList
		Get
			If Not m_bLoaded OrElse IsWrite Then Return MyBase.TransIdList
			Dim aIds(Tags.Count - 1) As IProcessTransId
			For i As Integer = 0 To Tags.Count - 1
				aIds(i) = Tags(i).TransId
			Next
			Return New CProcessTransIdList(aIds, m_Statement.Values)
		End Get
	End Property

	''' <summary>The flow class whose current statement's items this order reports.</summary>
	Friend Sub SetFlowClass(ByVal aFlowClass As CCommandFlowClass)
		m_FlowClass = aFlowClass
		m_Statement = aFlowClass.CurrentStatement
	End Sub

	Public Sub GetReadItems(ByRef aReads As IReadItemEventArgs(), ByRef aErrors As ICommunicationItemEventArgs())
		Dim aSucceeded As New List(Of IReadItemEventArgs)
		Dim aFailed As New List(Of ICommunicationItemEventArgs)
		For Each aItem As Object() In GetItems()
			If DirectCast(aItem(1), CProcessTagErrorCode).IsSucceeded Then
				aSucceeded.Add(New CReadCommunicationItem(ToItem(aItem), DirectCast(aItem(2), CProcessValue)))
			Else
				aFailed.Add(ToItem(aItem))
			End If
		Next
		aReads = aSucceeded.ToArray()
		aErrors = aFailed.ToArray()
	End Sub

	Public Sub GetWriteItems(ByRef aWrites As ICommunicationItemEventArgs(), ByRef aErrors As ICommunicationItemEventArgs())
		Dim aSucceeded As New List(Of ICommunicationItemEventArgs)
		Dim aFailed As New List(Of ICommunicationItemEventArgs)
		For Each aItem As Object() In GetItems()
			If DirectCast(aItem(1), CProcessTagErrorCode).IsSucceeded Then aSucceeded.Add(ToItem(aItem)) Else aFailed.Add(ToItem(aItem))
		Next
		aWrites = aSucceeded.ToArray()
		aErrors = aFailed.ToArray()
	End Sub

	Private Shared Function ToItem(ByVal aItem As Object()) As CCommunicationItem
		Return CCommunicationItem.CreateFrom(New String() {DirectCast(aItem(0), String)}, DirectCast(aItem(1), CProcessTagErrorCode))(0)
	End Function

	''' <summary>
	''' Server key, error code and value of each item of the statement; request parameters of a
	''' read are no items. An order that failed as a whole, or that did not carry the statement
	''' (a validation read), gives its failure to every item.
	''' </summary>
	Private Function GetItems() As List(Of Object())
		Dim aItems As New List(Of Object())
		If m_Statement Is Nothing Then Return aItems
		Dim aFailure As CProcessTagErrorCode = Nothing
		If ErrorCode.IsFailed Then
			aFailure = ErrorCode
		ElseIf Not m_bLoaded Then
			aFailure = New CProcessTagErrorCode(eResponseCode.coValidateFailed, CProcessTagErrorCode.eTier.App, GetResponseCodeKey(eResponseCode.coValidateFailed))
			For i As Integer = Tags.Count - 1 To 0 Step -1
				If Tags(i).ErrorCode.IsFailed Then aFailure = Tags(i).ErrorCode
			Next
		End If
		For i As Integer = 0 To m_Statement.ServerKeys.Length - 1
			If m_FlowClass.IsRead AndAlso Not m_Statement.Values(i) Is Nothing Then Continue For
			If Not aFailure Is Nothing Then
				aItems.Add(New Object() {m_Statement.ServerKeys(i), aFailure, Nothing})
			Else
				aItems.Add(New Object() {m_Statement.ServerKeys(i), Tags(i).ErrorCode, Tags(i).Value})
			End If
		Next
		Return aItems
	End Function
End Class
