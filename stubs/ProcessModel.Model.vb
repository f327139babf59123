' Stand-in for the library ICS.Libraries.ProcessModel (the model-base contract that a mirror
' loads its blocks and groups through): a small working replacement written for this project.
Imports ICS.Libraries.Core

Namespace ICS.Libraries.ProcessModel

	''' <summary>Access to a device model. A mirror opens it, loads blocks and groups through the
	''' tables and descriptions it creates, and closes it again.</summary>
	Public MustInherit Class CProcessModelBase
		Public MustOverride Function Open() As Boolean

		''' <summary>Nothing is held at this level; derived classes close what they opened.</summary>
		Public Overridable Sub Close()
		End Sub

		Public MustOverride ReadOnly Property IsOpen() As Boolean
		Public MustOverride ReadOnly Property IsWriteStartValues() As Boolean
		Public MustOverride Function OpenLanguage(ByVal anLCID As Integer) As Boolean
		Public MustOverride ReadOnly Property LanguageTable() As CLanguageTable
		Public MustOverride ReadOnly Property ComLanguageTable() As CLanguageTable
		Public MustOverride ReadOnly Property ChannelLanguageTable() As CLanguageTable
		Public MustOverride Function GetGroupTable() As CProcessGroupTable
		Public MustOverride Function CreateGroupDesc() As CProcessGroupDesc
		Public MustOverride Function CreateBlockTable() As CProcessBlockTable
		Public MustOverride Function CreateBlockDesc() As CProcessBlockDesc
		Public MustOverride Function CreateBlockData() As CProcessBlockData
		Public MustOverride ReadOnly Property IsSimulated() As Boolean
		Public MustOverride ReadOnly Property UseAlarmSequence() As Boolean
		Public MustOverride ReadOnly Property ASRRate() As Double
		Public MustOverride ReadOnly Property MirrorRate() As Short
		Public MustOverride ReadOnly Property AlarmRate() As Short
	End Class

	''' <summary>The list of blocks of a model.</summary>
	Public MustInherit Class CProcessBlockTable
		Public MustOverride Function Open() As Boolean
		Public MustOverride Sub Close()
		Public MustOverride ReadOnly Property BlockCount() As Integer
		Public MustOverride Sub GetBlockInfo(ByVal anIndex As Integer, ByRef aKey As CProcessKey, ByRef astrName As String)
	End Class

	''' <summary>Builds a block with its tags.</summary>
	Public MustInherit Class CProcessBlockDesc
		Public MustOverride Function CreateBlock(ByVal aKey As CProcessKey, ByVal astrName As String) As CProcessBlock
	End Class

	''' <summary>Loads the start values of a block's tags.</summary>
	Public MustInherit Class CProcessBlockData
		Public MustOverride Function Load(ByVal aBlock As CProcessBlock) As Boolean
	End Class

	''' <summary>The group tree of a model: each group's name and its parent's name (empty for a root).</summary>
	Public MustInherit Class CProcessGroupTable
		Public MustOverride ReadOnly Property GroupCount() As Integer
		Public MustOverride Sub GetGroupInfo(ByVal anIndex As Integer, ByRef astrName As String, ByRef astrParent As String)
	End Class

	''' <summary>Builds a group.</summary>
	Public MustInherit Class CProcessGroupDesc
		Public MustOverride Function CreateGroup(ByVal astrName As String) As CProcessGroup
	End Class

End Namespace
