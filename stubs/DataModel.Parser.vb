' Stand-in for the library MIDETRA.DTM.Model.DataModel (the dependency parser of the model): a plain
' stand-in written for this project. It hands out the model's tables and the references in them
' (parameter references, text references) but evaluates no expressions.
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase

Namespace MIDETRA.DTM.Model.DataModel

	''' <summary>Rows of a model table, with the blocks whose parameters the rows name.</summary>
	Public Class CZenvitecDependTable
		Private m_Table As DataTable
		Private m_Blocks As CProcessBlockList

		Public Sub New(ByVal aTable As DataTable, ByVal aBlocks As CProcessBlockList)
			m_Table = aTable
			m_Blocks = aBlocks
		End Sub

		''' <summary>The rows that meet the condition, sorted by the columns in astrSort unless it is empty.</summary>
		Public Function [Select](ByVal aCondition As CSelectCondition, ByVal astrSort As String) As CZenvitecDependTable
			Dim aTable As DataTable = m_Table.Clone()
			For Each aRow As DataRow In m_Table.Rows
				If aCondition.Matches(aRow) Then aTable.ImportRow(aRow)
			Next
			If astrSort <> String.Empty Then
				aTable.DefaultView.Sort = astrSort
				aTable = aTable.DefaultView.ToTable()
			End If
			Return New CZenvitecDependTable(aTable, m_Blocks)
		End Function

		''' <summary>The expression in the row's column, as text.</summary>
		Public Function GetDepend(ByVal aRow As DataRow, ByVal astrColumn As String) As String
			Return CModelDatabase.Item(aRow, astrColumn)
		End Function

		''' <summary>The value column of the first row whose key column holds the key; empty if none.</summary>
		Public Function GetRefItem(ByVal astrKeyColumn As String, ByVal astrValueColumn As String, ByVal astrKey As String) As String
			Return CModelDatabase.Item(CModelDatabase.FindRow(m_Table, astrKeyColumn, astrKey), astrValueColumn)
		End Function

		Public ReadOnly Property RowCount() As Integer
			Get
				Return m_Table.Rows.Count
			End Get
		End Property

		Public Function GetItem(ByVal anRow As Integer, ByVal astrColumn As String) As String
			Return CModelDatabase.Item(m_Table.Rows(anRow), astrColumn)
		End Function

		''' <summary>The parameter the row names (columns Block and Name).</summary>
		Public Function GetTag(ByVal anRow As Integer) As CProcessTag
			Dim strBlock As String = GetItem(anRow, "Block")
			For i As Integer = 0 To m_Blocks.Count - 1
				If m_Blocks(i).Name = strBlock Then Return m_Blocks(i).GetTag(GetItem(anRow, "Name"))
			Next
			Return Nothing
		End Function
	End Class

	''' <summary>The four collections a parse produces.</summary>
	Public Class CParserCollection
		Private m_Dependences As Hashtable
		Private m_LangDependences As Hashtable
		Private m_FuncDependences As Hashtable
		Private m_DependenceTables As Hashtable

		Public Sub New(ByVal aDependences As Hashtable, ByVal aLangDependences As Hashtable, ByVal aFuncDependences As Hashtable, ByVal aDependenceTables As Hashtable)
			m_Dependences = If(aDependences, New Hashtable)
			m_LangDependences = If(aLangDependences, New Hashtable)
			m_FuncDependences = If(aFuncDependences, New Hashtable)
			m_DependenceTables = If(aDependenceTables, New Hashtable)
		End Sub

		''' <summary>Parameter references (block.name to the referenced name).</summary>
		Public ReadOnly Property Dependences() As Hashtable
			Get
				Return m_Dependences
			End Get
		End Property

		''' <summary>The CLangDepend of each text reference.</summary>
		Public ReadOnly Property LangDependences() As Hashtable
			Get
				Return m_LangDependences
			End Get
		End Property

		''' <summary>Function expressions by name.</summary>
		Public ReadOnly Property FuncDependences() As Hashtable
			Get
				Return m_FuncDependences
			End Get
		End Property

		''' <summary>The parsed tables by name.</summary>
		Public ReadOnly Property DependenceTables() As Hashtable
			Get
				Return m_DependenceTables
			End Get
		End Property
	End Class

	''' <summary>A text of a parameter that follows the language: its label names a _LANGUAGE text.</summary>
	Public Class CLangDepend
		Private m_Parameter As CParameter
		Private m_strTextId As String

		Public Sub New(ByVal aParameter As CParameter, ByVal astrTextId As String)
			m_Parameter = aParameter
			m_strTextId = astrTextId
		End Sub

		Public Sub SetLanguage(ByVal aLanguageTable As CLanguageTable)
			m_Parameter.Label = aLanguageTable.GetText("_LANGUAGE", m_strTextId)
		End Sub
	End Class

	''' <summary>The model's global validation (main table, GLOBALVALIDATE); it records the actions it runs for.</summary>
	Public Class CGlobalValidate
		Private m_strExpression As String
		Private m_nExecuted As CCallContext.eAction = CCallContext.eAction.caNone
		Private m_nNotified As CCallContext.eAction = CCallContext.eAction.caNone

		Public Sub New(ByVal astrExpression As String)
			m_strExpression = astrExpression
		End Sub

		Public Sub Execute(ByVal anAction As CCallContext.eAction)
			m_nExecuted = anAction
		End Sub

		Public Sub NotifyAction(ByVal anAction As CCallContext.eAction)
			m_nNotified = anAction
		End Sub

		Public ReadOnly Property LastExecuted() As CCallContext.eAction
			Get
				Return m_nExecuted
			End Get
		End Property

		Public ReadOnly Property LastNotified() As CCallContext.eAction
			Get
				Return m_nNotified
			End Get
		End Property
	End Class

	''' <summary>Parses the tables of a model database into depend tables and reference collections.</summary>
	Public Class CZenvitecDependParser
		Private m_Database As CZenvitecModelDatabase
		Private m_Blocks As New CProcessBlockList
		Private m_Collection As New CParserCollection(Nothing, Nothing, Nothing, Nothing)

		Public Sub New(ByVal aDatabase As CZenvitecModelDatabase, ByVal aProvider As IDependParseProvider, ByVal aEventLog As IEventLog)
			m_Database = aDatabase
		End Sub

		''' <summary>"@TEMP" references the parameter TEMP.</summary>
		Public Shared Function IsParamRef(ByVal astrText As String) As Boolean
			Return Not astrText Is Nothing AndAlso astrText.Length > 1 AndAlso astrText.StartsWith("@")
		End Function

		Public Shared Function GetNameFromRef(ByVal astrRef As String) As String
			Return astrRef.Substring(1)
		End Function

		''' <summary>Takes the mirror's model; False unless the database is open.</summary>
		Public Function Create(ByVal aGroups As CProcessGroupList, ByVal aBlocks As CProcessBlockList, ByVal aBlockKey As CProcessKey, ByVal aGlobalData As IMirrorGlobalData, ByVal aNotify As IFunctionNotify) As Boolean
			m_Blocks = aBlocks
			Return m_Database.IsOpen
		End Function

		Public Property Dependences() As CParserCollection
			Get
				Return m_Collection
			End Get
			Set(ByVal Value As CParserCollection)
				m_Collection = Value
			End Set
		End Property

		Private Function Parse(ByVal aTable As DataTable, ByVal astrName As String) As CZenvitecDependTable
			If aTable Is Nothing Then Return Nothing
			Dim aDepend As New CZenvitecDependTable(aTable, m_Blocks)
			m_Collection.DependenceTables(astrName) = aDepend
			Return aDepend
		End Function

		Public Function ParseBlockLinkedTable(ByVal aTable As CZenvitecSDCTable) As CZenvitecDependTable
			Return Parse(aTable.Table, "_SDC")
		End Function

		Public Function ParseGroups() As CZenvitecDependTable
			Return Parse(m_Database.Table(CZenvitecJoinedTreeTable.TableName), CZenvitecJoinedTreeTable.TableName)
		End Function

		Public Function ParseSeparators() As CZenvitecDependTable
			Return Parse(m_Database.Table("_SEPARATORS"), "_SEPARATORS")
		End Function

		''' <summary>Also collects the block's parameter references (PARAMCLASS "@name") and text references (Label).</summary>
		Public Function ParseBlock(ByVal aBlock As CBlock) As CZenvitecDependTable
			Dim aDepend As CZenvitecDependTable = Parse(m_Database.Table(aBlock.Name), aBlock.Name)
			If aDepend Is Nothing Then Return Nothing
			For i As Integer = 0 To aDepend.RowCount - 1
				Dim strKey As String = aBlock.Name & "." & aDepend.GetItem(i, "Name")
				Dim strParamClass As String = aDepend.GetItem(i, "PARAMCLASS")
				If IsParamRef(strParamClass) Then m_Collection.Dependences(strKey) = GetNameFromRef(strParamClass)
				Dim strTextId As String = String.Empty
				Dim aParameter As CParameter = TryCast(aBlock.GetTag(aDepend.GetItem(i, "Name")), CParameter)
				If Not aParameter Is Nothing AndAlso CZenvitecLanguageTable.IsTextRef(aDepend.GetItem(i, "Label"), strTextId) Then
					m_Collection.LangDependences(strKey) = New CLangDepend(aParameter, strTextId)
				End If
			Next
			Return aDepend
		End Function

		''' <summary>The main table; the sort and function arguments are not used by this stand-in.</summary>
		Public Function ParseTable(ByVal aTable As CZenvitecMainTable, ByVal astrSort As String, ByVal abFunctions As Boolean) As CZenvitecDependTable
			Return Parse(aTable.Table, "_MAIN")
		End Function

		''' <summary>Closes the model database the parser was opened on.</summary>
		Public Sub CloseModelBase()
			m_Database.Close()
		End Sub

	End Class

End Namespace
