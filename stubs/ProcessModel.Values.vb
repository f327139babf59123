' Stand-in for the library ICS.Libraries.ProcessModel (process values, error codes, ranges):
' a small working replacement written for this project, not the original library.
Imports System.Globalization

Namespace ICS.Libraries.ProcessModel

	''' <summary>A process value. It converts to Double, Integer and String and compares by value.</summary>
	Public Class CProcessValue
		Private m_Value As Object = Nothing

		Public Sub New(ByVal aValue As Object)
			If TypeOf aValue Is CProcessValue Then aValue = DirectCast(aValue, CProcessValue).m_Value
			m_Value = aValue
		End Sub

		''' <summary>Leaves adValue unchanged when the value is not a number.</summary>
		Public Function GetConvertValue(ByRef adValue As Double) As Boolean
			Dim d As Double
			If Not TryGetDouble(d) Then Return False
			adValue = d
			Return True
		End Function

		Public Function GetConvertValue(ByRef anValue As Integer) As Boolean
			Dim d As Double
			If Not TryGetDouble(d) Then Return False
			anValue = CInt(d)
			Return True
		End Function

		Public Function GetValue(ByRef adValue As Double) As Boolean
			Return GetConvertValue(adValue)
		End Function

		Public Sub SetValue(ByVal adValue As Double)
			m_Value = adValue
		End Sub

		Private Function TryGetDouble(ByRef adValue As Double) As Boolean
			If m_Value Is Nothing Then Return False
			Return Double.TryParse(ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, adValue)
		End Function

		Public Overrides Function ToString() As String
			If m_Value Is Nothing Then Return String.Empty
			Return Convert.ToString(m_Value, CultureInfo.InvariantCulture)
		End Function

		''' <summary>Two numbers compare numerically ("5" equals 5.0), anything else by its text.</summary>
		Public Overrides Function Equals(ByVal obj As Object) As Boolean
			Dim aOther As CProcessValue = TryCast(obj, CProcessValue)
			If aOther Is Nothing Then Return False
			Dim d1, d2 As Double
			If TryGetDouble(d1) AndAlso aOther.TryGetDouble(d2) Then Return d1 = d2
			Return ToString() = aOther.ToString()
		End Function

		Public Overrides Function GetHashCode() As Integer
			Return ToString().GetHashCode()
		End Function
	End Class

	''' <summary>The result of a transfer for one tag: a code, where it arose, a class and a text.</summary>
	Public Class CProcessTagErrorCode
		Public Enum eTier
			App = 0
			tError = 1
			Device = 2
		End Enum

		Public Enum eClass
			PROC_OK = 0
			PROC_ERROR = 1
			PROC_ALERT = 2
			PROC_DEVICEERROR = 3
		End Enum

		Private m_nCode As Integer
		Private m_Tier As eTier
		Private m_strText As String
		Private m_Class As eClass
		Private m_nCommandResponse() As Integer
		Private m_nCommunicationStatus As Integer
		Private m_nDeviceStatus As Integer

		''' <summary>Code 0 succeeds; any other code is an error of class PROC_ERROR.</summary>
		Public Sub New(ByVal anCode As Integer, ByVal aTier As eTier, ByVal astrText As String)
			Me.New(anCode, aTier, astrText, If(anCode = 0, eClass.PROC_OK, eClass.PROC_ERROR), _
				   If(anCode = 0, New Integer() {}, New Integer() {anCode}), 0, 0)
		End Sub

		Protected Sub New(ByVal anCode As Integer, ByVal aTier As eTier, ByVal astrText As String, ByVal aClass As eClass, _
						  ByVal anCommandResponse() As Integer, ByVal anCommunicationStatus As Integer, ByVal anDeviceStatus As Integer)
			m_nCode = anCode
			m_Tier = aTier
			m_strText = astrText
			m_Class = aClass
			m_nCommandResponse = anCommandResponse
			m_nCommunicationStatus = anCommunicationStatus
			m_nDeviceStatus = anDeviceStatus
		End Sub

		Public ReadOnly Property Code() As Integer
			Get
				Return m_nCode
			End Get
		End Property

		Public ReadOnly Property Tier() As eTier
			Get
				Return m_Tier
			End Get
		End Property

		Public ReadOnly Property [Class]() As eClass
			Get
				Return m_Class
			End Get
		End Property

		Public ReadOnly Property IsSucceeded() As Boolean
			Get
				Return m_Class = eClass.PROC_OK
			End Get
		End Property

		Public ReadOnly Property IsFailed() As Boolean
			Get
				Return Not IsSucceeded
			End Get
		End Property

		''' <summary>One response code per command of the transfer.</summary>
		Public ReadOnly Property CommandResponse() As Integer()
			Get
				Return m_nCommandResponse
			End Get
		End Property

		Public ReadOnly Property ErrorText() As String
			Get
				Return m_strText
			End Get
		End Property

		Public ReadOnly Property CommunicationStatus() As Integer
			Get
				Return m_nCommunicationStatus
			End Get
		End Property

		Public ReadOnly Property DeviceStatus() As Integer
			Get
				Return m_nDeviceStatus
			End Get
		End Property
	End Class

	''' <summary>A tolerance around a value, e.g. the precision used to compare values.</summary>
	Public Class CValueInterval
		Private m_dTolerance As Double = 0.0

		Public Sub New(ByVal aValue As CProcessValue)
			If Not aValue Is Nothing Then aValue.GetConvertValue(m_dTolerance)
		End Sub

		Public ReadOnly Property Tolerance() As Double
			Get
				Return m_dTolerance
			End Get
		End Property
	End Class

	''' <summary>A closed numeric range, e.g. the device versions a model supports.</summary>
	Public Class CProcessRange
		Private m_dMin As Double
		Private m_dMax As Double

		Public Sub New(ByVal adMin As Double, ByVal adMax As Double)
			m_dMin = adMin
			m_dMax = adMax
		End Sub

		Public Function IsBetween(ByVal aValue As CProcessValue) As Boolean
			Dim d As Double
			If aValue Is Nothing OrElse Not aValue.GetConvertValue(d) Then Return False
			Return d >= m_dMin AndAlso d <= m_dMax
		End Function
	End Class

End Namespace
