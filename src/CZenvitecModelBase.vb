' Serves as the CModelBase for a DTM model database and builds communication and channel parts
' through creator delegates handed in as a TCreators bundle. CreateCommunicationBase and
' CreateChannelBase open the model database and read the primary protocol from the main table.
' They then ask the SDC table for that protocol's file name and pass all three to the matching
' creator. A created base is cached and returned on later calls. Close releases the block table,
' the model database and any base created so far. Several rate and flag properties return fixed
' values.
Imports MIDETRA.DTM.PrivateFunctions
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase
Imports ICS.Libraries.Core
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.ChannelModel
Imports MIDETRA.DTM.Model.CommunicationModel

''' <summary>Das ist die Zugriffsklasse auf das DTM-Modell</summary>
''' 
Public Class CZenvitecModelBase
	Inherits CModelBase

	''' <summary>
	''' Database creators receive the model database, the file name read from the SDC table and the
	''' protocol name; module creators receive only the event log.
	''' </summary>
	Public Delegate Function DatabaseCreatorDelegate(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String) As CZenvitecCommunicationBase
	Public Delegate Function ModuleCreatorDelegate(ByVal aEventLog As IEventLog) As CZenvitecCommunicationModule
	Public Delegate Function ChannelDatabaseCreatorDelegate(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String) As CZenvitecChannelBase
	Public Delegate Function ChannelModuleCreatorDelegate(ByVal aEventLog As IEventLog) As CZenvitecChannelModule

	''' <summary>
	''' Dictionary name that the constructor pairs with the database name and the LCID in
	''' CDictionaryDesc.
	''' </summary>
	Private Const DTMDICTIONARY As String = "DTMDictionary"


	''' <summary>
	''' Any delegate may be Nothing; the matching Create method then returns Nothing and calls
	''' nothing. strBusCategory is only stored.
	''' </summary>
	Public Structure TCreators
		Public strBusCategory As String
		Public pDatabaseCreator As DatabaseCreatorDelegate
		Public pModuleCreator As ModuleCreatorDelegate
		Public pChannelDatabaseCreator As ChannelDatabaseCreatorDelegate
		Public pChannelModuleCreator As ChannelModuleCreatorDelegate
		Public Sub New(ByVal strBusCategory As String, ByVal pDatabaseCreator As DatabaseCreatorDelegate, ByVal pModuleCreator As ModuleCreatorDelegate, ByVal pChannelDatabaseCreator As ChannelDatabaseCreatorDelegate, ByVal pChannelModuleCreator As ChannelModuleCreatorDelegate)
			Me.strBusCategory = strBusCategory
			Me.pDatabaseCreator = pDatabaseCreator
			Me.pModuleCreator = pModuleCreator
			Me.pChannelDatabaseCreator = pChannelDatabaseCreator
			Me.pChannelModuleCreator = pChannelModuleCreator
		End Sub
	End Structure



	Private m_ModelDatabase As CZenvitecModelDatabase = Nothing
	Private m_CommunicationBase As CZenvitecCommunicationBase = Nothing
	Private m_ChannelBase As CZenvitecChannelBase = Nothing
	Private m_EventLog As IEventLog = Nothing
	Private m_BlockTable As CZenvitecBlockTable = Nothing
	Private m_Creators As TCreators


	''' <summary>Erstellt eine Verbindung zur DTM-Datenbank
	''' </summary>
	''' <remarks></remarks>
	Public Sub New(ByVal astrRootPath As String, ByVal astrFileName As String, ByVal aVersion As CVersionDesc, ByVal anLCID As Integer, ByVal aEventLog As IEventLog, ByVal aCreators As TCreators)
		' The creators are stored first. The model database is always built here, which is why
		' later members use it without a Nothing check.
		m_Creators = aCreators
		Dim dictionaryDesc As CDictionaryDesc
		' The database name is derived from the file name, so the dictionary description matches
		' this database in its language.
		Dim strDatabaseName As String = CZenvitecDatabase.GetDatabaseNameFromFileName(astrFileName)
		dictionaryDesc = New CDictionaryDesc(strDatabaseName, DTMDICTIONARY, anLCID)
		m_ModelDatabase = New CZenvitecModelDatabase(astrRootPath, astrFileName, aVersion, dictionaryDesc, aEventLog)
		m_EventLog = aEventLog
	End Sub


	Public Overrides ReadOnly Property IsWriteStartValues() As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>Schließt die Verbindung zur DTM-Datenbank
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub Close()
		' The block table and the two bases exist only after their Create methods have run, hence
		' the checks. The model database is closed in every case.
		If Not m_BlockTable Is Nothing Then
			m_BlockTable.Close()
		End If
		m_ModelDatabase.Close()
		If Not m_CommunicationBase Is Nothing Then
			m_CommunicationBase.Close()
		End If
		If Not m_ChannelBase Is Nothing Then
			m_ChannelBase.Close()
		End If
		MyBase.Close()
	End Sub


	Public Overrides ReadOnly Property ModelDatabase() As CModelDatabase
		Get
			Return m_ModelDatabase
		End Get
	End Property

	''' <summary>
	''' Reads from the base made by CreateCommunicationBase, so that call must have returned a base
	''' first; ChannelModelDatabase depends on CreateChannelBase in the same way.
	''' </summary>
	Public Overrides ReadOnly Property ComModelDatabase() As CModelDatabase
		Get
			Return m_CommunicationBase.ModelDatabase
		End Get
	End Property

	Public Overrides ReadOnly Property ChannelModelDatabase() As CModelDatabase
		Get
			Return m_ChannelBase.ModelDatabase
		End Get
	End Property

	''' <summary>
	''' Every table gets the same three-letter code made from the LCID.
	''' </summary>
	Public Overrides Function OpenLanguage(ByVal anLCID As Integer) As Boolean
		Dim bRes As Boolean

		Dim strLCID As String = CDictionaryDesc.LCIDToThreeLetterISO(anLCID)
		bRes = m_ModelDatabase.OpenLanguage(strLCID)
		If Not m_CommunicationBase Is Nothing Then
			' The non-short-circuit And still opens every later language after a failure. For
			' example, model True, communication False, channel True gives False, yet the channel
			' language is still opened.
			bRes = bRes And m_CommunicationBase.OpenLanguage(strLCID)
		End If
		If Not m_ChannelBase Is Nothing Then
			bRes = bRes And m_ChannelBase.OpenLanguage(strLCID)
		End If
		Return bRes
	End Function

	Public Overrides ReadOnly Property LanguageTable() As ICS.Libraries.Core.CLanguageTable
		Get
			Return m_ModelDatabase.LanguageTable
		End Get
	End Property
	Public Overrides ReadOnly Property ComLanguageTable() As ICS.Libraries.Core.CLanguageTable
		Get
			' Nothing until CreateCommunicationBase has succeeded.
			If Not m_CommunicationBase Is Nothing Then
				Return m_CommunicationBase.LanguageTable
			End If
			Return Nothing
		End Get
	End Property
	Public Overrides ReadOnly Property ChannelLanguageTable() As ICS.Libraries.Core.CLanguageTable
		Get
			If Not m_ChannelBase Is Nothing Then
				Return m_ChannelBase.LanguageTable
			End If
			Return Nothing
		End Get
	End Property

	''' <summary>Erzeugt eine CommunicationBase mit Hilfe einer Zuordnungstabelle</summary>
	''' 
	Public Overrides Function CreateCommunicationBase() As CCommunicationBase
		' Returns the cached base, so the creator runs at most once per successful creation.
		If Not m_CommunicationBase Is Nothing Then
			Return m_CommunicationBase
		End If
		Dim pDatabaseCreator As DatabaseCreatorDelegate
		pDatabaseCreator = m_Creators.pDatabaseCreator
		If pDatabaseCreator Is Nothing Then
			Return Nothing
		End If

		' The database must be open before the main table and the SDC table can be read from it.
		If Not m_ModelDatabase.Open() Then
			Return Nothing
		End If

		Dim mainTable As New CZenvitecMainTable
		If Not mainTable.Open(m_ModelDatabase) Then
			Return Nothing
		End If

		Dim strProtocol As String = mainTable.PrimProtocol
		' An empty protocol is logged and nothing is cached, so a later call repeats the whole
		' sequence.
		If strProtocol = String.Empty Then
			CTraceLog.TraceErrorCC(m_EventLog, "no protocol (see. key PROTOCOL) defined in main table")
			Return Nothing
		End If

		Dim sdcTable As New CZenvitecSDCTable
		If Not sdcTable.Open(m_ModelDatabase, strProtocol) Then
			Return Nothing
		End If
		' The device base file for this protocol. CreateChannelBase differs only in asking for the
		' channel base and using the channel creator.
		Dim strFileName As String = sdcTable.GetDeviceBase()
		' If the creator returns Nothing, the field stays Nothing and the next call tries again.
		m_CommunicationBase = pDatabaseCreator(m_ModelDatabase, strFileName, strProtocol)
		Return m_CommunicationBase
	End Function

	''' <summary>Erzeugt eine ChannelBase mit Hilfe einer Zuordnungstabelle</summary>
	''' 
	Public Overrides Function CreateChannelBase() As CChannelBase
		If Not m_ChannelBase Is Nothing Then
			Return m_ChannelBase
		End If

		Dim pChannelDatabaseCreator As ChannelDatabaseCreatorDelegate
		pChannelDatabaseCreator = m_Creators.pChannelDatabaseCreator
		If pChannelDatabaseCreator Is Nothing Then
			Return Nothing
		End If

		If Not m_ModelDatabase.Open() Then
			Return Nothing
		End If

		Dim mainTable As New CZenvitecMainTable
		If Not mainTable.Open(m_ModelDatabase) Then
			Return Nothing
		End If

		Dim strProtocol As String = mainTable.PrimProtocol
		If strProtocol = String.Empty Then
			CTraceLog.TraceErrorCC(m_EventLog, "no protocol (see. key PROTOCOL) defined in main table")
			Return Nothing
		End If

		Dim sdcTable As New CZenvitecSDCTable
		If Not sdcTable.Open(m_ModelDatabase, strProtocol) Then
			Return Nothing
		End If
		Dim strFileName As String = sdcTable.GetChannelBase()
		m_ChannelBase = pChannelDatabaseCreator(m_ModelDatabase, strFileName, strProtocol)
		Return m_ChannelBase
	End Function

	''' <summary>Erzeugt ein CommunicationModule mit Hilfe des zugehörigen CommunicationBase
	''' </summary>
	''' <returns>Ein CommunicationModule</returns>
	''' 
	Public Overrides Function CreateCommunicationModule() As CCommunicationModule
		' Nothing is cached here, so each call asks the creator for a new module.
		Dim pModuleCreator As ModuleCreatorDelegate = m_Creators.pModuleCreator
		If pModuleCreator Is Nothing Then
			Return Nothing
		End If
		Return pModuleCreator(m_EventLog)
	End Function

	Public Overrides Function CreateChannelModule() As CChannelModule
		Dim pChannelModuleCreator As ChannelModuleCreatorDelegate = m_Creators.pChannelModuleCreator
		If pChannelModuleCreator Is Nothing Then
			Return Nothing
		End If
		Return pChannelModuleCreator(m_EventLog)
	End Function

	''' <summary>Erzeugt die DTM-Modell-Datenbank
	''' </summary>
	''' <returns>TRUE wenn die Datenbank erfolgreich erzeugt wurde.</returns>
	''' <remarks></remarks>
	Public Overrides Function Open() As Boolean
		Return m_ModelDatabase.Open()
	End Function

	Public Overrides ReadOnly Property IsOpen() As Boolean
		Get
			Return m_ModelDatabase.IsOpen
		End Get
	End Property

	Public Overrides Function GetGroupTable() As CProcessGroupTable
		' A new group table on each call, while CreateBlockTable keeps one block table for Close
		' to release.
		Return New CZenvitecGroupTable(m_ModelDatabase)
	End Function

	Public Overrides Function CreateGroupDesc() As CProcessGroupDesc
		Return New CZenvitecGroupDesc(m_ModelDatabase)
	End Function

	Public Overrides Function CreateBlockTable() As CProcessBlockTable
		If (m_BlockTable Is Nothing) Then
			m_BlockTable = New CZenvitecBlockTable(m_ModelDatabase)
		End If
		Return m_BlockTable
	End Function

	Public Overrides Function CreateBlockDesc() As CProcessBlockDesc
		Return New CZenvitecBlockDesc(m_ModelDatabase)
	End Function

	Public Overrides Function CreateBlockData() As CProcessBlockData
		' Unlike the block table, a new object is made on each call.
		Return New CZenvitecBlockData(m_BlockDependTables)
	End Function


	''' <summary>Liefert TRUE, wenn das Modell simuliert (also keine physikalische Verbindung des Modells vorhanden ist)
	''' </summary>
	''' <remarks></remarks>
	Public Overrides ReadOnly Property IsSimulated() As Boolean
		Get
			' Always True for this model.
			Return True
		End Get
	End Property


	Public Overrides ReadOnly Property UseAlarmSequence() As Boolean
		Get
			Return False
		End Get
	End Property

	''' <summary>Liefert die Aufrufrate für das ASR-Objekt
	''' </summary>
	''' <remarks></remarks>
	Public Overrides ReadOnly Property ASRRate() As Double
		Get
			' Fixed rates that override the base settings.
			Return 1.0
		End Get
	End Property

	''' <summary>Enthält die Aufrufrate für das MirrorObjekt
	''' </summary>
	''' <remarks></remarks>
	Public Overrides ReadOnly Property MirrorRate() As Short
		Get
			Return 1
		End Get
	End Property

	Public Overrides ReadOnly Property AlarmRate() As Short
		Get
			Return 1
		End Get
	End Property


End Class
