Imports System.Diagnostics
Imports Nortavex.Diagnostics
Imports System.Collections.Generic
Imports System.ComponentModel


Namespace Tools
    ''' <summary>Provides routines for portal logging.</summary>
Public Class Trace

    ''' <summary>The trace source that we're using for logging.</summary>
    Private Shared ReadOnly m_TraceSource As New TraceSource("LegacyTraceSource")

    Friend Sub New(ByVal Portal As Portal)
        MyBase.New
    End Sub

    Friend Sub Close()
    End Sub

    ''' <summary>Logs the specified error.</summary>
    ''' <param name="e">An error to log.</param>
    ''' <param name="Component">An object with additional information for the source of the error.</param>
    Public Sub BW2Trace(ByVal e As Exception, Optional ByVal Component As Object = Nothing)
        ' Event id 1 carries the main entry, and id 2 carries the innermost exception's message
        ' when the error wraps others.
        m_TraceSource.TraceEvent(TraceEventType.Error, 1, GetLegacyLogEntryString(e.Message, e.StackTrace, Component))
        If e.GetBaseException IsNot e Then
            m_TraceSource.TraceEvent(TraceEventType.Error, 2, e.GetBaseException.Message)
        End If
    End Sub

    ''' <summary>Logs the specified warning.</summary>
    ''' <param name="e">A warning to log.</param>
    ''' <param name="Component">An object with additional information for the source of the warning.</param>
    Public Sub UserTrace(ByVal e As Exception, ByVal Component As Object)
        m_TraceSource.TraceEvent(TraceEventType.Warning, 1, GetLegacyLogEntryString(e.Message, e.StackTrace, Component))
    End Sub

    ''' <summary>Logs the specified line.</summary>
    ''' <param name="line">A line to log.</param>
    ''' <param name="component">An object with additional information for the source of the reported event.</param>
    Public Sub Log(ByVal line As String, Optional ByVal component As Object = Nothing)
        m_TraceSource.TraceEvent(TraceEventType.Information, 1, line)
    End Sub

    Public Sub LogTiming(ByVal line As String, ByVal ms As Integer)
        ' For example, "Load" with 120 gives "Load, [ms]: 120".
        m_TraceSource.TraceEvent(TraceEventType.Information, 1, line & ", [ms]: " & ms)
    End Sub


    ''' <summary>Logs the specified error.</summary>
    ''' <param name="ex">An error to log.</param>
    ''' <param name="component">An object with additional information for the source of the error.</param>
    Public Sub Log(ByVal ex As Exception, Optional ByVal component As Object = Nothing)
        m_TraceSource.TraceEvent(TraceEventType.Error, 1, GetLegacyLogEntryString(ex.Message, ex.StackTrace, component))
    End Sub

    ''' <summary>Logs the specified error.</summary>
    ''' <param name="ex">An error to log.</param>
    ''' <param name="line">A line to log with the error.</param>
    ''' <param name="component">An object with additional information for the source of the error.</param>
    Public Sub Log(ByVal ex As Exception, ByVal line As String, ByVal component As Object)
        m_TraceSource.TraceEvent(TraceEventType.Error, 1, GetLegacyLogEntryString(line & ". " & ex.Message, ex.StackTrace, component))
    End Sub

    ''' <summary>
    ''' Builds the entry text: the title on one line, then the stack trace or detail text, then a
    ''' line describing the component.
    ''' </summary>
    Private Function GetLegacyLogEntryString(ByVal title As String, ByVal text As String, ByVal component As Object) As String
        ' CR and LF become spaces so the title always stays on a single line.
        Dim result As String = Replace(Replace(title, vbCr, " "), vbLf, " ")
        If Not String.IsNullOrEmpty(text) Then result += vbCrLf + text

        If component IsNot Nothing Then
            result += vbCrLf
            If TypeOf component Is Control Then
                ' Reading a control's Name can throw. In that case the exception message is
                ' recorded in its place.
                Try
                    result += "  (" & component.GetType.Name & " " & DirectCast(component, Control).Name & ")"
                Catch ex As Exception
                    result += "  (" & component.GetType.Name & ", " & ex.Message & ")"
                End Try
            Else
                result += "  (" & component.ToString & ")"
            End If
        End If

        Return result
    End Function


    ''' <summary>Gets all the messages currently stored in the message buffer.</summary>
    Public Function GetMessagesToStore() As List(Of LogStruct)
        ' Only the first PortalEventTraceListener on the source is read. Nothing is returned when
        ' none is attached.
        For Each listener As TraceListener In m_TraceSource.Listeners
            If TypeOf listener Is PortalEventTraceListener Then
                Return DirectCast(listener, PortalEventTraceListener).GetMessageBuffer
            End If
        Next
        Return Nothing
    End Function

    Public Sub PutMessagesBack(ByVal buffer As IEnumerable(Of LogStruct))
        ' Only the first PortalEventTraceListener receives the buffer. Without one, the messages
        ' are dropped.
        For Each listener As TraceListener In m_TraceSource.Listeners
            If TypeOf listener Is PortalEventTraceListener Then
                DirectCast(listener, PortalEventTraceListener).PutBackMessageBuffer(buffer)
                Return
            End If
        Next
    End Sub

End Class
End Namespace 'OblaTec.BW2Browser.Tools
