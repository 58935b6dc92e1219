' Records named, timed execution steps and turns them into diagnostic text. ExecutionStep is one
' step: its start time is set on creation, and its end time is set whenever Result is assigned.
' ExecutionContext is itself a step. It keeps every step started with StartStep in order, tracks
' the current one, and collects free-form log lines. Callers pair StartStep with one of the
' EndStep overloads. GetErrorHint describes where execution stands, and GetHistoryText appends
' every recorded step.
Imports System.Text
Imports System.Runtime.CompilerServices
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports System.Threading
Imports OblaTec.BW2Browser.Tools

Public Class ExecutionStep
	Private m_ex As Exception

	Public StartTime As DateTime
	Public EndTime As DateTime

	''' <summary>
	''' Start and end times begin equal, so the step shows no duration until Result is assigned.
	''' </summary>
	Public Sub New(ByVal steptext As String)
		StartTime = DateTime.Now
		EndTime = DateTime.Now
		Text = steptext

	End Sub

	Public Sub New()
		StartTime = DateTime.Now
		EndTime = DateTime.Now
	End Sub
	Public Property Text As String = ""

	Public Shared ReadOnly OK As String = "OK"
	Public Shared ReadOnly Warning As String = "Warning"
	Public Shared ReadOnly Failed As String = "Failed"

	Public Property Result As String
		Get
			Return m_Result
		End Get
		Set(ByVal value As String)
			' Assigning Result is what stamps the end time, so the EndStep overloads mark
			' completion through this setter.
			m_Result = value
			EndTime = DateTime.Now

		End Set
	End Property
	Private m_Result As String = ""

	Public Property Exception As Exception
		Get
			Return m_ex
		End Get
		Set(ByVal value As Exception)
			m_ex = value
		End Set
	End Property

	''' <summary>
	''' An empty Result prints "Text OK". Otherwise it prints Text and Result, then the duration if
	''' it is over 50 ms, then the exception message and stack. For example, Text "Load", Result
	''' "Failed" and 120 ms give "Load Failed DeltaT=120.0 ms  Exception=...".
	''' </summary>
	Public Overridable Function GetErrorHint() As String
		If (Me.Result = "") = False Then
			Dim t As String = ""
			If m_ex Is Nothing = False Then
				t = " Exception=" & m_ex.Message & vbCrLf & m_ex.StackTrace
			End If
			If EndTime <> Nothing Then
				Dim dt As Double = EndTime.Subtract(StartTime).TotalMilliseconds
				If dt > 50 Then
					t = " DeltaT=" & dt.ToString("0.0") & " ms " & t
				End If
			End If
			Return Me.Text & " " & Me.Result & t
		Else
			Return Me.Text & " OK"
		End If
	End Function


	Public Overridable Function GetHistoryText() As String
		Return GetErrorHint()
	End Function

End Class

Public Class ExecutionContext
	Inherits ExecutionStep
	Private m_currStep As ExecutionStep = Nothing
	Private m_listOfSteps As List(Of ExecutionStep) = Nothing
	Private m_listOfLogs As List(Of String) = Nothing

	Public ReadOnly Property CurrentStep() As ExecutionStep
		Get
			Return m_currStep
		End Get
	End Property

	''' <summary>
	''' Drops all steps, logs and the current step. The context's own Text, Result and times are
	''' left unchanged.
	''' </summary>
	Public Sub Reset()
		If m_listOfLogs Is Nothing = False Then m_listOfLogs.Clear() : m_listOfLogs = Nothing
		If m_listOfSteps Is Nothing = False Then m_listOfSteps.Clear() : m_listOfSteps = Nothing
		m_currStep = Nothing
	End Sub

	''' <summary>
	''' The new step becomes current and is appended to the list. The previous current step is not
	''' ended here.
	''' </summary>
	Public Sub StartStep(ByVal steptext As String)
		Dim s As New ExecutionStep(steptext)
		m_currStep = s

		If m_listOfSteps Is Nothing Then
			m_listOfSteps = New List(Of ExecutionStep)
		End If

		m_listOfSteps.Add(s)
	End Sub

	'Set result and EndTime of the current step
	Public Sub EndStep()
		EndStep("")
	End Sub
	'Set result and EndTime of the current step
	Public Sub EndStep(ByVal result As String)
		If m_currStep Is Nothing = False Then
			m_currStep.Result = result
		End If
	End Sub

	'Set result and EndTime of the current step; set the exception
	Public Sub EndStep(ByVal ex As Exception, Optional ByVal result As String = "")
		If m_currStep Is Nothing = False Then
			If result = "" Then result = ExecutionStep.Failed
			m_currStep.Result = result
			m_currStep.Exception = ex
		End If
	End Sub

	'Start lower level execution step (just substep of currently executed step, it will start at the same as the curent step but has its internal steps)
	Public Sub StartSubStep(ByVal st As ExecutionContext)
		' The nested context becomes the current step but is not added to the step list. Its own
		' GetErrorHint, including its current step, then appears inside this context's hint.
		Me.m_currStep = st
	End Sub

	Public Sub AddLog(ByVal line As String)
		If m_listOfLogs Is Nothing Then
			m_listOfLogs = New List(Of String)
		End If
		m_listOfLogs.Add(line)
	End Sub

	''' <summary>
	''' Chooses one of three descriptions: the current step, else the last recorded step, else a
	''' note that no step exists. Log lines follow, one per line.
	''' </summary>
	Public Overrides Function GetErrorHint() As String

		Dim sb As New System.Text.StringBuilder
		If Not Me.m_currStep Is Nothing Then
			sb.Append("Executing ").Append(Me.Text).Append(" CurrentStep=[").Append(m_currStep.GetErrorHint()).Append("]")
		ElseIf Me.m_listOfSteps IsNot Nothing AndAlso Me.m_listOfSteps.Count > 0 Then
			sb.Append("Executing ").Append(Me.Text).Append(" Last completed step: ")
			sb.Append(Me.m_listOfSteps(Me.m_listOfSteps.Count - 1).GetErrorHint())
		Else
			sb.Append("Executing ").Append(Me.Text).Append(" (no step information available)")
		End If

		'Add logs (warnings etc)
		If m_listOfLogs Is Nothing = False Then
			For Each s As String In m_listOfLogs
				sb.AppendLine()
				sb.Append(s)
			Next
		End If

		Return sb.ToString()
	End Function

	''' <summary>
	''' Starts with the error hint, then adds each recorded step's history text in the order the
	''' steps were started.
	''' </summary>
	Public Overrides Function GetHistoryText() As String
		Dim sb As New System.Text.StringBuilder
		sb.Append(Me.GetErrorHint())

		If Me.m_listOfSteps Is Nothing = False Then
			For Each st As ExecutionStep In Me.m_listOfSteps
				sb.AppendLine()
				sb.Append(st.GetHistoryText())
			Next
		End If

		Return sb.ToString()
	End Function

	Public Overrides Function ToString() As String
		Return GetErrorHint()
	End Function

End Class
