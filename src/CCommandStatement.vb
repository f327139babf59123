Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.Core
Imports MIDETRA.DTM.Model.CommunicationModel

''' <summary>Kapselt den Namen des Servers mit einem Wert zu einer Zenvitec-Variable.</summary>
''' 

Public Class CCommandStatement
	Implements ICommandStatement

	Private m_Parent As ICommandStatement = Nothing				' Das vorhergehende VariableValue
	Private m_strServerKeys() As String = Nothing			' Enthält die ZenvitecID's des Namens der Zenvitec-Variablen
	Private m_Values() As CProcessValue = Nothing			' Enthält die Values der Variablen bei der Schreib-Transaction

	Protected Sub New()
	End Sub

	Protected Sub New(ByVal aStatement As ICommandStatement)
		m_Parent = aStatement
		m_strServerKeys = aStatement.ServerKeys
		m_Values = aStatement.Values
	End Sub

	''' <summary>
	''' Puts one key and one value in front of the parent's arrays. For example, key "A" before
	''' parent keys {"B","C"} gives {"A","B","C"}. If the parent is not executable, the keys are
	''' still built but values and Parent stay Nothing, so IsExecutable is False.
	''' </summary>
	Protected Sub New(ByVal astrServerKey As String, ByVal aValue As CProcessValue, ByVal aStatement As ICommandStatement)
		ReDim m_strServerKeys(aStatement.ServerKeys.Length)
		m_strServerKeys(0) = astrServerKey
		Array.Copy(aStatement.ServerKeys, 0, m_strServerKeys, 1, aStatement.ServerKeys.Length)
		If Not aStatement Is Nothing Then
			If Not aStatement.IsExecutable Then
				Return
			End If
			m_Parent = aStatement
			ReDim m_Values(aStatement.Values.Length)
			m_Values(0) = aValue
			Array.Copy(aStatement.Values, 0, m_Values, 1, aStatement.Values.Length)
		End If
	End Sub

	''' <summary>
	''' This statement's keys come first, then the parent's. For example, 2 own keys and 3 parent
	''' keys give 5. With no parent, only the keys are set and the values stay Nothing, so the
	''' statement is not executable.
	''' </summary>
	Protected Sub New(ByVal astrServerKeys() As String, ByVal aValue() As CProcessValue, ByVal aStatement As ICommandStatement)

		If astrServerKeys Is Nothing Then
			Return
		End If
		Dim iOffset As Integer = 0
		If Not aStatement Is Nothing Then
			iOffset = aStatement.ServerKeys.Length
		End If
		ReDim m_strServerKeys(astrServerKeys.Length + iOffset - 1)
		Array.Copy(astrServerKeys, 0, m_strServerKeys, 0, astrServerKeys.Length)
		If iOffset > 0 Then
			Array.Copy(aStatement.ServerKeys, 0, m_strServerKeys, astrServerKeys.Length, aStatement.ServerKeys.Length)
		End If

		If Not aStatement Is Nothing Then
			If Not aStatement.IsExecutable Then
				Return
			End If
			If aValue Is Nothing Then
				Return
			End If
			m_Parent = aStatement
			' Values keep the same order as the keys: own values first, then the parent's.
			ReDim m_Values(aValue.Length + aStatement.Values.Length - 1)
			Array.Copy(aValue, 0, m_Values, 0, aValue.Length)
			Array.Copy(aStatement.Values, 0, m_Values, aValue.Length, aStatement.Values.Length)
		End If
	End Sub

	''' <summary>Field-Klasse zur Anlage der Zenvitec-Transaktionen
	''' Kapselt eine oder mehrere Anweisungen die auf ein  Feld wirken.
	''' Mit dieser Klasse werden die Abschnitte beschrieben, 
	''' die auf ein Feld wirken, also nicht als feste Abolge definiert sind.
	''' 
	''' </summary>
	''' <param name="aValue"></param>
	''' <remarks>Soll nur für Strangfeld und FeldFeld verwendet werden</remarks>
	Public Sub New(ByVal astrServerKey As String, ByVal aValue As CProcessValue)
		' Always executable, because the value array exists even when aValue is Nothing.
		m_strServerKeys = New String() {astrServerKey}
		m_Values = New CProcessValue() {aValue}
	End Sub

	''' <summary>Field-Klasse zur Anlage der Initialisierung zum Schreiben der Zenvitec-Transaktionen
	''' Kapselt eine oder mehrere Anweisungen die auf ein  Feld wirken.
	''' Mit dieser Klasse werden die Abschnitte beschrieben, 
	''' die auf ein Feld wirken, also nicht als feste Abolge definiert sind.
	''' 
	''' </summary>
	''' <remarks>Soll nur für Strangfeld und FeldFeld verwendet werden</remarks>
	Public Sub New(ByVal astrServerKeys() As String, ByVal aValues() As CProcessValue)
		m_strServerKeys = astrServerKeys
		' A missing value array becomes an array of Nothing entries, one per key. This keeps the
		' statement executable.
		If aValues Is Nothing Then
			ReDim aValues(astrServerKeys.Length - 1)
		End If
		m_Values = aValues
	End Sub

	''' <summary>Liefert die internen Servervariablen-Namen</summary>

	Public ReadOnly Property ServerKeys() As String() Implements ICommandStatement.ServerKeys
		Get
			Return m_strServerKeys
		End Get
	End Property

	''' <summary>Liefert die internen Variablenwerte</summary>
	Public ReadOnly Property Values() As CProcessValue() Implements ICommandStatement.Values
		Get
			Return m_Values
		End Get
	End Property

	Public Overridable ReadOnly Property Parent() As ICommandStatement Implements ICommandStatement.Parent
		Get
			Return m_Parent
		End Get
	End Property

	''' <summary>
	''' Base statements have no sub-statements. A Count of 0 makes CCommandFlowClass use the
	''' statement itself.
	''' </summary>
	Protected Overridable ReadOnly Property Count() As Integer Implements ICommandStatement.Count
		Get
			Return 0
		End Get
	End Property

	''' <summary>Liefert das zugehörige Statement.
	''' </summary>
	''' 
	Protected Overridable Function Item(ByVal anIndex As Integer) As ICommandStatement Implements ICommandStatement.Item
		Return Nothing
	End Function


	''' <summary>
	''' Liefert den Status der Ausführbarkeit</summary>
	''' <remarks>Die Aussage kann nur für das erste Objekt gültig sein,
	''' da weitere Anweisungen (With ...) in abgeleiteten
	''' Klassen definiert sind.
	'''</remarks>

	Public Overridable ReadOnly Property IsExecutable() As Boolean Implements ICommandStatement.IsExecutable
		Get
			' Checks only that the value array exists, not its entries.
			Return Not m_Values Is Nothing
		End Get
	End Property
