Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.Core

''' <summary>Kapselt den Namen des Servers mit einem Wert zu einer Zenvitec-Variable.</summary>
''' 

Public Interface ICommandStatement

	''' <summary>
	''' The statement this one extends; Nothing for a root statement. Keys and values list this
	''' statement's entries before the parent's.
	''' </summary>
	ReadOnly Property Parent() As ICommandStatement

	''' <summary>Liefert die internen Servervariablen-Namen</summary>
	ReadOnly Property ServerKeys() As String()

	''' <summary>Liefert die internen Variablenwerte</summary>
	ReadOnly Property Values() As CProcessValue()

	''' <summary>Liefert die Anzahl der enthaltenen Anweisungen</summary>
	ReadOnly Property Count() As Integer

	''' <summary>Liefert das zugehörige Statement.
	''' </summary>
	'''
	Function Item(ByVal anIndex As Integer) As ICommandStatement

	''' <summary>
	''' Liefert den Status der Ausführbarkeit</summary>
	''' <remarks>Die Aussage kann nur für das erste Objekt gültig sein,
	''' da weitere Anweisungen (With ...) in abgeleiteten
	''' Klassen definiert sind.
	'''</remarks>
	ReadOnly Property IsExecutable() As Boolean
End Interface
