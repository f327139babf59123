' Stand-in for the library MIDETRA.DTM.Model.DataModel (the model database and its tables):
' a small working replacement written for this project, not the original library.
Imports System.IO
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase

Namespace MIDETRA.DTM.Model.DataModel

	''' <summary>
	''' A database file of the model's kind (see CDatabaseFile), with its dictionary: the table
	''' named by the dictionary holds Language, Table, Key and Text per row.
	''' </summary>
	Public Class CModelDatabase
		Private m_strPath As String
		Private m_strDictionary As String
		Private m_strLanguage As String
		Protected m_EventLog As IEventLog
		Private m_Data As DataSet = Nothing
		Private m_LanguageTable As CZenvitecLanguageTable = Nothing

		''' <summary>astrLanguage (ISO 639-2) is the language Open loads first.</summary>
		Public Sub New(ByVal astrPath As String, ByVal astrDictionary As String, ByVal aEventLog As IEventLog, ByVal astrLanguage As String)
			m_strPath = astrPath
			m_strDictionary = astrDictionary
			m_EventLog = aEventLog
			m_strLanguage = astrLanguage
		End Sub

		Public ReadOnly Property Language() As String
			Get
				Return m_strLanguage
			End Get
		End Property

		Public ReadOnly Property FilePath() As String
			Get
				Return m_strPath
			End Get
		End Property

		''' <summary>Reads the file and the texts of the first language; False (traced) when the file is missing or malformed.</summary>
		Public Function Open() As Boolean
			If Not m_Data Is Nothing Then Return True
			Try
				m_Data = CDatabaseFile.Read(m_strPath)
			Catch ex As Exception
				CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
			End Try
			If m_Data Is Nothing Then
				CTraceLog.TraceErrorCC(m_EventLog, "cannot open database {0}", m_strPath)
				Return False
			End If
			OpenLanguage(m_strLanguage)
			Return True
		End Function

		Public Sub Close()
			m_Data = Nothing
		End Sub

		Public ReadOnly Property IsOpen() As Boolean
			Get
				Return Not m_Data Is Nothing
			End Get
		End Property

		''' <summary>The table of the open database, Nothing if it has none of that name.</summary>
		Public Function Table(ByVal astrName As String) As DataTable
			If m_Data Is Nothing OrElse Not m_Data.Tables.Contains(astrName) Then Return Nothing
			Return m_Data.Tables(astrName)
		End Function

		Friend Function AddTable(ByVal aTable As DataTable) As DataTable
			If m_Data.Tables.Contains(aTable.TableName) Then m_Data.Tables.Remove(aTable.TableName)
			m_Data.Tables.Add(aTable)
			Return aTable
		End Function

		''' <summary>Loads the texts of a language (ISO 639-2 code); False if the dictionary has none.</summary>
		Public Function OpenLanguage(ByVal astrLanguage As String) As Boolean
			Dim aDictionary As DataTable = Table(m_strDictionary)
			If aDictionary Is Nothing Then Return False
			Dim aLanguage As New CZenvitecLanguageTable(astrLanguage)
			Dim bFound As Boolean = False
			For Each aRow As DataRow In aDictionary.Rows
				If String.Compare(Item(aRow, "Language"), astrLanguage, True) = 0 Then
					aLanguage.AddText(Item(aRow, "Table"), Item(aRow, "Key"), Item(aRow, "Text"))
					bFound = True
				End If
			Next
			If bFound Then m_LanguageTable = aLanguage
			Return bFound
		End Function

		Public ReadOnly Property LanguageTable() As CLanguageTable
			Get
				Return m_LanguageTable
			End Get
		End Property

		''' <summary>The device versions the model supports, from the table _VERSION (Min, Max).</summary>
		Public ReadOnly Property VersionRange() As CProcessRange
			Get
				Dim aTable As DataTable = Table("_VERSION")
				If aTable Is Nothing OrElse aTable.Rows.Count = 0 Then Return Nothing
				Return New CProcessRange(Double.Parse(Item(aTable.Rows(0), "Min"), Globalization.CultureInfo.InvariantCulture), _
										 Double.Parse(Item(aTable.Rows(0), "Max"), Globalization.CultureInfo.InvariantCulture))
			End Get
		End Property

		''' <summary>The first row whose column holds the value; Nothing if none.</summary>
		Public Shared Function FindRow(ByVal aTable As DataTable, ByVal astrColumn As String, ByVal astrValue As String) As DataRow
			For Each aRow As DataRow In aTable.Rows
				If Item(aRow, astrColumn) = astrValue Then Return aRow
			Next
			Return Nothing
		End Function

		''' <summary>The cell as text; empty for a missing row, column or value.</summary>
		Public Shared Function Item(ByVal aRow As DataRow, ByVal astrColumn As String) As String
			If aRow Is Nothing OrElse Not aRow.Table.Columns.Contains(astrColumn) Then Return String.Empty
			Return Convert.ToString(aRow(astrColumn))
		End Function
	End Class

	''' <summary>A part of the model (communication, channels) kept in a database file of its own.</summary>
	Public MustInherit Class CModelFile
		Private m_Database As CModelDatabase
		Private m_strProtocol As String

		Protected Sub New(ByVal aDatabase As CModelDatabase, ByVal astrProtocol As String)
			m_Database = aDatabase
			m_strProtocol = astrProtocol
		End Sub

		Public Function Open() As Boolean
			Return m_Database.Open()
		End Function

		Public Sub Close()
			m_Database.Close()
		End Sub

		Public ReadOnly Property Name() As String
			Get
				Return Path.GetFileName(m_Database.FilePath)
			End Get
		End Property

		Public ReadOnly Property Protocol() As String
			Get
				Return m_strProtocol
			End Get
		End Property

		Public ReadOnly Property ModelDatabase() As CModelDatabase
			Get
				Return m_Database
			End Get
		End Property

		Public Function OpenLanguage(ByVal astrLanguage As String) As Boolean
			Return m_Database.OpenLanguage(astrLanguage)
		End Function

		Public ReadOnly Property LanguageTable() As CLanguageTable
			Get
				Return m_Database.LanguageTable
			End Get
		End Property
	End Class

	''' <summary>The model database of a DTM: a file under the root path, named after its database.</summary>
	Public Class CZenvitecModelDatabase
		Inherits CModelDatabase

		Private m_strRootPath As String

		Public Sub New(ByVal astrRootPath As String, ByVal astrFileName As String, ByVal aVersion As CVersionDesc, ByVal aDictionary As CDictionaryDesc, ByVal aEventLog As IEventLog)
			MyBase.New(Path.Combine(astrRootPath, astrFileName), aDictionary.Dictionary, aEventLog, CDictionaryDesc.LCIDToThreeLetterISO(aDictionary.LCID))
			m_strRootPath = astrRootPath
		End Sub

		Public ReadOnly Property RootPath() As String
			Get
				Return m_strRootPath
			End Get
		End Property

		Public ReadOnly Property EventLog() As IEventLog
			Get
				Return m_EventLog
			End Get
		End Property

		Public ReadOnly Property Database() As CZenvitecDatabase
			Get
				Return New CZenvitecDatabase(Me)
			End Get
		End Property

		''' <summary>The device block: the first block that is not the main parameter table.</summary>
		Public ReadOnly Property SingletonBlockName() As String
			Get
				Dim aBlocks As DataTable = Table("_BLOCKS")
				If Not aBlocks Is Nothing Then
					For Each aRow As DataRow In aBlocks.Rows
						If Item(aRow, "Name") <> CMainParameterTable.BlockName Then Return Item(aRow, "Name")
					Next
				End If
				Return String.Empty
			End Get
		End Property
	End Class

	''' <summary>Operations on the tables of a model database.</summary>
	Public Class CZenvitecDatabase
		Private m_Database As CZenvitecModelDatabase

		Public Sub New(ByVal aDatabase As CZenvitecModelDatabase)
			m_Database = aDatabase
		End Sub

		''' <summary>"Device.zdb" gives "Device".</summary>
		Public Shared Function GetDatabaseNameFromFileName(ByVal astrFileName As String) As String
			Return Path.GetFileNameWithoutExtension(astrFileName)
		End Function

		''' <summary>
		''' Puts the main parameter table first in _BLOCKS and adds the main parameters of the
		''' description that the model's own _MAINPARAMTABLE lacks.
		''' </summary>
		Public Function CreateMainBlock(ByVal aDesc As CMainBlockDesc) As Boolean
			Dim aBlocks As DataTable = m_Database.Table("_BLOCKS")
			If aBlocks Is Nothing Then Return False
			Dim aMain As DataTable = m_Database.Table(CMainParameterTable.BlockName)
			If aMain Is Nothing Then aMain = m_Database.AddTable(CZenvitecBlockDesc.NewParameterTable(CMainParameterTable.BlockName))
			For Each aParam As String() In aDesc.Parameters
				If CModelDatabase.FindRow(aMain, "Name", aParam(0)) Is Nothing Then aMain.Rows.Add(aParam(0), aParam(1), aParam(2))
			Next
			Dim aMainRow As DataRow = CModelDatabase.FindRow(aBlocks, "Name", CMainParameterTable.BlockName)
			If Not aMainRow Is Nothing Then aBlocks.Rows.Remove(aMainRow)
			Dim aFirst As DataRow = aBlocks.NewRow()
			aFirst("Name") = CMainParameterTable.BlockName
			aBlocks.Rows.InsertAt(aFirst, 0)
			Return True
		End Function
	End Class

	''' <summary>The texts of one language of a model database.</summary>
	Public Class CZenvitecLanguageTable
		Inherits CLanguageTable

		Private Const cTextRef As String = "_LANGUAGE."

		Public Sub New(ByVal astrLanguageId As String)
			MyBase.New(astrLanguageId)
		End Sub

		''' <summary>"_LANGUAGE.TEMP" is a reference to the _LANGUAGE text TEMP.</summary>
		Public Shared Function IsTextRef(ByVal astrText As String, ByRef astrTextId As String) As Boolean
			If astrText Is Nothing OrElse Not astrText.StartsWith(cTextRef) Then Return False
			astrTextId = astrText.Substring(cTextRef.Length)
			Return True
		End Function
	End Class

	''' <summary>The main table _MAIN: one Name per Type (PROTOCOL, INVALIDVERSION, GLOBALVALIDATE, ...).</summary>
	Public Class CZenvitecMainTable
		Private m_Table As DataTable = Nothing

		Public Function Open(ByVal aDatabase As CModelDatabase) As Boolean
			m_Table = aDatabase.Table("_MAIN")
			Return Not m_Table Is Nothing
		End Function

		Public ReadOnly Property Table() As DataTable
			Get
				Return m_Table
			End Get
		End Property

		''' <summary>The primary protocol, empty when the table names none.</summary>
		Public ReadOnly Property PrimProtocol() As String
			Get
				Return CModelDatabase.Item(CModelDatabase.FindRow(m_Table, "Type", "PROTOCOL"), "Name")
			End Get
		End Property

		Public ReadOnly Property GlobalValidateRow() As DataRow
			Get
				Return CModelDatabase.FindRow(m_Table, "Type", "GLOBALVALIDATE")
			End Get
		End Property
	End Class

	''' <summary>The SDC table _SDC of one protocol: Type and Name per row (DEVICEBASE, CHANNELBASE, ...).</summary>
	Public Class CZenvitecSDCTable
		Private m_Table As DataTable = Nothing

		''' <summary>False when the protocol has no entry.</summary>
		Public Function Open(ByVal aDatabase As CModelDatabase, ByVal astrProtocol As String) As Boolean
			Dim aAll As DataTable = aDatabase.Table("_SDC")
			If aAll Is Nothing Then Return False
			m_Table = aAll.Clone()
			For Each aRow As DataRow In aAll.Rows
				If CModelDatabase.Item(aRow, "Protocol") = astrProtocol Then m_Table.ImportRow(aRow)
			Next
			Return m_Table.Rows.Count > 0
		End Function

		Public ReadOnly Property Table() As DataTable
			Get
				Return m_Table
			End Get
		End Property

		Public Function GetDeviceBase() As String
			Return CModelDatabase.Item(CModelDatabase.FindRow(m_Table, "Type", "DEVICEBASE"), "Name")
		End Function

		Public Function GetChannelBase() As String
			Return CModelDatabase.Item(CModelDatabase.FindRow(m_Table, "Type", "CHANNELBASE"), "Name")
		End Function
	End Class

	''' <summary>The server keys of one protocol, from _SDCPARAM (Protocol, Block, Parameter, ServerKey, RefBlocks).</summary>
	Public Class CSDCParameterTable
		Private m_Rows As New ArrayList

		Public Sub New(ByVal aModelBase As CModelBase, ByVal astrProtocol As String)
			Dim aTable As DataTable = aModelBase.ModelDatabase.Table("_SDCPARAM")
			If aTable Is Nothing Then Return
			For Each aRow As DataRow In aTable.Rows
				If CModelDatabase.Item(aRow, "Protocol") = astrProtocol Then m_Rows.Add(aRow)
			Next
		End Sub

		''' <summary>The parameter's server key (empty if it has none) and the blocks it references.</summary>
		Public Function GetServerKey(ByVal astrBlock As String, ByVal astrParameter As String, ByRef astrRefBlocks() As String) As String
			For Each aRow As DataRow In m_Rows
				If CModelDatabase.Item(aRow, "Block") = astrBlock AndAlso CModelDatabase.Item(aRow, "Parameter") = astrParameter Then
					Dim strRefs As String = CModelDatabase.Item(aRow, "RefBlocks")
					astrRefBlocks = If(strRefs = String.Empty, Nothing, strRefs.Split(","c))
					Return CModelDatabase.Item(aRow, "ServerKey")
				End If
			Next
			astrRefBlocks = Nothing
			Return String.Empty
		End Function
	End Class

	''' <summary>The blocks of a model, from _BLOCKS (Name).</summary>
	Public Class CZenvitecBlockTable
		Inherits CProcessBlockTable

		Private m_Database As CZenvitecModelDatabase
		Private m_Table As DataTable = Nothing

		Public Sub New(ByVal aDatabase As CZenvitecModelDatabase)
			m_Database = aDatabase
		End Sub

		Public Overrides Function Open() As Boolean
			If Not m_Database.Open() Then Return False
			m_Table = m_Database.Table("_BLOCKS")
			Return Not m_Table Is Nothing
		End Function

		Public Overrides Sub Close()
			m_Table = Nothing
		End Sub

		Public Overrides ReadOnly Property BlockCount() As Integer
			Get
				Return If(m_Table Is Nothing, 0, m_Table.Rows.Count)
			End Get
		End Property

		Public Overrides Sub GetBlockInfo(ByVal anIndex As Integer, ByRef aKey As CProcessKey, ByRef astrName As String)
			astrName = CModelDatabase.Item(m_Table.Rows(anIndex), "Name")
			aKey = New CProcessKey(String.Empty, astrName, String.Empty)
		End Sub
	End Class

	''' <summary>Builds a block with one CParameter per row of the block's table (Name, Type, ...).</summary>
	Public Class CZenvitecBlockDesc
		Inherits CProcessBlockDesc

		Private m_Database As CZenvitecModelDatabase

		Public Sub New(ByVal aDatabase As CZenvitecModelDatabase)
			m_Database = aDatabase
		End Sub

		Friend Shared Function NewParameterTable(ByVal astrName As String) As DataTable
			Dim aTable As New DataTable(astrName)
			For Each strColumn As String In New String() {"Name", "Type", "Default", "PARAMCLASS", "Label"}
				aTable.Columns.Add(strColumn)
			Next
			Return aTable
		End Function

		Public Overrides Function CreateBlock(ByVal aKey As CProcessKey, ByVal astrName As String) As CProcessBlock
			Dim aTable As DataTable = m_Database.Table(astrName)
			If aTable Is Nothing Then Return Nothing
			Dim aBlock As New CBlock(aKey, astrName)
			For Each aRow As DataRow In aTable.Rows
				aBlock.AddTag(New CParameter(CModelDatabase.Item(aRow, "Name"), CModelDatabase.Item(aRow, "Type")))
			Next
			Return aBlock
		End Function
	End Class

	''' <summary>Loads start values (the Default column) from the depend tables of the blocks.</summary>
	Public Class CZenvitecBlockData
		Inherits CProcessBlockData

		Private m_DependTables As Hashtable

		Public Sub New(ByVal aDependTables As Hashtable)
			m_DependTables = aDependTables
		End Sub

		Public Overrides Function Load(ByVal aBlock As CProcessBlock) As Boolean
			Dim aTable As CZenvitecDependTable = DirectCast(m_DependTables(aBlock.Key), CZenvitecDependTable)
			If aTable Is Nothing Then Return True
			For i As Integer = 0 To aTable.RowCount - 1
				Dim aTag As CProcessTag = aBlock.GetTag(aTable.GetItem(i, "Name"))
				If Not aTag Is Nothing Then aTag.Value = New CProcessValue(aTable.GetItem(i, "Default"))
			Next
			Return True
		End Function
	End Class

	''' <summary>The groups of a model: _GROUPS lists them, parents first; the _DIRECTORY rows of
	''' _GROUPITEMS (Group, From Table, Name) say which group holds which.</summary>
	Public Class CZenvitecGroupTable
		Inherits CProcessGroupTable

		Private m_Groups As DataTable
		Private m_Items As DataTable

		Public Sub New(ByVal aDatabase As CZenvitecModelDatabase)
			m_Groups = aDatabase.Table("_GROUPS")
			m_Items = aDatabase.Table("_GROUPITEMS")
		End Sub

		Public Overrides ReadOnly Property GroupCount() As Integer
			Get
				Return If(m_Groups Is Nothing, 0, m_Groups.Rows.Count)
			End Get
		End Property

		Public Overrides Sub GetGroupInfo(ByVal anIndex As Integer, ByRef astrName As String, ByRef astrParent As String)
			astrName = CModelDatabase.Item(m_Groups.Rows(anIndex), "Name")
			astrParent = String.Empty
			If m_Items Is Nothing Then Return
			For Each aRow As DataRow In m_Items.Rows
				If CModelDatabase.Item(aRow, "From Table") = "_DIRECTORY" AndAlso CModelDatabase.Item(aRow, "Name") = astrName Then
					astrParent = CModelDatabase.Item(aRow, "Group")
				End If
			Next
		End Sub
	End Class

	Public Class CZenvitecGroupDesc
		Inherits CProcessGroupDesc

		Public Sub New(ByVal aDatabase As CZenvitecModelDatabase)
		End Sub

		Public Overrides Function CreateGroup(ByVal astrName As String) As CProcessGroup
			Return New CGroup(astrName)
		End Function
	End Class

	''' <summary>Joins the group items with the blocks: the table _JOINEDTREE gives each item its block.</summary>
	Public Class CZenvitecJoinedTreeTable
		Public Const TableName As String = "_JOINEDTREE"

		''' <summary>Parameters named _MAIN.* belong to the main block, all others to the first singleton block.</summary>
		Public Shared Function Create(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrSingletonBlocks() As String) As Boolean
			Dim aItems As DataTable = aDatabase.Table("_GROUPITEMS")
			If aItems Is Nothing Then Return False
			Dim aJoined As DataTable = aItems.Copy()
			aJoined.TableName = TableName
			aJoined.Columns.Add("Block")
			For Each aRow As DataRow In aJoined.Rows
				Dim strName As String = CModelDatabase.Item(aRow, "Name")
				If CModelDatabase.Item(aRow, "From Table") <> "_PARAMETER" Then Continue For
				aRow("Block") = If(CMainParameterTable.IsDefined(strName), CMainParameterTable.BlockName, astrSingletonBlocks(0))
			Next
			aDatabase.AddTable(aJoined)
			Return True
		End Function
	End Class

	''' <summary>User roles and their levels, from _USERLEVEL (Role, Level).</summary>
	Public Class CUserLevelTable
		Private m_Table As DataTable = Nothing
		Private m_Levels As New Hashtable

		Public Function Create(ByVal aDatabase As CModelDatabase) As Boolean
			m_Table = aDatabase.Table("_USERLEVEL")
			Return Not m_Table Is Nothing
		End Function

		Public Sub Parse(ByVal aParser As CZenvitecDependParser)
			m_Levels.Clear()
			For Each aRow As DataRow In m_Table.Rows
				m_Levels(Integer.Parse(CModelDatabase.Item(aRow, "Role"))) = Integer.Parse(CModelDatabase.Item(aRow, "Level"))
			Next
		End Sub

		''' <summary>The level of the role; 0 for a role the model does not know.</summary>
		Public Function GetLevelID(ByVal anRole As Integer) As Integer
			If Not m_Levels.Contains(anRole) Then Return 0
			Return CInt(m_Levels(anRole))
		End Function
	End Class

	''' <summary>The standard main parameters (Name, Type, Default) every main block has.</summary>
	Public Class CMainBlockDesc
		Public ReadOnly Property Parameters() As String()()
			Get
				Return New String()() {New String() {"_MAIN.STATE_TRIGGER", "INT", "0"}, _
									   New String() {"_MAIN.ADDITIONAL_INFO_LINE", "STRING", ""}}
			End Get
		End Property
	End Class

	''' <summary>The main parameter table: the block of the parameters named _MAIN.*.</summary>
	Public Class CMainParameterTable
		Public Const BlockName As String = "_MAINPARAMTABLE"

		Public Shared Function IsDefined(ByVal astrName As String) As Boolean
			Return Not astrName Is Nothing AndAlso astrName.StartsWith("_MAIN.")
		End Function

		Public Shared ReadOnly Property BlockKey() As CProcessKey
			Get
				Return New CProcessKey(String.Empty, BlockName, String.Empty)
			End Get
		End Property
	End Class

End Namespace