End Class

''' <summary>
''' Kapselt ein Array von Anweisungen und implementiert denn Enumerator für die foreach-Schleife </summary>
''' <remarks>Aus Performancegründen kann das Array auch als eine reine Wiedergabe des Arrays aufgefasst 
''' werden. In diesem Fall wird Count gleich Null sein. Darum muss Current auf Nothing geprüft werden. 
''' Es gibt nur das aktuelle Element. Die nächsten Elemente werden über 
''' 	'CurrentStatement.MoveNext' weitergeschaltet.</remarks>
Public Class CCommandStatementEnumerator
	Implements System.Collections.IEnumerator

	Private m_Statement As ICommandStatement = Nothing		' Verkettetes Array
	Private m_LoopIndex As Integer = -1						' For-Scheife

	Protected Sub New()
	End Sub

	''' <summary>
	''' The index starts at 0 when a statement is given, so Current is valid before the first
	''' MoveNext. It is -1 only without a statement.
	''' </summary>
	Public Sub New(ByVal aStatement As ICommandStatement)
		m_Statement = aStatement
		If Not aStatement Is Nothing Then
			m_LoopIndex = 0
		End If
	End Sub

	''' <summary>
	''' Liefert das aktuelle CommandStatement</summary>
	''' 
	Public ReadOnly Property Current() As ICommandStatement
		Get
			If m_LoopIndex = -1 OrElse m_Statement Is Nothing Then
				Return Nothing
			End If
			' Item returns Nothing for an index outside its range, so Current can be Nothing.
			Return m_Statement.Item(m_LoopIndex)
		End Get
	End Property

	Private ReadOnly Property IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
		Get
			Return Current
		End Get
	End Property

	''' <summary>Schaltet zum nächsten Element, liefert FALSE falls das Ende erreicht ist 
	''' oder ein Fehler aufgefreten ist</summary>
	''' 
	Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
		If m_Statement Is Nothing OrElse m_LoopIndex = m_Statement.Count Then
			Return False
		End If
		m_LoopIndex += 1
		Return m_LoopIndex < m_Statement.Count
	End Function

	''' <summary>Stellt auf den Anfang der Schleife.</summary>
	Public Sub Reset() Implements System.Collections.IEnumerator.Reset
		' After Reset, Current is Nothing until the next MoveNext.
		m_LoopIndex = -1
	End Sub
End Class


''' <summary>Wiederholungs-Field-Klasse zur Anlage der Zenvitec-Transaktionen
''' Kapselt eine oder mehrere Anweisungen die auf ein  Feld wirken.
''' Mit dieser Klasse werden die Abschnitte beschrieben, 
''' die auf ein Feld wirken, also nicht als feste Abolge definiert sind.
''' 
''' </summary>
''' <remarks></remarks>

