' Passes progress from the CCommunicationProgress base on to a ProgressDelegate given at
' construction. The Progress setter and SetMessage first let the base store their input, then call
' the delegate with the progress the base now holds. A plain progress change sends an empty
' message. Phase and Finished go only to the base.
Imports MIDETRA.DTM.PrivateFunctions


Public Class CPrivateFunctionsProgress
	Inherits CCommunicationProgress

	Private m_ProgressDelegate As ProgressDelegate = Nothing

	Protected Overrides Property IWorkProgress_Progress() As Integer
		Get
			Return MyBase.IWorkProgress_Progress
		End Get
		Set(ByVal Value As Integer)
			MyBase.IWorkProgress_Progress = Value
			m_ProgressDelegate(MyBase.IWorkProgress_Progress,String.Empty)
		End Set
	End Property

	Protected Overrides Sub IWorkProgress_SetMessage(ByVal anProgress As Integer, ByVal astrMessage As String)
		MyBase.IWorkProgress_SetMessage(anProgress, astrMessage)
		m_ProgressDelegate(MyBase.IWorkProgress_Progress, astrMessage)
	End Sub

	''' <summary>Bereich im Arbeitsfortschritt</summary>

	Protected Overrides Property IWorkProgress_Phase() As Integer
		Get
			Return MyBase.IWorkProgress_Phase
		End Get
		Set(ByVal Value As Integer)
			MyBase.IWorkProgress_Phase = Value
		End Set
	End Property


	''' <summary>
	''' Arbeitsende
	''' </summary>
	''' <param name="abSucceded">TRUE -> erfolgreich beendet</param>
	''' 
	Protected Overrides Sub IWorkProgress_Finished(ByVal abSucceded As Boolean)
		MyBase.IWorkProgress_Finished(abSucceded)
	End Sub


	''' <summary>
	''' The key goes to the base unchanged; the delegate is kept for every later progress or message
	''' update.
	''' </summary>
	Public Sub New(ByVal astrKey As String, ByVal aProgressDelegate As ProgressDelegate)
		MyBase.New(astrKey)
		m_ProgressDelegate = aProgressDelegate
	End Sub
End Class
