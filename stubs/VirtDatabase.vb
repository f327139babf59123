' Stand-in for the library ICS.Libraries.VirtDatabase (model database files, row conditions,
' dictionary and version descriptions): a small working replacement written for this project.
Imports System.Globalization
Imports System.IO

Namespace ICS.Libraries.VirtDatabase

	''' <summary>
	''' Reads a database file: "[Table]" starts a table, its first line holds the tab-separated
	''' column names, each further line a row. Empty lines and lines starting with # are skipped.
	''' </summary>
	Public Class CDatabaseFile
		Public Shared Function Read(ByVal astrPath As String) As DataSet
			If Not File.Exists(astrPath) Then Return Nothing
			Dim aData As New DataSet(Path.GetFileNameWithoutExtension(astrPath))
			Dim aTable As DataTable = Nothing
			For Each strLine As String In File.ReadAllLines(astrPath)
				If strLine.Trim() = String.Empty OrElse strLine.StartsWith("#") Then Continue For
				If strLine.StartsWith("[") AndAlso strLine.TrimEnd().EndsWith("]") Then
					aTable = aData.Tables.Add(strLine.Trim().Trim("["c, "]"c))
				ElseIf aTable Is Nothing Then
					Throw New InvalidDataException(astrPath & ": a row before the first [Table]")
				ElseIf aTable.Columns.Count = 0 Then
					For Each strColumn As String In strLine.Split(ControlChars.Tab)
						aTable.Columns.Add(strColumn.Trim())
					Next
				Else
					Dim strValues() As String = strLine.Split(ControlChars.Tab)
					Dim aRow As DataRow = aTable.NewRow()
					For i As Integer = 0 To Math.Min(strValues.Length, aTable.Columns.Count) - 1
						aRow(i) = strValues(i)
					Next
					aTable.Rows.Add(aRow)
				End If
			Next
			Return aData
		End Function
	End Class

	''' <summary>A condition that rows of a table are selected by.</summary>
	Public MustInherit Class CSelectCondition
		Public MustOverride Function Matches(ByVal aRow As DataRow) As Boolean
	End Class

	''' <summary>Selects the rows whose column holds exactly the value.</summary>
	Public Class CSelectEqual
		Inherits CSelectCondition

		Private m_strColumn As String
		Private m_strValue As String

		Public Sub New(ByVal astrColumn As String, ByVal astrValue As String)
			m_strColumn = astrColumn
			m_strValue = astrValue
		End Sub

		Public Overrides Function Matches(ByVal aRow As DataRow) As Boolean
			If Not aRow.Table.Columns.Contains(m_strColumn) Then Return False
			Return Convert.ToString(aRow(m_strColumn)) = m_strValue
		End Function
	End Class

	''' <summary>Names the dictionary of a database and the language it starts in.</summary>
	Public Class CDictionaryDesc
		Private m_strDatabase As String
		Private m_strDictionary As String
		Private m_nLCID As Integer

		Public Sub New(ByVal astrDatabase As String, ByVal astrDictionary As String, ByVal anLCID As Integer)
			m_strDatabase = astrDatabase
			m_strDictionary = astrDictionary
			m_nLCID = anLCID
		End Sub

		Public ReadOnly Property Database() As String
			Get
				Return m_strDatabase
			End Get
		End Property

		Public ReadOnly Property Dictionary() As String
			Get
				Return m_strDictionary
			End Get
		End Property

		Public ReadOnly Property LCID() As Integer
			Get
				Return m_nLCID
			End Get
		End Property

		''' <summary>The ISO 639-2 code of the LCID's language, e.g. 1033 gives "eng"; empty if unknown.</summary>
		Public Shared Function LCIDToThreeLetterISO(ByVal anLCID As Integer) As String
			Try
				Return CultureInfo.GetCultureInfo(anLCID).ThreeLetterISOLanguageName
			Catch ex As CultureNotFoundException
				Return String.Empty
			End Try
		End Function
	End Class

	''' <summary>The version of the model that a caller was built for.</summary>
	Public Class CVersionDesc
		Private m_Version As Version

		Public Sub New(ByVal aVersion As Version)
			m_Version = aVersion
		End Sub

		Public ReadOnly Property Version() As Version
			Get
				Return m_Version
			End Get
		End Property
	End Class

End Namespace