Public Class CEnumeratedStatement
	Inherits CCommandStatement

	''' <summary>
	''' Loop keys and values are kept apart from the inherited arrays, which come from the parent
	''' statement.
	''' </summary>
	Protected m_strLoopKeys() As String = Nothing			' Enthält die ZenvitecID's des Namens der Zenvitec-Variablen
	Protected m_LoopValues() As CProcessValue = Nothing			' Enthält die Values der Variablen bei der Schreib-Transaction

	Protected Sub New()
	End Sub
	Protected Sub New(ByVal aStatement As ICommandStatement)
		MyBase.New(aStatement)
	End Sub


	Public Sub New(ByVal astrServerKeys() As String, ByVal aValues() As CProcessValue, ByVal aStatement As ICommandStatement)
		MyBase.New(aStatement)
		' Invalid input leaves the loop arrays Nothing, so IsExecutable is False. Valid input is
		' either one key for all values or one key per value, for example 1 key with 4 values or 4
		' keys with 4 values.
		If astrServerKeys.Length = 0 Then
			Return
		End If
		If aValues Is Nothing Then
			Return
		End If
		If astrServerKeys.Length > 1 AndAlso _
		   astrServerKeys.Length <> aValues.Length Then
			Return
		End If
		m_strLoopKeys = astrServerKeys
		m_LoopValues = aValues

	End Sub

	Protected Overrides ReadOnly Property Count() As Integer
		Get
			If m_LoopValues Is Nothing Then
				Return 0
			Else
				Return m_LoopValues.Length
			End If
		End Get
	End Property

	Protected Overrides Function Item(ByVal anIndex As Integer) As ICommandStatement
		Dim iLoop As Integer = anIndex

		' A single loop key is reused for every index. Each item is a new statement that puts its
		' key and value in front of the inherited arrays.
		If m_strLoopKeys.Length = 1 Then
			iLoop = 0
		End If
		If anIndex >= 0 AndAlso anIndex < Count Then
			Return New CCommandStatement(m_strLoopKeys(iLoop), m_LoopValues(anIndex), Me)
		End If
		Return Nothing
	End Function




	''' <summary>Liefert TRUE, wenn die Anweisung ausführbar ist.
	''' </summary>

	Public Overrides ReadOnly Property IsExecutable() As Boolean
		Get
			' Needs both the inherited values and the loop arrays.
			If Not MyBase.IsExecutable() Then
				Return False
			End If
			If m_strLoopKeys Is Nothing OrElse m_LoopValues Is Nothing Then
				Return False
			End If
			Return True
		End Get
	End Property
End Class

''' <summary>Wiederholungs-Field-Klasse zur Anlage der Zenvitec-Transaktionen
''' Kapselt eine oder mehrere Anweisungen die auf ein  Feld wirken.
''' Mit dieser Klasse werden die Abschnitte beschrieben, 
''' die auf ein Feld wirken, also nicht als feste Abolge definiert sind.
''' <p/>
''' Verarbeitet Order mit mehreren Member (str? member*, ...). Baut daraus das einfache 
''' eindim. Array. Zu bearbeiten ist nur der Wert Values. Für Keys muss immer am Anfang der 
''' eindim. Keys vorausgehen.
''' </summary>
''' <remarks></remarks>

