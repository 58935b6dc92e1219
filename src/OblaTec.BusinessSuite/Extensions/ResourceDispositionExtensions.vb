Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.QueryControl.QueryClauses
Imports Nortavex
Imports Nortavex.Business
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls.QueryControl
Imports Nortavex.Business.ResourceDisposition
Imports System.Runtime.CompilerServices
Imports System.Text

' In a namespace of its own: as a module of the root namespace its two Format functions hid
' Microsoft.VisualBasic's Format(value, pattern) from every file of this part.
Namespace Extensions

''' <summary>
''' Extension methods for resource disposition check.
''' </summary>
Public Module ResourceDispositionExtensions

#Region "Formatting the message"

    ''' <summary>
    ''' Formats the overallocation result.
    ''' </summary>
    ''' <param name="p">The portal object</param>
    ''' <param name="overallocationCheckResult">The overallocation check result.</param>
    ''' <returns></returns>
    <Extension()>
    Public Function Format(p As Portal, ByVal overallocationCheckResult As Nortavex.Business.ResourceDisposition.Overallocation) As String

        Dim resultMsg As LocalizableMessage = Nothing

        ' A message carried by the check result takes precedence; the default text is built
        ' only when the result has none.
        If overallocationCheckResult.Message Is Nothing Then
            resultMsg = New LocalizableMessage("EmployeeIsOverallocatedByFactor", "Employee [{employee:Short}] is overallocated from [{start:g}] to [{end:g}]. Factor: [{factor:f2}]")
            resultMsg.SetId("employee", overallocationCheckResult.EmployeeId)
            resultMsg.SetDateTime("start", overallocationCheckResult.Start)
            resultMsg.SetDateTime("end", overallocationCheckResult.End)
            resultMsg.SetDouble("factor", overallocationCheckResult.Factor)
        Else
            resultMsg = overallocationCheckResult.Message
        End If

        ' Both paths are translated here, so callers always receive localized text.
        Return LocalizableMessageTranslator.Translate(resultMsg)
    End Function

    ''' <summary>
    ''' Formats the overallocation result.
    ''' </summary>
    ''' <param name="p">The portal object</param>
    ''' <param name="overallocationCheckResult">The overallocation check result.</param>
    ''' <returns></returns>
    <Extension()>
    Public Function Format(p As Portal, ByVal overallocationCheckResult As IList(Of Nortavex.Business.ResourceDisposition.Overallocation)) As String

        Dim sb As New StringBuilder

        ' A null or empty list yields an empty string, which the warning methods treat as no
        ' overallocation and continue without asking.
        If overallocationCheckResult IsNot Nothing AndAlso overallocationCheckResult.Count > 0 Then
            Dim resultMsg As New LocalizableMessage("EmployeesAreOverallocated", "Overallocation for [{count}] employees:")
            ' The header reports the full count even though at most six entries are listed
            ' below, e.g. 9 employees give the header "9" plus six lines and "...".
            resultMsg.SetInt32("count", overallocationCheckResult.Count)
            sb.AppendLine(LocalizableMessageTranslator.Translate(resultMsg))

            For i As Integer = 0 To overallocationCheckResult.Count - 1
                sb.AppendLine(p.Format(overallocationCheckResult(i)))
                ' Indices 0 to 5 are written, so "..." follows the sixth entry and the loop
                ' stops there.
                If i = 5 Then
                    sb.Append("...")
                    Exit For
                End If
            Next
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' In case of overallocation show appropriate message to the user and return if we should continue
    ''' with the action.
    ''' </summary>
    ''' <param name="bi"></param>
    ''' <param name="overallocationCheckResult"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function ShowOverallocationWarningAndContinue(ByVal bi As BusinessItem, ByVal overallocationCheckResult As Nortavex.Business.ResourceDisposition.Overallocation) As Boolean
        Dim message As String = bi.Portal.Format(overallocationCheckResult)

        ' The user is asked only when there is message text; otherwise the action continues.
        If Not String.IsNullOrEmpty(message) Then
            message &= vbNewLine & bi.GetCaptionByKey("AskToContinueAction")
            Dim selection As MessageBoxButton = bi.MsgBox(message, "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, Nothing, "")
            ' Any answer other than Yes, including closing the box, cancels the action.
            If selection <> MessageBoxButton.Yes Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' In case of overallocation show appropriate message to the user and return if we should continue
    ''' with the action.
    ''' </summary>
    ''' <param name="bi"></param>
    ''' <param name="overallocationCheckResult"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function ShowOverallocationWarningAndContinue(ByVal bi As BusinessItem, ByVal overallocationCheckResult As IList(Of Nortavex.Business.ResourceDisposition.Overallocation)) As Boolean
        Dim message As String = bi.Portal.Format(overallocationCheckResult)

        ' The user is asked only when at least one overallocation produced text; an empty or
        ' null list continues silently.
        If Not String.IsNullOrEmpty(message) Then
            message &= vbNewLine & bi.GetCaptionByKey("AskToContinueAction")
            Dim selection As MessageBoxButton = bi.MsgBox(message, "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, Nothing, "")
            ' Any answer other than Yes cancels the action.
            If selection <> MessageBoxButton.Yes Then
                Return False
            End If
        End If
        Return True
    End Function
#End Region

End Module

End Namespace
