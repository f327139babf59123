Imports MIDETRA.DTM.PrivateFunctions
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.Core

''' <summary>
''' Result of one transfer item: the server key and its error code, exposed as event arguments.
''' </summary>
Public Class CCommunicationItem
	Implements ICommunicationItemEventArgs

	Private m_ServerKey As String = String.Empty
	Private m_ErrorCode As CProcessTagErrorCode = Nothing
	''' <summary>
	''' One converter is shared by all instances; SetToIntArrayHandler replaces it for the whole
	''' process.
	''' </summary>
	Private Shared m_pToIntArray As ToIntArrayDelegate = New ToIntArrayDelegate(AddressOf ConvertToIntArray)

	Private Sub New()
	End Sub

	Protected Sub New(ByVal astrServerKey As String, ByVal aErrorCode As CProcessTagErrorCode)
		m_ServerKey = astrServerKey
		m_ErrorCode = aErrorCode
	End Sub
	Public Sub New(ByVal aTransId As IProcessTransId, ByVal aResponseCode As Model.CommunicationModel.CResponseCode)
		m_ServerKey = aTransId.ServerKey
		m_ErrorCode = aResponseCode
	End Sub

	''' <summary>
	''' Copies the key and shares the same error code object with aItem.
	''' </summary>
	Protected Sub New(ByVal aItem As CCommunicationItem)
		m_ServerKey = aItem.m_ServerKey
		m_ErrorCode = aItem.m_ErrorCode
	End Sub

	''' <summary>
	''' Umsetzen eins Fehlercode-Vektorvektors in ein Response Vektor.</summary>
	''' <remarks>Die Einträge im Ergebnis entsprechen den Advice Codes für das Einzelergebnis der Transaktion.
	''' Die Tabelle steht im Gegensatz zum CProcessTagErrorCode auch für die taglose Bearbeitung zur Verfügung.
	''' </remarks>

	Protected Shared Function ConvertToIntArray(ByVal aErrorCode As CProcessTagErrorCode) As Integer()
		' One entry per command response. For example, 3 responses give an array of length 3. A
		' new array is built on every call.
		Dim aIntArray(aErrorCode.CommandResponse.Length - 1) As Integer
		Dim i As Integer
		For i = 0 To aIntArray.Length - 1
			aIntArray(i) = aErrorCode.CommandResponse(i)
		Next
		Return aIntArray
	End Function

	Public Shared Function CreateFrom(ByVal astrServerKey() As String, ByVal aErrorCode As CProcessTagErrorCode) As CCommunicationItem()
		' All created items share the one error code instance. An empty key array gives an empty
		' result.
		Dim aItems(astrServerKey.Length - 1) As CCommunicationItem
		Dim i As Integer
		For i = 0 To astrServerKey.Length - 1
			aItems(i) = New CCommunicationItem(astrServerKey(i),aErrorCode)
		Next
		Return aItems
	End Function

	Public Shared Sub SetToIntArrayHandler(ByVal apDelegate As ToIntArrayDelegate)
		m_pToIntArray = apDelegate
	End Sub

	Public Delegate Function ToIntArrayDelegate(ByVal aErrorCode As CProcessTagErrorCode) As Integer()


	'
	' Enthält TRUE, wenn die Identifierung der Transaktion erfolgreich verlie
	' 
	Public ReadOnly Property IsSucceeded() As Boolean Implements ICommunicationItemEventArgs.IsSucceeded
		Get
			' Every result member reads m_ErrorCode and needs it to be set.
			Return m_ErrorCode.IsSucceeded
		End Get
	End Property

	Public ReadOnly Property IsFailed() As Boolean Implements ICommunicationItemEventArgs.IsFailed
		Get
			Return m_ErrorCode.IsFailed
		End Get
	End Property

	Public ReadOnly Property Item() As String Implements ICommunicationItemEventArgs.Item
		Get
			Return m_ServerKey
		End Get
	End Property

	''' <summary>
	''' Liefert den Vektor der Fehlercodes.</summary>
	''' <remarks>Es wird eine Kopie geliefert.</remarks>

	Public ReadOnly Property ResponseCode() As Integer() Implements ICommunicationItemEventArgs.ResponseCode
		Get
			' Goes through the replaceable converter. The default one builds a new array on each
			' read.
			Return m_pToIntArray(m_ErrorCode)
		End Get
	End Property

	Public ReadOnly Property ResponseCodeClass() As TResponseCodeClass Implements ICommunicationItemEventArgs.ResponseCodeClass
		Get
			' Any class not listed here, including success, maps to INFO_CODE.
			Select Case m_ErrorCode.Class
				Case CProcessTagErrorCode.eClass.PROC_ERROR : Return TResponseCodeClass.ERROR_CODE  		' Übertragungsfehler
				Case CProcessTagErrorCode.eClass.PROC_ALERT : Return TResponseCodeClass.WARNING_CODE		' Device meldet Fehler
				Case CProcessTagErrorCode.eClass.PROC_DEVICEERROR : Return TResponseCodeClass.FATAL_CODE	' Device ist kommunikationsunfähig
				Case Else : Return TResponseCodeClass.INFO_CODE												' "Ok"
			End Select
		End Get
	End Property

	Public ReadOnly Property ResponseCodeText() As String Implements ICommunicationItemEventArgs.ResponseCodeText
		Get
			Return m_ErrorCode.ErrorText
		End Get
	End Property

	''' <summary>Liefert den Kommunikationsstatus für eine Variable. Ist das Ergebnis TAG_NO_ERROR, 
	''' so wurde die Kommunikation mit dem Gerät erfolgreich durchgeführt, die Werte sind gültig. 
	''' Jeder andere Ergebnis zeigt eine Kommunikationsstörung an und es wird auch nicht versucht die 
	''' Gültigkeit der Werteübergabe nachzuweisen.</summary>
	''' 
	Public ReadOnly Property CommunicationStatus() As Integer Implements ICommunicationItemEventArgs.CommunicationStatus
		Get
			Return m_ErrorCode.CommunicationStatus 
		End Get
	End Property

	''' <summary>Liefert den Gerätezustand</summary>

	Public ReadOnly Property DeviceStatus() As Integer Implements ICommunicationItemEventArgs.DeviceStatus
		Get
			Return m_ErrorCode.DeviceStatus
		End Get
	End Property
