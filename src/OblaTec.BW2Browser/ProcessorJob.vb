' Adds behaviour to the processor job business item. In a TreeGrid, any drag onto it is turned
' into a drop after the target row. When an existing job is saved with a changed business solution
' GUID, the same DBScript is given a select of the job's commands, followed by per-row statements.
' These statements update each command's business solution, write a mutation record and post an
' update server event.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global

Public Class ProcessorJob
    Inherits BusinessItem

#Region "Custom code"

	Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
		MyBase.OnControlEvent(sender, e)
		If TypeOf sender Is TreeGrid Then
			If TypeOf e Is TreeGrid.DragEnter Then
				' DragEnter is marked handled so the forced DropAfter intention stands.
				' DragDropEvent gets the same intention but is left unhandled.
				CType(e, TreeGrid.DragDropBase).DropIntention = DropIntention.DropAfter
				e.Handled = True
			ElseIf TypeOf e Is TreeGrid.DragDropEvent Then
				CType(e, TreeGrid.DragDropBase).DropIntention = DropIntention.DropAfter
			End If
		End If
	End Sub

    Protected Friend Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As System.Collections.Hashtable)
        MyBase.OnSaveInternal(dbs, propertyResolver)

        ' ID 0 means the job has not been saved yet, so it has no stored commands to update.
        If Me.ID <> 0 AndAlso Me.Properties("ProcessorJob_BusinessSolution_Guid").HasChanged = True Then
            'business solution changed, update all processor job commands
            Dim newbs As String = CStr(Me.Properties("ProcessorJob_BusinessSolution_Guid").Value)
            ' An empty value becomes SQL NULL; anything else is quoted with CDBStr.
            If newbs = "" Then newbs = "NULL" Else newbs = CDBStr(newbs)

            ' The result named "pjc" must be queued first: the statements below use
            ' [{ForEach.ResultSet.pjc...}] placeholders, which refer to this result.
            dbs.AddSelect("pjc", "SELECT ProcessorJobCommand_ID, ProcessorJobCommand_BOID FROM terpProcessorJobsCommands WHERE ProcessorJobCommand_ProcessorJob_ID=" & Me.ID)
            dbs.AddSQL("UPDATE terpProcessorJobsCommands SET ProcessorJobCommand_BusinessSolution_Guid=" & newbs & " WHERE ProcessorJobCommand_ID=" & "[{ForEach.ResultSet.pjc.ProcessorJobCommand_ID}]")
            Portal.WriteForEachMutation(dbs, "[{ForEach.ResultSet.pjc.ProcessorJobCommand_ID}]", Portal.GetItemIDbyGUID("e71a1675-1e86-4c02-b437-745a6e69004f"))
            ' [{ForEachOther.ProcessorJobCommand_BOID}] reads the BOID column of the same pjc row
            ' that supplies the command ID.
            Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, "[{ForEach.ResultSet.pjc.ProcessorJobCommand_ID}]", "[{ForEachOther.ProcessorJobCommand_BOID}]", Portal.User.ID, Long.MaxValue, "", "")

        End If

    End Sub

#End Region


End Class
