' Stand-in for the library MIDETRA.DTM.Model.DataModel (parameters, blocks, groups, orders and the
' interfaces of the mirror): a small working replacement written for this project.
Imports System.Globalization
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.ChannelModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.PrivateFunctions

Namespace MIDETRA.DTM.Model.DataModel

	Public Interface IDependParseProvider
		''' <summary>A parser on an open model base; Completed closes it again.</summary>
		Function Create() As CZenvitecDependParser
		Sub Completed(ByVal aParser As CZenvitecDependParser)
	End Interface

	Public Interface IMirrorGlobalData
		Function GetDictonaryText(ByVal astrKey As String) As String
		Function GetLanguageText(ByVal astrKey As String) As String
		ReadOnly Property Environment() As CAppEnvironment
		ReadOnly Property ParameterNotify() As IParameterNotify
	End Interface

	Public Interface IFunctionNotify
		<Flags()> _
		Enum ftEvent
			enTriggerWrite = 1
			enTriggerExecute = 2
			enTriggerValueUpdate = 4
		End Enum

		Sub Notify(ByVal anEventId As ftEvent)
	End Interface

	Public Interface IParameterNotify
		Function SetValue(ByVal aParameter As CParameter, ByVal aValue As CProcessValue) As Boolean
	End Interface

	''' <summary>What the application around the DTM knows: language, user level, instance, communication.</summary>
	Public Class CAppEnvironment
		Private m_strLanguageId As String = String.Empty
		Private m_nUserLevel As Integer = 0
		Private m_strSystemTag As String = String.Empty
		Private m_strVersionInformation As String = String.Empty
		Private m_Communication As ICommunication = Nothing

		Public Sub SetLanguageId(ByVal astrLanguageId As String)
			m_strLanguageId = astrLanguageId
		End Sub

		Public Sub SetUserLevel(ByVal anUserLevel As Integer)
			m_nUserLevel = anUserLevel
		End Sub

		Public Sub SetInstanceInfo(ByVal astrSystemTag As String, ByVal astrVersionInformation As String)
			m_strSystemTag = astrSystemTag
			m_strVersionInformation = astrVersionInformation
		End Sub

		Public Sub SetCommunication(ByVal aCommunication As ICommunication)
			m_Communication = aCommunication
		End Sub

		Public ReadOnly Property LanguageId() As String
			Get
				Return m_strLanguageId
			End Get
		End Property

		Public ReadOnly Property UserLevel() As Integer
			Get
				Return m_nUserLevel
			End Get
		End Property

		Public ReadOnly Property SystemTag() As String
			Get
				Return m_strSystemTag
			End Get
		End Property

		Public ReadOnly Property VersionInformation() As String
			Get
				Return m_strVersionInformation
			End Get
		End Property

		Public ReadOnly Property Communication() As ICommunication
			Get
				Return m_Communication
			End Get
		End Property
	End Class

	''' <summary>The action a transaction is started for. The context set last is the current one,
	''' and new orders take its action.</summary>
	Public Class CCallContext
		Public Enum eAction
			caNone = 0
			caGroupRead = 1
			caGroupWrite = 2
			caTriggerWrite = 3
			caRegister = 4
			Download = 5
		End Enum

		Private Shared s_Current As CCallContext = Nothing
		Private m_nOriginAction As eAction = eAction.caNone

		Public Shared ReadOnly Property Current() As CCallContext
			Get
				Return s_Current
			End Get
		End Property

		Public Property OriginAction() As eAction
			Get
				Return m_nOriginAction
			End Get
			Set(ByVal Value As eAction)
				m_nOriginAction = Value
				s_Current = Me
			End Set
		End Property
	End Class

	''' <summary>A parameter of a block: a tag with the properties of its model row.</summary>
	Public Class CParameter
		Inherits CProcessTag

		Public Enum eControlingContext
			TagNames = 1
			TreeNames = 2
		End Enum

		Private m_Properties As New Hashtable
		Private m_LoadedValue As CProcessValue = Nothing
		Private m_strLabel As String = String.Empty

		Public Sub New(ByVal astrName As String, ByVal astrType As String)
			MyBase.New(astrName, Nothing)
			m_Properties("Type") = astrType
		End Sub

		Public Sub SetProperty(ByVal astrName As String, ByVal astrValue As String)
			m_Properties(astrName) = astrValue
		End Sub

		''' <summary>Empty for a property the parameter does not have.</summary>
		Public Function GetPropertyString(ByVal astrName As String) As String
			If Not m_Properties.Contains(astrName) Then Return String.Empty
			Return DirectCast(m_Properties(astrName), String)
		End Function

		Public Function GetPropertyValue(ByVal astrName As String) As CProcessValue
			Return New CProcessValue(GetPropertyString(astrName))
		End Function

		Public Property Label() As String
			Get
				Return m_strLabel
			End Get
			Set(ByVal Value As String)
				m_strLabel = Value
			End Set
		End Property

		Public ReadOnly Property IsJob() As Boolean
			Get
				Return GetPropertyString("PARAMCLASS") = "JOB"
			End Get
		End Property

		Public ReadOnly Property IsCheckVersion() As Boolean
			Get
				Return GetPropertyString("PARAMCLASS") = "VERSION"
			End Get
		End Property

		''' <summary>The parameters that are read to check that the device fits the model.</summary>
		Public ReadOnly Property IsValidate() As Boolean
			Get
				Return IsCheckVersion OrElse GetPropertyString("PARAMCLASS") = "VALIDATE"
			End Get
		End Property

		Public Overrides ReadOnly Property TypeCode() As TypeCode
			Get
				Select Case GetPropertyString("Type")
					Case "INT" : Return TypeCode.Int32
					Case "FLOAT" : Return TypeCode.Double
					Case Else : Return TypeCode.String
				End Select
			End Get
		End Property

		''' <summary>Changed since the last transfer, to a value its type does not take.</summary>
		Public ReadOnly Property IsInvalidModified() As Boolean
			Get
				Dim aValue As CProcessValue = Value
				If aValue.Equals(m_LoadedValue) OrElse TypeCode = TypeCode.String Then Return False
				Dim d As Double
				Return Not aValue.GetConvertValue(d)
			End Get
		End Property

		''' <summary>The value is now the one the device holds.</summary>
		Friend Sub SetLoaded()
			m_LoadedValue = Value
		End Sub
	End Class

	Public Class CBlock
		Inherits CProcessBlock

		Private m_ComRefParams As New ArrayList

		Public Sub New(ByVal aKey As CProcessKey, ByVal astrName As String)
			MyBase.New(aKey, astrName)
		End Sub

		''' <summary>Takes Default, PARAMCLASS and Label of each parameter from its parsed row.</summary>
		Public Sub PrepareInit(ByVal aDependTable As CZenvitecDependTable)
			For i As Integer = 0 To aDependTable.RowCount - 1
				Dim aParameter As CParameter = TryCast(GetTag(aDependTable.GetItem(i, "Name")), CParameter)
				If aParameter Is Nothing Then Continue For
				For Each strProperty As String In New String() {"Default", "PARAMCLASS", "Label"}
					aParameter.SetProperty(strProperty, aDependTable.GetItem(i, strProperty))
				Next
				aParameter.Label = aDependTable.GetItem(i, "Label")
			Next
		End Sub

		''' <summary>Notes that the parameter's server key refers to the blocks; returns the number of notes.</summary>
		Public Function AddComRefParams(ByVal aParameter As CParameter, ByVal astrBlockNames() As String) As Integer
			m_ComRefParams.Add(New Object() {aParameter, astrBlockNames})
			Return m_ComRefParams.Count
		End Function

		Public ReadOnly Property ComRefParamCount() As Integer
			Get
				Return m_ComRefParams.Count
			End Get
		End Property

		Public Sub ClearComRefParam()
			m_ComRefParams.Clear()
		End Sub
	End Class

	Public Class CGroup
		Inherits CProcessGroup

		Public Enum eTransDirection
			Read = 1
			Write = 2
		End Enum

		Public Sub New(ByVal astrName As String)
			MyBase.New(astrName)
		End Sub

		''' <summary>Takes this group's parameters from the _PARAMETER items; aParameters is shared by all groups
		''' and holds each parameter once by block and name.</summary>
		Public Sub PrepareInit(ByVal aDirectoryTable As CZenvitecDependTable, ByVal aParameterTable As CZenvitecDependTable, ByVal aSeparatorItems As CZenvitecDependTable, ByVal aSeparatorTable As CZenvitecDependTable, ByVal aParameters As Hashtable)
			For i As Integer = 0 To aParameterTable.RowCount - 1
				If aParameterTable.GetItem(i, "Group") <> Name Then Continue For
				Dim strKey As String = aParameterTable.GetItem(i, "Block") & "." & aParameterTable.GetItem(i, "Name")
				If Not aParameters.Contains(strKey) Then aParameters(strKey) = aParameterTable.GetTag(i)
				If Not aParameters(strKey) Is Nothing Then Tags.Add(DirectCast(aParameters(strKey), CProcessTag))
			Next
		End Sub

		''' <summary>The validate parameters of this group and all below it; Nothing if there are none.</summary>
		Public Function BuildValidateList() As CProcessTagList
			Dim aList As New CProcessTagList
			For Each aParameter As CParameter In GetParameters(True)
				If aParameter.IsValidate Then aList.Add(aParameter)
			Next
			If aList.Count = 0 Then Return Nothing
			Return aList
		End Function

		''' <summary>The group's parameters, with those of all groups below it when asked.</summary>
		Public Function GetParameters(ByVal abIncludeChilds As Boolean) As ArrayList
			Dim aList As New ArrayList
			For i As Integer = 0 To Tags.Count - 1
				If TypeOf Tags(i) Is CParameter Then aList.Add(Tags(i))
			Next
			If abIncludeChilds Then
				For i As Integer = 0 To Children.Count - 1
					aList.AddRange(DirectCast(Children(i), CGroup).GetParameters(True))
				Next
			End If
			Return aList
		End Function

		Public Sub BuildControlingParams(ByVal aControl As CControlingParamList, ByVal anContext As CParameter.eControlingContext)
			BuildControling(aControl, False, anContext)
		End Sub

		Public Sub BuildControling(ByVal aControl As CControlingParamList, ByVal abTree As Boolean, ByVal anContext As CParameter.eControlingContext)
			For Each aParameter As CParameter In GetParameters(abTree)
				aControl.Add(aParameter.Block.Name, aParameter.Name)
			Next
		End Sub

		''' <summary>After a transfer: the parameters (of the whole tree unless abOwnOnly) now hold the device's values.</summary>
		Public Sub ResponseLoad(ByVal anDirection As eTransDirection, ByVal abOwnOnly As Boolean)
			For Each aParameter As CParameter In GetParameters(Not abOwnOnly)
				aParameter.SetLoaded()
			Next
		End Sub
	End Class

	''' <summary>Parameter names per block, as registered for a trigger.</summary>
	Public Class CControlingParamList
		Private m_Keys As New ArrayList
		Private m_Names As New ArrayList

		''' <summary>aBlocks are the device blocks; entries may name the main block too.</summary>
		Public Sub New(ByVal aBlocks As CProcessBlockList)
		End Sub

		Public ReadOnly Property Count() As Integer
			Get
				Return m_Keys.Count
			End Get
		End Property

		Public ReadOnly Property BlockKey(ByVal anIndex As Integer) As CProcessKey
			Get
				Return DirectCast(m_Keys(anIndex), CProcessKey)
			End Get
		End Property

		Public ReadOnly Property ParamNames(ByVal anIndex As Integer) As String()
			Get
				Return DirectCast(DirectCast(m_Names(anIndex), ArrayList).ToArray(GetType(String)), String())
			End Get
		End Property

		Public Function Add(ByVal aTags As CProcessTagList) As Boolean
			Dim bResult As Boolean = True
			For i As Integer = 0 To aTags.Count - 1
				If aTags(i).Block Is Nothing Then
					bResult = False
				Else
					Add(aTags(i).Block.Name, aTags(i).Name)
				End If
			Next
			Return bResult
		End Function

		Public Function Add(ByVal astrBlock As String, ByVal astrParameter As String) As Boolean
			Dim aKey As New CProcessKey(String.Empty, astrBlock, String.Empty)
			Dim nIndex As Integer = m_Keys.IndexOf(aKey)
			If nIndex < 0 Then
				nIndex = m_Keys.Add(aKey)
				m_Names.Add(New ArrayList)
			End If
			Dim aNames As ArrayList = DirectCast(m_Names(nIndex), ArrayList)
			If aNames.Contains(astrParameter) Then Return False
			aNames.Add(astrParameter)
			Return True
		End Function

		Public Shared Function CreateKey(ByVal anContext As CParameter.eControlingContext, ByVal astrClientId As String, ByVal aTrigger As CProcessTrigger) As String
			Return String.Format(CultureInfo.InvariantCulture, "{0}|{1}|{2}", CInt(anContext), astrClientId, Runtime.CompilerServices.RuntimeHelpers.GetHashCode(aTrigger))
		End Function
	End Class

	''' <summary>A model base that also reaches the communication and channel parts of the model.</summary>
	Public MustInherit Class CModelBase
		Inherits CProcessModelBase

		''' <summary>The depend table of each block, by block key.</summary>
		Protected m_BlockDependTables As New Hashtable

		Public Sub AddBlockDependTable(ByVal aBlockKey As CProcessKey, ByVal aTable As CZenvitecDependTable)
			m_BlockDependTables(aBlockKey) = aTable
		End Sub

		Public MustOverride ReadOnly Property ModelDatabase() As CModelDatabase
		Public MustOverride ReadOnly Property ComModelDatabase() As CModelDatabase
		Public MustOverride ReadOnly Property ChannelModelDatabase() As CModelDatabase
		Public MustOverride Function CreateCommunicationBase() As CCommunicationBase
		Public MustOverride Function CreateChannelBase() As CChannelBase
		Public MustOverride Function CreateCommunicationModule() As CCommunicationModule
		Public MustOverride Function CreateChannelModule() As CChannelModule
	End Class

	''' <summary>
	''' A process order of the DTM. Its trans args are (validate type, is complete, is private
	''' function, progress), as PackTransArgs packs them; it takes the current call context's action.
	''' </summary>
	Public Class COrder
		Inherits CProcessOrder

		Public Enum eValidateType
			None = 0
			Read = 1
			Write = 2
		End Enum

		Private m_ErrorCode As New CProcessTagErrorCode(0, CProcessTagErrorCode.eTier.App, String.Empty)
		Private m_nCurrentAction As CCallContext.eAction = CCallContext.eAction.caNone

		Public Sub New(ByVal anMirrorId As Integer)
			MyBase.New(anMirrorId)
			If Not CCallContext.Current Is Nothing Then m_nCurrentAction = CCallContext.Current.OriginAction
		End Sub

		Public Shared Function PackTransArgs(ByVal aValidateType As eValidateType, ByVal abIsComplete As Boolean, ByVal abIsPrivateFunc As Boolean, ByVal aProgress As IWorkProgress) As Object()
			Return New Object() {aValidateType, abIsComplete, abIsPrivateFunc, aProgress}
		End Function

		Private Function TransArg(ByVal anIndex As Integer) As Object
			If TransArgs.Length <= anIndex Then Return Nothing
			Return TransArgs(anIndex)
		End Function

		Public ReadOnly Property ValidateType() As eValidateType
			Get
				Return If(TransArg(0) Is Nothing, eValidateType.None, DirectCast(TransArg(0), eValidateType))
			End Get
		End Property

		Public ReadOnly Property IsComplete() As Boolean
			Get
				Return CBool(TransArg(1))
			End Get
		End Property

		Public ReadOnly Property IsPrivateFunc() As Boolean
			Get
				Return CBool(TransArg(2))
			End Get
		End Property

		Public ReadOnly Property Progress() As IWorkProgress
			Get
				Return TryCast(TransArg(3), IWorkProgress)
			End Get
		End Property

		Public Property ErrorCode() As CProcessTagErrorCode
			Get
				Return m_ErrorCode
			End Get
			Set(ByVal Value As CProcessTagErrorCode)
				m_ErrorCode = Value
			End Set
		End Property

		Public ReadOnly Property CurrentAction() As CCallContext.eAction
			Get
				Return m_nCurrentAction
			End Get
		End Property

		''' <summary>Orders of the framework are confirmed and completed; private functions answer themselves.</summary>
		Public ReadOnly Property MustConfirm() As Boolean
			Get
				Return Not IsPrivateFunc
			End Get
		End Property

		Public ReadOnly Property IsSucceeded() As Boolean
			Get
				Return Not IsCanceled AndAlso m_ErrorCode.IsSucceeded AndAlso Not IsAnyFailed
			End Get
		End Property

		''' <summary>Hands a failed validation on to the parameters of the transfer; False if it did not fail.</summary>
		Public Function OverrideOnValidateFailed(ByVal aTags As CProcessTagList) As Boolean
			If m_ErrorCode.IsSucceeded Then Return False
			For i As Integer = 0 To aTags.Count - 1
				aTags(i).ErrorCode = m_ErrorCode
			Next
			Return True
		End Function
	End Class

	''' <summary>A transaction id that the SDC table gives a server key.</summary>
	Public Class CSDCTransId
		Inherits CProcessTransId

		Public Sub New(ByVal aTransId As IProcessTransId)
			MyBase.New(aTransId)
		End Sub

		''' <summary>An id for a transfer of the device item itself, without a tag of the model.</summary>
		Public Shared Function CreateFromServerKey(ByVal astrServerKey As String) As CSDCTransId
			Dim aTransId As New CSDCTransId(New CProcessTransId(0))
			aTransId.ServerKey = astrServerKey
			Return aTransId
		End Function
	End Class

End Namespace