Public Class CMultiEnumeratedStatement
	Inherits CEnumeratedStatement

	Private m_nCount As Integer = 0
	Private m_Current() As CProcessValue = Nothing
	Public Sub New(ByVal astrServerKeys() As String, ByVal aValues() As CProcessValue, ByVal aStatement As ICommandStatement)
		MyBase.New(aStatement)
		If astrServerKeys.Length = 0 Then
			Return
		End If
		If aValues Is Nothing Then
			Return
		End If
		' The value count must be a whole multiple of the key count. For example, 3 keys and 12
		' values give 4 items; 10 values leave the statement not executable.
		If aValues.Length Mod astrServerKeys.Length <> 0 Then
			Return
		End If
		m_strLoopKeys = astrServerKeys
		m_LoopValues = aValues
		m_nCount = aValues.Length \ astrServerKeys.Length
		' One buffer is reused by every Item call.
		ReDim m_Current(m_strLoopKeys.Length - 1)
	End Sub

	Protected Overrides ReadOnly Property Count() As Integer
		Get
			Return m_nCount
		End Get
	End Property

	Protected Overrides Function Item(ByVal anIndex As Integer) As ICommandStatement
		If anIndex < 0 OrElse anIndex >= Count Then
			Return Nothing
		End If
		' With k keys, item n takes values n*k to n*k+k-1. For example, k=3 and n=2 take indexes 6
		' to 8. The new statement copies the buffer into its own array, so refilling it later does
		' not change earlier items.
		Array.Copy(m_LoopValues, anIndex * m_strLoopKeys.Length, m_Current, 0, m_strLoopKeys.Length)
		Return New CCommandStatement(m_strLoopKeys, m_Current, Me)
	End Function
End Class


''' <summary>
''' Kapselt die Klasse zum einlesen von Strang und FeldFeldWerten</summary>
''' <remarks>Dient als Hilfklasse für den ChanelAccessor</remarks>
Public Class CCommandFlowClass

	Private m_CmdType As CCommand.eType = CCommand.eType.ctNone					' Typ der Anweisung
	Private m_Enumerator As CCommandStatementEnumerator = Nothing
	Private m_Statement As ICommandStatement = Nothing		' Die dazugehörigen Anweisungen

	''' <summary>
	''' Accepts only a command type other than ctNone and an executable statement. On failure the
	''' previous state is kept.
	''' </summary>
	Public Function Create(ByVal aCmdType As CCommand.eType, ByVal aStatement As ICommandStatement) As Boolean
		If aCmdType = CCommand.eType.ctNone OrElse aStatement Is Nothing Then
			Return False
		End If
		If Not aStatement.IsExecutable() Then
			Return False
		End If

		m_CmdType = aCmdType
		m_Statement = aStatement
		m_Enumerator = Nothing
		Return True
	End Function

	''' <summary>Liefert TRUE, wenn das Commando vollständig ist</summary>

	Public ReadOnly Property IsExecutable() As Boolean
		Get
			If m_CmdType = CCommand.eType.ctNone Then
				Return False
			End If
			Return Not m_Statement Is Nothing
		End Get
	End Property

	''' <summary>Liefert TRUE, wenn auf ein Einlesekommando geprüft wird.</summary>

	Public ReadOnly Property IsRead() As Boolean
		Get
			Return m_CmdType = CCommand.eType.ctRead
		End Get
	End Property

	''' <summary>Liefert das erste/nächste Variablenstatement.</summary>
	Public ReadOnly Property CurrentStatement() As ICommandStatement
		Get
			If m_Statement Is Nothing Then
				Return Nothing
			End If
			' A statement without sub-statements is the only statement. No enumerator is created
			' then, so MoveNextStatement returns False.
			If m_Statement.Count = 0 Then
				Return m_Statement
			End If
			' Only CurrentStatement creates the enumerator. A call to MoveNextStatement before it
			' returns False.
			If m_Enumerator Is Nothing Then
				m_Enumerator = New CCommandStatementEnumerator(m_Statement)
			End If
			Return m_Enumerator.Current
		End Get
	End Property

	''' <summary>Springt zum nächstem Variablenstatement</summary>
	''' 
	Public Function MoveNextStatement() As Boolean
		If m_Enumerator Is Nothing Then
			Return False
		End If
		Return m_Enumerator.MoveNext()
	End Function
End Class
