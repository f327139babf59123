' Stand-in for the library ICS.Libraries.ProcessModel (tags, keys, blocks, groups, triggers):
' a small working replacement written for this project, not the original library.

Namespace ICS.Libraries.ProcessModel

	''' <summary>The transaction id of a tag: which mirror owns it and under which server key the device knows it.</summary>
	Public Interface IProcessTransId
		Property ServerKey() As String
		ReadOnly Property MirrorId() As Integer
		ReadOnly Property IsDefined() As Boolean
		ReadOnly Property IsValid() As Boolean
	End Interface

	Public Class CProcessTransId
		Implements IProcessTransId

		Private m_nMirrorId As Integer
		Private m_nTagId As Integer
		Private m_strServerKey As String = String.Empty

		''' <summary>An undefined id of the given mirror.</summary>
		Public Sub New(ByVal anMirrorId As Integer)
			Me.New(anMirrorId, 0)
		End Sub

		Public Sub New(ByVal anMirrorId As Integer, ByVal anTagId As Integer)
			m_nMirrorId = anMirrorId
			m_nTagId = anTagId
		End Sub

		''' <summary>A copy of the id.</summary>
		Protected Sub New(ByVal aTransId As IProcessTransId)
			Dim aId As CProcessTransId = DirectCast(aTransId, CProcessTransId)
			m_nMirrorId = aId.m_nMirrorId
			m_nTagId = aId.m_nTagId
			m_strServerKey = aId.m_strServerKey
		End Sub

		Public Property ServerKey() As String Implements IProcessTransId.ServerKey
			Get
				Return m_strServerKey
			End Get
			Set(ByVal Value As String)
				m_strServerKey = Value
			End Set
		End Property

		Public ReadOnly Property MirrorId() As Integer Implements IProcessTransId.MirrorId
			Get
				Return m_nMirrorId
			End Get
		End Property

		Public ReadOnly Property IsDefined() As Boolean Implements IProcessTransId.IsDefined
			Get
				Return m_nTagId > 0
			End Get
		End Property

		''' <summary>Valid as long as the device knows it under a server key.</summary>
		Public ReadOnly Property IsValid() As Boolean Implements IProcessTransId.IsValid
			Get
				Return m_strServerKey <> String.Empty
			End Get
		End Property
	End Class

	''' <summary>Identifies a block (device, block and tag name; blocks use only the block name).</summary>
	Public Class CProcessKey
		Public Shared ReadOnly cEmptyKey As New CProcessKey(String.Empty, String.Empty, String.Empty)

		Private m_strDevice As String
		Private m_strBlock As String
		Private m_strTag As String

		Public Sub New(ByVal astrDevice As String, ByVal astrBlock As String, ByVal astrTag As String)
			m_strDevice = astrDevice
			m_strBlock = astrBlock
			m_strTag = astrTag
		End Sub

		Public ReadOnly Property BlockName() As String
			Get
				Return m_strBlock
			End Get
		End Property

		Public Overrides Function Equals(ByVal obj As Object) As Boolean
			Dim aKey As CProcessKey = TryCast(obj, CProcessKey)
			If aKey Is Nothing Then Return False
			Return aKey.m_strDevice = m_strDevice AndAlso aKey.m_strBlock = m_strBlock AndAlso aKey.m_strTag = m_strTag
		End Function

		Public Overrides Function GetHashCode() As Integer
			Return (m_strDevice & "|" & m_strBlock & "|" & m_strTag).GetHashCode()
		End Function
	End Class

	''' <summary>Signalled each time a tag it is registered on changes its value.</summary>
	Public Class CProcessTrigger
		Private m_nSignalCount As Integer = 0

		Public Sub Signal(ByVal aTag As CProcessTag)
			Threading.Interlocked.Increment(m_nSignalCount)
		End Sub

		Public ReadOnly Property SignalCount() As Integer
			Get
				Return m_nSignalCount
			End Get
		End Property
	End Class

	''' <summary>A process variable: name, value, transaction id and the result of its last transfer.</summary>
	Public Class CProcessTag
		Public Shared ReadOnly cInterval As New CValueInterval(New CProcessValue(0.0))

		Private m_strName As String
		Private m_Value As CProcessValue
		Private m_TransId As IProcessTransId = Nothing
		Private m_ErrorCode As New CProcessTagErrorCode(0, CProcessTagErrorCode.eTier.App, String.Empty)
		Private m_Block As CProcessBlock = Nothing
		Private m_Triggers As New ArrayList

		Public Sub New(ByVal astrName As String, ByVal aValue As CProcessValue)
			m_strName = astrName
			m_Value = New CProcessValue(aValue)
		End Sub

		Public ReadOnly Property Name() As String
			Get
				Return m_strName
			End Get
		End Property

		''' <summary>Get returns a copy. A set that changes the value signals the registered triggers.</summary>
		Public Property Value() As CProcessValue
			Get
				Return New CProcessValue(m_Value)
			End Get
			Set(ByVal aValue As CProcessValue)
				Dim aNew As New CProcessValue(aValue)
				If aNew.Equals(m_Value) Then Return
				m_Value = aNew
				Dim aTriggers() As Object
				SyncLock m_Triggers
					aTriggers = m_Triggers.ToArray()
				End SyncLock
				For Each aTrigger As CProcessTrigger In aTriggers
					aTrigger.Signal(Me)
				Next
			End Set
		End Property

		Public Property TransId() As IProcessTransId
			Get
				Return m_TransId
			End Get
			Set(ByVal Value As IProcessTransId)
				m_TransId = Value
			End Set
		End Property

		Public Property ErrorCode() As CProcessTagErrorCode
			Get
				Return m_ErrorCode
			End Get
			Set(ByVal Value As CProcessTagErrorCode)
				m_ErrorCode = Value
			End Set
		End Property

		Public ReadOnly Property Block() As CProcessBlock
			Get
				Return m_Block
			End Get
		End Property

		Public Overridable ReadOnly Property TypeCode() As System.TypeCode
			Get
				Return System.TypeCode.String
			End Get
		End Property

		Friend Sub SetBlock(ByVal aBlock As CProcessBlock)
			m_Block = aBlock
		End Sub

		Friend Sub AddTrigger(ByVal aTrigger As CProcessTrigger)
			SyncLock m_Triggers
				If Not m_Triggers.Contains(aTrigger) Then m_Triggers.Add(aTrigger)
			End SyncLock
		End Sub

		Friend Sub RemoveTrigger(ByVal aTrigger As CProcessTrigger)
			SyncLock m_Triggers
				m_Triggers.Remove(aTrigger)
			End SyncLock
		End Sub
	End Class

	Public Class CProcessTagList
		Inherits List(Of CProcessTag)

		''' <summary>Makes room for anCount tags, after removing all unless abClear is False.</summary>
		Public Sub Alloc(ByVal anCount As Integer, Optional ByVal abClear As Boolean = True)
			If abClear Then Clear()
			Capacity = Math.Max(Capacity, anCount)
		End Sub
	End Class

	''' <summary>The transaction ids of an order's tags, each with the value it transfers (Nothing for none).</summary>
	Public Class CProcessTransIdList
		Private m_Ids() As IProcessTransId
		Private m_Values() As CProcessValue

		Public Sub New(ByVal aIds() As IProcessTransId, ByVal aValues() As CProcessValue)
			m_Ids = aIds
			m_Values = aValues
		End Sub

		Public ReadOnly Property Count() As Integer
			Get
				Return m_Ids.Length
			End Get
		End Property

		Default Public ReadOnly Property Item(ByVal anIndex As Integer) As IProcessTransId
			Get
				Return m_Ids(anIndex)
			End Get
		End Property

		Public ReadOnly Property Value(ByVal anIndex As Integer) As CProcessValue
			Get
				Return m_Values(anIndex)
			End Get
		End Property
	End Class

	''' <summary>All transaction ids of a mirror.</summary>
	Public Class CProcessTransIdArray
		Inherits List(Of IProcessTransId)
	End Class

	Public Class CProcessBlock
		Private m_Key As CProcessKey
		Private m_strName As String
		Private m_Tags As New CProcessTagList

		Public Sub New(ByVal aKey As CProcessKey, ByVal astrName As String)
			m_Key = aKey
			m_strName = astrName
		End Sub

		Public ReadOnly Property Name() As String
			Get
				Return m_strName
			End Get
		End Property

		Public ReadOnly Property Key() As CProcessKey
			Get
				Return m_Key
			End Get
		End Property

		Public ReadOnly Property Tags() As CProcessTagList
			Get
				Return m_Tags
			End Get
		End Property

		Public Sub AddTag(ByVal aTag As CProcessTag)
			aTag.SetBlock(Me)
			m_Tags.Add(aTag)
		End Sub

		Public Function GetTag(ByVal astrName As String) As CProcessTag
			Return m_Tags.Find(Function(aTag) aTag.Name = astrName)
		End Function
	End Class

	Public Class CProcessBlockList
		Inherits List(Of CProcessBlock)

		Public Sub Alloc(ByVal anCount As Integer, ByVal abClear As Boolean)
			If abClear Then Clear()
			Capacity = Math.Max(Capacity, anCount)
		End Sub

		''' <summary>The tag that holds this very transaction id.</summary>
		Public Function GetTag(ByVal aTransId As IProcessTransId) As CProcessTag
			For Each aBlock As CProcessBlock In Me
				For Each aTag As CProcessTag In aBlock.Tags
					If aTag.TransId Is aTransId Then Return aTag
				Next
			Next
			Return Nothing
		End Function
	End Class

	''' <summary>A node of the group tree: child groups and the tags shown in it.</summary>
	Public Class CProcessGroup
		Private m_strName As String
		Private m_Parent As CProcessGroup = Nothing
		Private m_Children As New CProcessGroupList
		Private m_Tags As New CProcessTagList

		Public Sub New(ByVal astrName As String)
			m_strName = astrName
		End Sub

		Public ReadOnly Property Name() As String
			Get
				Return m_strName
			End Get
		End Property

		Public ReadOnly Property Parent() As CProcessGroup
			Get
				Return m_Parent
			End Get
		End Property

		Public ReadOnly Property Children() As CProcessGroupList
			Get
				Return m_Children
			End Get
		End Property

		Public ReadOnly Property Tags() As CProcessTagList
			Get
				Return m_Tags
			End Get
		End Property

		Public Sub AddChild(ByVal aGroup As CProcessGroup)
			aGroup.m_Parent = Me
			m_Children.Add(aGroup)
		End Sub
	End Class

	Public Class CProcessGroupList
		Inherits List(Of CProcessGroup)
	End Class

End Namespace
