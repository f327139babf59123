' Stand-in for the library MIDETRA.DTM.Model.ChannelModel (channel bases and modules): a small
' working replacement written for this project.
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports MIDETRA.DTM.Model.DataModel

Namespace MIDETRA.DTM.Model.ChannelModel

	''' <summary>The channel part of a model: a database file of the model's kind whose _CHANNELS
	''' table (Name, Label) lists the device's channels.</summary>
	Public MustInherit Class CChannelBase
		Inherits CModelFile

		Protected Sub New(ByVal aDatabase As CModelDatabase, ByVal astrProtocol As String)
			MyBase.New(aDatabase, astrProtocol)
		End Sub
	End Class

	Public Class CZenvitecChannelBase
		Inherits CChannelBase

		Public Sub New(ByVal aDatabase As CModelDatabase, ByVal astrProtocol As String)
			MyBase.New(aDatabase, astrProtocol)
		End Sub
	End Class

	Public MustInherit Class CChannelModule
	End Class

	''' <summary>The channels of a connected device, with their labels in the current language.</summary>
	Public Class CZenvitecChannelModule
		Inherits CChannelModule

		Private m_EventLog As IEventLog
		Private m_Base As CZenvitecChannelBase = Nothing
		Private m_Channels As New ArrayList
		Private m_LanguageTable As CLanguageTable = Nothing

		Public Sub New(ByVal aEventLog As IEventLog)
			m_EventLog = aEventLog
		End Sub

		Public Function Create(ByVal aBase As CChannelBase) As Boolean
			m_Base = TryCast(aBase, CZenvitecChannelBase)
			Return Not m_Base Is Nothing AndAlso m_Base.ModelDatabase.IsOpen
		End Function

		Public Function Init(ByVal aBase As CChannelBase) As Boolean
			Dim aTable As DataTable = aBase.ModelDatabase.Table("_CHANNELS")
			If aTable Is Nothing Then
				CTraceLog.TraceErrorCC(m_EventLog, "no _CHANNELS in {0}", aBase.Name)
				Return False
			End If
			m_Channels.Clear()
			For Each aRow As DataRow In aTable.Rows
				m_Channels.Add(New String() {CModelDatabase.Item(aRow, "Name"), CModelDatabase.Item(aRow, "Label")})
			Next
			m_LanguageTable = aBase.LanguageTable
			Return True
		End Function

		Public Sub SetLanguage(ByVal aLanguageTable As CLanguageTable)
			m_LanguageTable = aLanguageTable
		End Sub

		Public ReadOnly Property ChannelCount() As Integer
			Get
				Return m_Channels.Count
			End Get
		End Property

		Public ReadOnly Property ChannelName(ByVal anIndex As Integer) As String
			Get
				Return DirectCast(m_Channels(anIndex), String())(0)
			End Get
		End Property

		''' <summary>The channel's label, as the _STRING text of the current language.</summary>
		Public ReadOnly Property ChannelLabel(ByVal anIndex As Integer) As String
			Get
				Dim strKey As String = DirectCast(m_Channels(anIndex), String())(1)
				If m_LanguageTable Is Nothing Then Return strKey
				Return m_LanguageTable.GetText("_STRING", strKey)
			End Get
		End Property
	End Class

End Namespace
