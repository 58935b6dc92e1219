' Defines the note activity. Each reminder interface member is forwarded to the matching inherited
' reminder method, and completion goes through MarkComplete. Default security comes from a
' registry setting plus the private security dimension. A note counts as active by comparing the
' GUID of its status dimension item against a fixed set, and its completed status is reported as a
' fixed GUID.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Business
Imports Nortavex.Business.CRM

Namespace Activities

    ''' <summary>Note activity.</summary>
    Public Class Note
        Inherits ActivityBase
        Implements Nortavex.Business.CRM.Activity.IReminderActivityItem

        ''' <summary>User action to mark the item as completed.</summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub Complete() Implements Nortavex.Business.CRM.Activity.IReminderActivityItem.Complete

            ' The attribute also exposes Complete as a user action, so both the interface call and
            ' the action end in MarkComplete.
            Me.MarkComplete()

        End Sub

        ''' <summary>
        ''' The interface members are private and forward unchanged to the base class, so the
        ''' reminder interface works on a note without widening its public surface.
        ''' </summary>
        Private Sub IReminderActivityItem_SetReminder(dateTime As Date?) Implements Nortavex.Business.CRM.Activity.IReminderActivityItem.SetReminder
            MyBase.SetReminder(dateTime)
        End Sub

        Private Sub IReminderActivityItem_SetReminderBeforeStart(minutes As Integer) Implements Nortavex.Business.CRM.Activity.IReminderActivityItem.SetReminderBeforeStart
            MyBase.SetReminderBeforeStart(minutes)
        End Sub

        Private Sub IReminderActivityItem_DismissReminder() Implements Nortavex.Business.CRM.Activity.IReminderActivityItem.DismissReminder
            MyBase.DismissReminder()
        End Sub

        Private Sub IReminderActivityItem_Snooze(minutes As Integer) Implements Nortavex.Business.CRM.Activity.IReminderActivityItem.Snooze
            MyBase.Snooze(minutes)
        End Sub

        Protected Overrides Sub SetDefaultSecurity()

            ' The registry constant for default note security and the private security dimension
            ' id are passed to the base overload.
            SetDefaultSecurity(Nortavex.Business.Constants.Activities.Registry.DefaultNoteSecurity, _
                               Nortavex.Business.Constants.Common.Dimensions.SecurityPrivate.Id)

        End Sub

        Public Overrides Function IsStatusActive() As Boolean
            ' The status is stored as a dimension id and converted to its item GUID; CLng throws
            ' if the property value cannot convert to Long.
            Dim item As String = Portal.GetItemGUIDbyID(CLng(MyBase.Properties("Activity_Status_Dimension_ID").Value))
            ' A note is active only when the GUID matches one of these four; any other status,
            ' including the completed GUID below, counts as inactive.
            Return (item = "37afb647-6329-4c8e-8964-fe32b33ce3d8" _
                OrElse item = "524f297d-c4cc-40f4-89b2-b4cfaa97e7fa" _
                OrElse item = "073f219b-7606-4e79-96b0-f05bb1d6146e" _
                OrElse item = "211c6e02-afa6-4da1-b487-3ac7e0081726")
        End Function

        Public Overrides Function GetStatusCompletedGUID() As String
            ' A fixed GUID that is not among the four active statuses tested in IsStatusActive.
            Return "baeb2190-4cbb-493d-a1cc-d7d8103864a7"
        End Function

    End Class

End Namespace