End Class


''' <summary>Argumentsklasse, die zu einem Einleseereignis geliefert wird</summary>
''' <remarks></remarks>
''' 
Public Class CReadCommunicationItem
	Inherits CCommunicationItem
	Implements IReadItemEventArgs

	Private m_Value As CProcessValue = Nothing

	Public Sub New(ByVal aItem As CCommunicationItem, ByVal aValue As CProcessValue)
		MyBase.New(aItem)
		m_Value = aValue
	End Sub

	Public Sub New(ByVal aTransId As IProcessTransId, ByVal aResponseCode As Model.CommunicationModel.CResponseCode, ByVal aValue As CProcessValue)
		MyBase.New(aTransId, aResponseCode)
		m_Value = aValue
	End Sub

	'
	' Liefert den Wert der Einlese-Anweisung mit Konvertierung in double
	'

	Public ReadOnly Property DoubleValue() As Double Implements IReadItemEventArgs.DoubleValue
		Get
			' Without a value, reads return 0 or an empty string instead of throwing.
			If m_Value Is Nothing Then
				Return 0.0
			End If
			' Starts at 0.0, so a conversion that does not assign the argument yields 0.0.
			Dim dResult As Double = 0.0
			m_Value.GetConvertValue(dResult)
			Return dResult
		End Get
	End Property

	'
	' Liefert den Wert der Einlese-Anweisung mit Konvertierung in int
	'
	Public ReadOnly Property IntValue() As Integer Implements IReadItemEventArgs.IntValue
		Get
			If m_Value Is Nothing Then
				Return 0
			End If
			Dim nResult As Integer = 0
			m_Value.GetConvertValue(nResult)
			Return nResult
		End Get
	End Property

	'
	' Liefert den Wert als String
	'
	Public ReadOnly Property Value() As String Implements IReadItemEventArgs.Value
		Get
			If m_Value Is Nothing Then
				Return String.Empty
			Else
				Return m_Value.ToString
			End If
		End Get
	End Property

End Class
