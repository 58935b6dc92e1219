Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.ServerEventContext
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.Common
Imports OblaTec.BusinessSuite.Documents
Imports OblaTec.BusinessSuite.Sales.Documents
Imports Nortavex.Business.Common
Imports Nortavex.ObjectModel

Namespace Activities

''' <summary>
''' Base business item for activities. It keeps the Runtime_Duration and Runtime_ReminderDuration
''' pick lists in step with the start, end and reminder dates, and enforces which assignments each
''' privacy value needs. It moves deleted activities into a recycle bin and restores them, and it
''' stores the pictures embedded in the remarks as one serialized attachment document. It also
''' supplies the shared menu actions and callable actions for activities.
''' </summary>
Public Class ActivityBase
    Inherits BusinessSuiteBase
    Implements IRichContentItem

#Region "Constants"
#End Region

#Region "Members"

    ''' <summary>
    ''' Filled lazily by Pictures or replaced by SetEmbeddedImages. Nothing means the pictures were
    ''' never touched, and OnSaveInternal rewrites the attachment only when this is not Nothing, so
    ''' an untouched picture set is not saved again.
    ''' </summary>
    Protected m_Pictures As Dictionary(Of String, Byte()) = Nothing
    ''' <summary>
    ''' Re-entrancy guard for OnPropertyChanged. The handler assigns other date and runtime
    ''' properties, which raise OnPropertyChanged again; while this is True, those nested calls
    ''' return at once.
    ''' </summary>
    Private m_PropertyChanging As Boolean = False
    ''' <summary>
    ''' Set when the stored attachment could not be loaded. OnSaveInternal then leaves the stored
    ''' pictures alone instead of replacing them with the empty dictionary that Pictures returned.
    ''' </summary>
    Private m_PicturesLoadFailed As Boolean = False

    ''' <summary>
    ''' True when the reminder is edited as minutes before start through Runtime_ReminderDuration,
    ''' and False when it is edited as an absolute day and time. CheckReminderDuration decides the
    ''' mode, OnSyncUIState shows the matching input controls, and SetReminderDuration does nothing
    ''' while this is False.
    ''' </summary>
    Protected ReminderAsDuration As Boolean = True

    ''' <summary>
    ''' The smaller of 500 and the registry maximum. A registry value of 2000 gives 500, and a value
    ''' of 200 gives 200.
    ''' </summary>
    Private ReadOnly previewRemarksMaxLength As Integer = {500, Nortavex.Business.Constants.Activities.Registry.MaxLengthActivityPreviewRemarks.Value}.Min()

    ''' <summary>
    ''' Resolved once per instance from the container and used only by SetPreviewRemarks.
    ''' </summary>
    Private ReadOnly previewRemarksConverter As Nortavex.Business.Common.IPreviewRemarksConverter =
        Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Common.IPreviewRemarksConverter)()

#End Region

#Region "Properties"

    ''' <summary>
    ''' Loads the embedded pictures on first access. The dictionary is assigned before the load
    ''' runs, so a failed load is not retried on later calls; those calls get the empty dictionary,
    ''' with m_PicturesLoadFailed set.
    ''' </summary>
    Public ReadOnly Property Pictures As Dictionary(Of String, Byte())
        Get
            If m_Pictures Is Nothing Then
                m_Pictures = New Dictionary(Of String, Byte())

                ' An empty document property converts to 0 here, which skips the load below.
                Dim picturesAsDocumentID As Int64 = Me.Properties("Activity_EmbeddedPictures_Document_ID").Value

                ' The Int64 is used as a Boolean, so any nonzero document ID triggers the load.
                If picturesAsDocumentID Then
                    Try
                        Dim pics As Dictionary(Of String, Byte()) = LoadPictureAttachment(picturesAsDocumentID)
                        ' Entries are copied into the dictionary already stored in m_Pictures, so
                        ' a reference taken earlier through this property sees the loaded
                        ' pictures.
                        For Each entry As KeyValuePair(Of String, Byte()) In pics
                            m_Pictures.Add(entry.Key, entry.Value)
                        Next
                    Catch ex As Exception
                        ' The exception is logged and swallowed, and the caller still gets the
                        ' empty dictionary; the flag protects the stored attachment at the next
                        ' save.
                        m_PicturesLoadFailed = True
                        Portal.Trace.Log(ex, Me)
                    End Try

                End If
            End If
            Return m_Pictures
        End Get
    End Property

    ''' <summary>
    ''' Builds one semicolon-separated list and splits it: the constant relation GUIDs, then the
    ''' group's members with commas turned into semicolons, then GetAdditionalRelations. The ";;"
    ''' separator and the ";" always appended before infos yield empty strings in the result.
    ''' Example: constants "A;B", members "C,D", infos "E" give "A;B;;C;D;E", which splits to {A, B,
    ''' "", C, D, E}.
    ''' </summary>
    Public Shared ReadOnly Property AdditionalRelationsBOGuids() As String()
        Get
            With BW2Browser.Portal.CurrentInstance.ConfigurationInfo.BusinessObjectGroupInfos("4a53ef17-8cd6-4450-99e6-5687af011585")
                Dim additionalRelations As String = Join(Nortavex.Business.Constants.Common.Relations.AdditionalRelationGuids, ";")
                If .MembersGUID <> "" Then
                    If additionalRelations <> "" Then additionalRelations &= ";;"
                    additionalRelations &= Replace(.MembersGUID, ",", ";")
                End If
                Dim infos As String = Join(GetAdditionalRelations(BW2Browser.Portal.CurrentInstance), ";")
                additionalRelations = additionalRelations & ";" & infos
                Return Split(additionalRelations, ";")
            End With
        End Get
    End Property
    ''' <summary>
    ''' Returns the shared constant array itself, not a copy.
    ''' </summary>
    Public Shared ReadOnly Property IdentifiersBOGuids() As String()
        Get
            Return Nortavex.Business.Constants.Common.Relations.IdentifiersBOGuids
        End Get
    End Property
#End Region

#Region "Events"
    ''' <summary>
    ''' Creates additional values needed for Runtime
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub OnCreate()
        ' The base call runs first so the item's properties exist before the runtime properties
        ' are added and defaults are applied.
        MyBase.OnCreate()
        Dim p As BusinessProperty

        ' Runtime_Duration holds minutes between start and end. Its pick list starts with the
        ' fixed reminder-minute values from the interval provider.
        p = Properties.Add("Runtime_Duration", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
        Dim ListItemsDuration As New ListItems(False)
        ' add a few fix values
        Dim DurationInMinutes As Integer() = Nortavex.ContainerFactory.GetItem(Of ITimeIntervalValueProvider).ReminderMinutesBeforeStart.ToArray()
        DateTimeFunctions.AddMinutesToListItems(Me, ListItemsDuration, DurationInMinutes)
        p.ListItems = ListItemsDuration
        ' Must follow the ListItems assignment, because SetDuration searches that list and may add
        ' a custom entry to it.
        SetDuration()

        p = Properties.Add("Runtime_ReminderDuration", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
        ' The reminder list is a clone, so custom entries that SetDuration adds to the duration
        ' list, and negative "later" entries added to the reminder list, do not appear in each
        ' other.
        p.ListItems = ListItemsDuration.Clone()
        ' Runs before SetReminderDuration, because that method exits early unless
        ' CheckReminderDuration has left ReminderAsDuration True.
        CheckReminderDuration()
        SetReminderDuration()

        ' Restricts the projects that can be chosen through the Projects member SQL template.
        Properties("Activity_Project_ID").UserValidationRuleSQL = "([{SQLTemplate.Projects.WhereMember}])"

        ' ID 0 marks a new, unsaved item; only new items receive defaults. Each call passes a
        ' semicolon-separated list of candidate source property names together with the target
        ' property.
        If ID = 0 Then
            TrySetDefaultValue("Personnel_ID;Activity_Personnel_ID;Case_Personnel_ID", Properties("Activity_Personnel_ID"))
            TrySetDefaultValue("Account_ID;Activity_Account_ID;Case_Account_ID;SalesDocument_Account_ID;PurchaseDocument_Account_ID", Properties("Activity_Account_ID"))
            TrySetDefaultValue("AccountContact_ID;Activity_AccountContact_ID;Case_AccountContact_ID;SalesDocument_AccountContact_ID;PurchaseDocument_AccountContact_ID", Properties("Activity_AccountContact_ID"))
            TrySetDefaultValue("PersonnelContact_ID;Activity_PersonnelContact_ID", Properties("Activity_PersonnelContact_ID"))
            TrySetDefaultValue("Project_ID;ProjectTask_Project_ID;Activity_Project_ID;Case_Project_ID", Properties("Activity_Project_ID"))
            TrySetDefaultValue("ProjectTask_ID;Activity_ProjectTask_ID;Case_ProjectTask_ID", Properties("Activity_ProjectTask_ID"))
            TrySetDefaultValue("Activity_Activity_ID;Activity_ID", Properties("Activity_Activity_ID"))
            ' The case assignee is used only when no earlier step filled the assignee.
            If Nothing Is Properties("Activity_AssignedTo_Personnel_ID").Value Then TrySetDefaultValue("Case_AssignedTo_Personnel_ID", Properties("Activity_AssignedTo_Personnel_ID"))
            TrySetDefaultValue("Company_ID;CompanySite_ID;Project_ID;ProjectTask_ID;Service_ID;Activity_ID;Case_ID;Discussion_ID;Document_ID;Note_ID;Warehouse_ID;WarehousePlaceItem_ID;SalesDocument_ID;PurchaseDocument_ID;Product_ID;ProductVariant_ID;FinancialDocument_ID;MaintenanceObject_ID", Properties("Activity_Item_ID"))
            ' A parent that has its own Activity_Item_ID value overrides the item link chosen by
            ' the previous line.
            If Nothing IsNot Parent AndAlso Parent.Properties.Exists("Activity_Item_ID") AndAlso Nothing IsNot Parent.Properties("Activity_Item_ID").Value Then Properties("Activity_Item_ID").Value = Parent.Properties("Activity_Item_ID").Value
            ' The overridable hook is empty here; derived types call the protected overload with
            ' their registry setting and fallback.
            SetDefaultSecurity()
        End If
    End Sub

    ''' <summary>
    ''' Shared hook called for each activity being deleted; it does nothing for unchecked deletes.
    ''' It first posts an update event for the related item when the activity has a project account.
    ''' It then either moves the activity to the recycle bin or schedules cleanup of its picture
    ''' attachment and archived content.
    ''' </summary>
    Public Shared Sub OnDeleteItem(ItemID As Int64, BOI As BW2Browser.Infos.BusinessObjectInfo, DeleteInfo As BW2Browser.DeleteInfo)
        If Not DeleteInfo.IsDeletingUnchecked Then
            ' The HCE result set is non-empty only when a project account is set, so the update
            ' event inside the If block is posted only in that case.
            DeleteInfo.AdditionalDBScript.AddSelect("HCE",
                "SELECT Activity_Item_ID FROM terpActivities WHERE Activity_ID=" & ItemID &
                " AND Activity_ProjectAccount_ID IS NOT NULL")
            DeleteInfo.AdditionalDBScript.AddIf(BW2Global.DBCondition.NonEmpty, "HCE")
            BOI.Portal.PostServerEvent(DeleteInfo.AdditionalDBScript,
                BW2Global.ServerEventEnum.UpdateEvent, "[{ResultSet.HCE.Activity_Item_ID}]")
            DeleteInfo.AdditionalDBScript.AddEndIf()

            ' Recycling applies only to soft, non-forced deletes of objects in the given group.
            ' DeleteLater holds back the real delete, and DeleteToRecycleBin appends the UPDATE
            ' that flags the row.
            If Not DeleteInfo.HardDelete AndAlso Not DeleteInfo.IsForceDelete(ItemID) AndAlso BOI.IsInGroup("02f9f887-1a14-42cc-85b5-67c718748e5f") Then
                DeleteInfo.CustomItem("RecyleBin." & ItemID) = True
                DeleteInfo.DeleteLater(ItemID, BOI.ID)
                DeleteToRecycleBin(ItemID, BOI.ID, BOI.Portal.User.ID, DeleteInfo.AdditionalDBScript)
            Else
                ' A fresh GUID suffix keeps the result-set names unique when several activities
                ' are deleted in the same script.
                Dim tmp As String = System.Guid.NewGuid.ToString()
                Dim piclibguid As Int64 = DeleteInfo.Portal.GetItemIDbyGUID("d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8")
                ' Runs before the delete, while the row still exists: it reads the
                ' embedded-pictures document ID, and deletes that document unchecked only when the
                ' ID is set and nonzero.
                DeleteInfo.BeforeDeleteDBScript.AddSelect("InlinePics_" & tmp,
                    "SELECT Activity_EmbeddedPictures_Document_ID FROM terpActivities WHERE Activity_ID=" & ItemID &
                    " AND (Activity_EmbeddedPictures_Document_ID IS NOT NULL AND Activity_EmbeddedPictures_Document_ID <> 0)")
                DeleteInfo.BeforeDeleteDBScript.AddIf(, "InlinePics_" & tmp)
                DeleteInfo.BeforeDeleteDBScript.AddDeleteItemsUnchecked("SELECT [{ResultSet.InlinePics_" & tmp & ".Activity_EmbeddedPictures_Document_ID}]", piclibguid)
                DeleteInfo.BeforeDeleteDBScript.AddEndIf()

                ' The row is selected only when its folder dimension equals the item resolved from
                ' the GUID. In that case the activity's GUID is recorded in
                ' terpDeletedArchivedEmails inside the If block.
                DeleteInfo.AddSelect("ArchivedContent_" & tmp, "SELECT Activity_Folder_Dimension_ID FROM terpActivities WHERE Activity_ID=" & ItemID & " AND Activity_Folder_Dimension_ID = " & DeleteInfo.Portal.GetItemIDbyGUID("c0897dda-ec7a-42cd-b1d5-69c61332c554"))
                DeleteInfo.AdditionalDBScript.AddIf(, "ArchivedContent_" & tmp)
                AddArchieveToDelete(DeleteInfo.AdditionalDBScript, DeleteInfo.Portal.GetItemGUIDbyID(ItemID))
                DeleteInfo.AdditionalDBScript.AddEndIf()
            End If
        End If
    End Sub

    Public Shared Sub AddArchieveToDelete(dbs As DBScript, itemGuid As String)
        dbs.AddSQL("INSERT INTO terpDeletedArchivedEmails (DeletedArchivedEmail_Email_Guid) VALUES (@1)", itemGuid)
    End Sub

    ''' <summary>
    ''' Marks the event so receivers can tell that the item was removed from the recycle bin, then
    ''' runs the base class implementation.
    ''' </summary>
    Public Shared Sub OnPostServerDeleteEvent(se As BusinessItem.PostServerEventStructure)
        se.DataDictionary(ItemDeletedFromRecycleBinEventKey) = "1"
        ReflectionInfo.InvokeBaseClass()
    End Sub

    ''' <summary>
    ''' Appends one UPDATE that flags the row as recycled, snapshots the relation columns listed
    ''' below into Activity_RecycleProperties, and sets those columns to NULL. The snapshot has the
    ''' form "Name=value;Name=value", with NULL stored as 0; RestoreFromRecycleBin parses exactly
    ''' this format. Example: account 42 and no item link give
    ''' "Activity_Item_ID=0;…;Activity_Account_ID=42;…".
    ''' </summary>
    Private Shared Sub DeleteToRecycleBin(itemId As Int64, itemBoid As Int64, userId As Int64, dbs As DBScript)

        Dim propnames As String() = {"Activity_Item_ID", "Activity_Activity_ID", "Activity_Campaign_Activity_ID",
                                     "Activity_Account_ID", "Activity_AccountContact_ID", "Activity_PersonnelContact_ID",
                                     "Activity_Personnel_ID", "Activity_Project_ID", "Activity_ProjectTask_ID",
                                     "Activity_Product_ID", "Activity_Resource_ID", "Activity_Template_Document_ID",
                                     "Activity_Recurrence_ID"}
        ' Leading comma, because this text follows the Activity_RecycleBin_User_ID assignment in
        ' the SET list.
        Dim resetsql As New System.Text.StringBuilder(",Activity_RecycleProperties=")
        resetsql.Append("CASE WHEN Activity_RecycleProperties IS NULL THEN ")
        ' The first column opens the string literal with a quote, and each later one closes the
        ' previous concatenation with "+';". Two columns give
        ' 'Activity_Item_ID='+CAST(COALESCE(Activity_Item_ID,0) AS
        ' nvarchar)+';Activity_Activity_ID='+CAST(…).
        For pi = 0 To propnames.GetUpperBound(0)
            If pi > 0 Then
                resetsql.Append("+';")
            Else
                resetsql.Append("'")
            End If
            resetsql.Append(propnames(pi)).Append("='+CAST(COALESCE(")
            resetsql.Append(propnames(pi)).Append(",0) AS nvarchar)")
        Next
        ' An existing snapshot is kept, so a row recycled again does not overwrite it with the
        ' NULLs already written. Within one SQL UPDATE every SET expression reads the values from
        ' before the update, so the snapshot captures the columns before the =NULL assignments
        ' that follow.
        resetsql.Append(" ELSE Activity_RecycleProperties END ")
        For pi = 0 To propnames.GetUpperBound(0)
            resetsql.Append(",").Append(propnames(pi)).Append("=NULL")
        Next

        ' The WHERE clause on Activity_RecycleBin = 0 makes the statement a no-op for rows that
        ' are already in the recycle bin.
        dbs.AddSQL("UPDATE terpActivities SET" &
                   vbCrLf & "Activity_RecycleBin = 1," &
                   vbCrLf & "Activity_DateRecycleBin = GETDATE()," &
                   vbCrLf & "Activity_Master_Activity_ID = NULL," &
                   vbCrLf & "Activity_CreatedAsParticipant = 0," &
                   vbCrLf & "Activity_RecycleBin_User_ID = " & userId & resetsql.ToString() & vbCrLf &
                   "WHERE Activity_RecycleBin = 0 AND Activity_ID = " & itemId)
        'write mutation
        dbs.AddWriteMutation(itemId, itemBoid)

        ' A delete event is posted to all targets even though the row stays in the table, so
        ' clients drop the activity from their views.
        Dim se As New BW2Browser.ServerEventInfo(BW2Global.ServerEventEnum.DeleteEvent, itemId, itemBoid, userId, Int64.MaxValue, String.Empty, String.Empty)
        ' The assignment details let receivers decide which users were affected by the removal.
        se.DataDictionary = GetItemAssignmentEventDetailsOnDelete(dbs.Portal, itemId, itemBoid)
        dbs.Portal.PostServerEvent(dbs, se, TargetType.All)
    End Sub

    ''' <summary>
    ''' Failures in the information bar for the linked item are logged, so the base layout still
    ''' runs.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        Try
            DisplayInformationBar(CType(Properties("Activity_Item_ID").Value, Int64), 0)
        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try
        MyBase.OnLayout()
    End Sub

#End Region

#Region "Pictures storage"

    ''' <summary>
    ''' Opens the document read-only and deserializes its bytes into the dictionary written by
    ''' SavePictureAttachment. Exceptions propagate to the caller, and the Finally block closes both
    ''' the document and the stream either way.
    ''' </summary>
    Public Shared Function LoadPictureAttachment(docId As Int64) As Dictionary(Of String, Byte())
        Dim attachment As Documents.DocumentBase = Nothing
        Dim attachmentStream As IO.MemoryStream = Nothing
        Try
            attachment = Portal.CurrentInstance.OpenItem(docId, BusinessItem.OpenStyle.OpenReadOnly)
            attachmentStream = New IO.MemoryStream(attachment.GetBytes())
            Dim formatter As New BinaryFormatter()
            Return DirectCast(formatter.Deserialize(attachmentStream), Dictionary(Of String, Byte()))
        Catch ex As Exception
            Throw
        Finally
            If attachment IsNot Nothing AndAlso Not attachment.IsClosed Then attachment.Close()
            If attachmentStream IsNot Nothing Then attachmentStream.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creates a new picture document and serializes the dictionary into a temporary file under the
    ''' document's local copy path, named with a random GUID and ".bin". It fills the metadata from
    ''' that file, attaches it, and queues the save into dbs. It returns the new document's GUID,
    ''' because the database ID exists only once the script has run.
    ''' </summary>
    Public Shared Function SavePictureAttachment(dbs As DBScript, pictures As Dictionary(Of String, Byte())) As String
        Dim picStream As System.IO.Stream = Nothing
        Dim pic As Documents.DocumentBase = Nothing
        Try
            pic = dbs.Portal.CreateItem("d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8", True)
            'Using serialization, we save a structure of more than one picture as document
            Dim filenameSerialization As String = pic.GetLocalCopyPath() & System.Guid.NewGuid.ToString & ".bin"
            ' Creates the directory for the temporary file if it does not exist yet.
            BW2Global.FileTools.AssertPathExists(filenameSerialization, True)

            Dim fi As New System.IO.FileInfo(filenameSerialization)
            picStream = System.IO.File.Create(filenameSerialization)
            Dim formatter As New BinaryFormatter
            formatter.Serialize(picStream, pictures)
            ' The stream must be closed before the file is measured and attached; it is set to
            ' Nothing so the Finally block does not close it a second time.
            picStream.Close()
            picStream = Nothing

            ' Splits the file name: "<guid>.bin" gives the name "<guid>" and the type ".bin".
            pic.Properties("Document_Name").Value = fi.Name.Substring(0, fi.Name.Length - fi.Extension.Length)
            pic.Properties("Document_Size").Value = fi.Length
            pic.Properties("Document_Type").Value = fi.Extension
            pic.SetDocument(fi.FullName)
            pic.Properties("Document_IsAttachment").Value = True
            pic.Owner = dbs.Portal.User.ID
            pic.SaveAndCloseToDBScript(dbs, False)
            Return pic.GUID
        Catch ex As Exception
            Throw
        Finally
            If pic IsNot Nothing AndAlso Not pic.IsClosed Then pic.Close()
            If picStream IsNot Nothing Then picStream.Close()
        End Try
    End Function

#End Region

#Region "Reminders"


#End Region

    ''' <summary>
    ''' Es gibt 3 Fälle: 
    ''' 1. Property zugewiesen an mich und ReminderDateTime hat Wert -> Posten
    ''' 2. Property zugewiesen an jemand anders und ReminderDateTime hat Wert -> Posten
    ''' 3. Property zugewiesen an mich auf allen Clients löschen
    '''   - nur hier feuern wir das mit Activity_ID aus den "MasterActivityIDs"
    ''' </summary>
    ''' <param name="se"></param>
    ''' <param name="cancel"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnPostServerEvent(se As BusinessItem.PostServerEventStructure, ByRef cancel As Boolean)
        ' Update events always enter this block. Delete events enter only when Item_ID, as an
        ' Int64 or as a numeric string, equals this activity's ID.
        MyBase.OnPostServerEvent(se, cancel)
        If (se.EventType = BW2Global.ServerEventEnum.UpdateEvent) OrElse (se.EventType = BW2Global.ServerEventEnum.DeleteEvent AndAlso
        ((TypeOf (se.Item_ID) Is Int64) OrElse (TypeOf (se.Item_ID) Is String AndAlso IsNumeric(se.Item_ID))) AndAlso CLng(se.Item_ID) = ID) Then
            ' A private activity's event goes only to the assignee, to the delegator when that is
            ' a different nonzero person, and to the item resolved from the GUID when it exists.
            ' cancel = True then stops the usual posting. With no assignee, the event falls
            ' through to the normal path. On delete this applies only when the privacy value was
            ' not changed.
            If IsPrivate() AndAlso (se.EventType = BW2Global.ServerEventEnum.UpdateEvent OrElse Not Properties("Activity_Private_Dimension_ID").HasChanged) Then
                Dim targetPersonnelId As Int64 = Properties("Activity_AssignedTo_Personnel_ID").Value
                If CBool(targetPersonnelId) Then
                    PostServerEvent(se.Dbs, se.EventType, se.Source_ID, targetPersonnelId, se.Filter)
                    Dim fromPersonnelId As Int64 = Properties("Activity_AssignedFrom_Personnel_ID").Value
                    If Not targetPersonnelId = fromPersonnelId AndAlso CBool(fromPersonnelId) Then
                        PostServerEvent(se.Dbs, se.EventType, se.Source_ID, fromPersonnelId, se.Filter)
                    End If
                    Dim tender As Int64 = Portal.GetItemIDbyGUID("37303281-3e00-4d83-8cbe-b8dfde551ffd")
                    If CBool(tender) Then PostServerEvent(se.Dbs, se.EventType, se.Source_ID, tender, se.Filter)
                    cancel = True
                End If
            End If
        End If
        ' Update and delete events carry the current assignee, team, status and privacy IDs.
        ' Delete events also carry the loaded original values, so receivers can find where the
        ' item was visible before.
        If se.EventType = BW2Global.ServerEventEnum.DeleteEvent OrElse se.EventType = BW2Global.ServerEventEnum.UpdateEvent Then
            se.DataDictionary("Activity_AssignedTo_Personnel_ID") = Properties("Activity_AssignedTo_Personnel_ID").ValueAsInt64.ToString
            se.DataDictionary("Activity_AssignedTo_Team_ID") = Properties("Activity_AssignedTo_Team_ID").ValueAsInt64.ToString
            se.DataDictionary("Activity_Status_Dimension_ID") = Properties("Activity_Status_Dimension_ID").ValueAsInt64.ToString
            se.DataDictionary("Activity_Private_Dimension_ID") = Properties("Activity_Private_Dimension_ID").ValueAsInt64.ToString
            If se.EventType = BW2Global.ServerEventEnum.DeleteEvent Then
                se.DataDictionary("Original_Activity_Private_Dimension_ID") = CStr(Properties("Activity_Private_Dimension_ID").OriginalValue)
                se.DataDictionary("Original_Activity_AssignedTo_Personnel_ID") = CStr(Properties("Activity_AssignedTo_Personnel_ID").OriginalValue)
                se.DataDictionary("Original_Activity_AssignedTo_Team_ID") = CStr(Properties("Activity_AssignedTo_Team_ID").OriginalValue)
                se.DataDictionary("Original_Activity_Status_Dimension_ID") = CStr(Properties("Activity_Status_Dimension_ID").OriginalValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The assignee is locked when someone other than the current user delegated the activity. From
    ''' 17 with user 17 leaves it editable, from 17 with user 5 locks it, and from 0 leaves it
    ''' editable.
    ''' </summary>
    Protected Overrides Sub SetReadOnly()
        MyBase.SetReadOnly()
        Dim fromPersonnelId As Int64 = Properties("Activity_AssignedFrom_Personnel_ID").Value
        Dim isDelegated As Boolean = fromPersonnelId <> 0 AndAlso Not fromPersonnelId = Portal.User.ID
        Properties("Activity_AssignedTo_Personnel_ID").ReadOnly = isDelegated

        SetRequiredProperties()
    End Sub

    ''' <summary>
    ''' Events for the runtime-property that sync with the property-dates
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="OldValue"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
        ' The base call always runs; the synchronisation below is skipped for read-only items and
        ' for nested calls raised by this handler's own assignments.
        MyBase.OnPropertyChanged(sender, OldValue)

        If [ReadOnly] OrElse m_PropertyChanging Then Exit Sub
        m_PropertyChanging = True

        Select Case sender.Name
            Case "Runtime_Duration"
                ' Without a start date, a duration cannot be turned into an end date, so the
                ' change is ignored.
                If Properties("Activity_DateStart").Value Is Nothing Then Exit Select
                Dim value As Integer
                value = Properties("Runtime_Duration").Value
                ' Example: start 09:00 and 90 minutes give an end of 10:30. A value of 0 sets the
                ' end to the start when an end is required, and clears the end otherwise.
                If value = 0 AndAlso Properties("Activity_DateEnd").RequiresValue Then
                    Properties("Activity_DateEnd").Value = Properties("Activity_DateStart").Value
                ElseIf value Then
                    'Activity Ends x minutes after Startdate
                    Properties("Activity_DateEnd").Value = CDate(Properties("Activity_DateStart").Value).AddMinutes(value)
                Else
                    'Activity isn't assigned to an enddate
                    Properties("Activity_DateEnd").Value = Nothing
                End If
            ' Example: start 09:00 and a value of 15 give a reminder at 08:45; a value of 0 clears
            ' the reminder.
            Case "Runtime_ReminderDuration"
                If Properties("Activity_DateStart").Value Is Nothing Then Exit Select
                Dim value As Integer
                value = Properties("Runtime_ReminderDuration").Value
                If value = 0 Then
                    ReminderAsDuration = True
                    Properties("Activity_DateReminder").Value = Nothing
                Else
                    ReminderAsDuration = True
                    'Reminders triggers x minutes before startdate
                    Properties("Activity_DateReminder").Value = CDate(Properties("Activity_DateStart").Value).AddMinutes(-value)
                End If
            ' Clearing the start clears the dependent end and reminder dates. A new start that
            ' passes the current end pushes the end by the stored Runtime_Duration, which still
            ' holds the old span: start 09:00, end 10:00 and start moved to 11:00 give an end of
            ' 12:00. An end still after the new start is kept, and the span is recomputed below.
            Case "Activity_DateStart"
                If Not IsDate(sender.Value) Then
                    'Startdate wasn't set!
                    Properties("Activity_DateEnd").Value = Nothing
                    Properties("Activity_DateReminder").Value = Nothing
                Else
                    'Startdate was set!
                    If IsDate(Properties("Activity_DateEnd").Value) AndAlso CDate(sender.Value) > CDate(Properties("Activity_DateEnd").Value) Then
                        'ensure EndDate-StartDate duration on a new startdate
                        Properties("Activity_DateEnd").Value = CDate(sender.Value).AddMinutes(CDbl(Properties("Runtime_Duration").Value))
                    End If
                    ' Re-evaluates relative versus absolute mode for the new start. In relative
                    ' mode a set reminder keeps its offset: with 15 minutes and a new start of
                    ' 11:00, the reminder becomes 10:45.
                    CheckReminderDuration()
                    If ReminderAsDuration Then
                        'ensure ReminderDate-StartDate duration on a new startdate
                        If IsDate(Properties("Activity_DateReminder").Value) Then Properties("Activity_DateReminder").Value = CDate(sender.Value).AddMinutes(-CDbl(Properties("Runtime_ReminderDuration").Value))
                    End If
                End If
                ' Both runtime values are recomputed from the final dates here; the nested change
                ' events these assignments raise are blocked by the guard.
                SetDuration()
                SetReminderDuration()
            Case "Activity_DateEnd"
                SetDuration()
                SetReminderDuration()
            ' The reminder may switch mode first, because SetReminderDuration only updates the
            ' offset in relative mode.
            Case "Activity_DateReminder"
                CheckReminderDuration()
                SetDuration()
                SetReminderDuration()
            Case "Activity_AssignedTo_Personnel_ID"
                ' SetReadOnly also calls SetRequiredProperties; the second call repeats the same
                ' check.
                SetReadOnly()
                SetRequiredProperties()
            Case "Activity_AssignedTo_Team_ID"
                ' Whether a team is set decides whether an assignee is required.
                SetRequiredProperties()
            Case "Activity_Status_Dimension_ID"
                ' A status that is not active clears both the reminder offset and the reminder
                ' date.
                If Not IsStatusActive() Then
                    Properties("Runtime_ReminderDuration").ManagedValue = Nothing
                    Properties("Activity_DateReminder").ManagedValue = Nothing
                End If
            Case "Activity_Remarks"
                SetPreviewRemarks()
        End Select
        m_PropertyChanging = False
    End Sub

    ''' <summary>
    ''' Rebuilds the preview from the full remarks, cut to previewRemarksMaxLength by the converter.
    ''' </summary>
    Private Sub SetPreviewRemarks()
        Properties("Activity_PreviewRemarks").Value = previewRemarksConverter.Convert(Properties("Activity_Remarks").ValueAsString, previewRemarksMaxLength)
    End Sub

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)
        If Not Cancel Then
            Dim dtEnd As DateTime = Properties("Activity_DateEnd").ValueAsDateTime
            ' An empty end reads as DateTime.MinValue, so the comparison with Nothing is true only
            ' when an end date is set.
            If dtEnd > Nothing Then
                Dim dtStart As DateTime = Properties("Activity_DateStart").ValueAsDateTime
                ' Unlike OnPropertyValidate, which snaps an earlier time on the same day, saving
                ' rejects any end before the start by throwing a validation exception bound to the
                ' end-date control.
                If dtEnd < dtStart Then Throw New BW2InvalidDataException(Properties("Activity_DateEnd"), Properties("Activity_DateEnd").FindControl(), Nothing, GetCaptionByKey("ValidationRule_Activity_DateStartDateEnd"))
            End If
        End If
    End Sub

    Protected Overrides Sub OnPropertyValidate(sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
        Select Case sender.Name
            Case "Activity_DateEnd"
                ' Exit Sub skips the base validation too, while Exit Select for an invisible item
                ' still runs it at the end.
                If SuppressSubRequests Then Exit Sub
                If Not Visible Then Exit Select
                If IsDate(NewValue) AndAlso IsDate(Properties("Activity_DateStart").Value) Then
                    If CDate(NewValue) < CDate(Properties("Activity_DateStart").Value) Then
                        ' An end on an earlier day is refused. An end earlier on the same day is
                        ' moved to the start's time of day: start 14:00 and new end 11:00 on the
                        ' same day give an end of 14:00.
                        If CDate(NewValue).Date < CDate(Properties("Activity_DateStart").Value).Date Then
                            Try
                                ' Errors while showing the hint, such as having no control, are
                                ' ignored, so the change is still cancelled.
                                sender.FindControl().BalloonBox(GetCaptionByKey("ValidationRule_Activity_DateStartDateEnd"))
                            Catch
                            End Try
                            cancel = True
                        Else
                            NewValue = CDate(NewValue).Date.AddSeconds(CDate(Properties("Activity_DateStart").Value).TimeOfDay.TotalSeconds)
                        End If
                    End If
                End If

            Case "Activity_Private_Dimension_ID"
                ' Skipped when sub-requests are suppressed, or for an item that has a parent but
                ' no host. Each privacy value below needs certain assignments: the private value
                ' and the second value need an assignee, the third needs a team, and the fourth
                ' needs a project and then an assignee. The last value has no requirement.
                If SuppressSubRequests OrElse Host Is Nothing AndAlso Parent IsNot Nothing Then Exit Sub
                Select Case Portal.GetItemGUIDbyID(CLng(NewValue))
                    Case "0c3e563e-b6ff-4798-9bd3-b8dd5dbd4a35"
                        If CLng(Properties("Activity_AssignedTo_Personnel_ID").Value) = 0 Then
                            Try
                                sender.FindControl().BalloonBox(GetCaptionByKey("ValidationRule_Activity_Private_Dimension_ID"))
                            Catch
                            End Try
                            cancel = True
                        End If
                    Case "6492f59f-df66-4803-a729-0fee7670f5ad"
                        If CLng(Properties("Activity_AssignedTo_Personnel_ID").Value) = 0 Then
                            Try
                                sender.FindControl().BalloonBox(GetCaptionByKey("ValidationRule_Activity_AssignedTo_Personnel_ID"))
                            Catch
                            End Try
                            cancel = True
                        End If
                    Case "b3cf8c07-e489-4360-9b06-ee46f3b1c7f0"
                        If CLng(Properties("Activity_AssignedTo_Team_ID").Value) = 0 Then
                            Try
                                sender.FindControl().BalloonBox(GetCaptionByKey("ValidationRule_Activity_AssignedTo_Team_ID"))
                            Catch
                            End Try
                            cancel = True
                        End If
                    Case "faaac25d-3c33-4979-96c5-6f501a0b9697"
                        If CLng(Properties("Activity_Project_ID").Value) = 0 Then
                            Try
                                sender.FindControl().BalloonBox(GetCaptionByKey("ValidationRule_Activity_Project_ID"))
                            Catch
                            End Try
                            cancel = True
                        ElseIf CLng(Properties("Activity_AssignedTo_Personnel_ID").Value) = 0 Then
                            Try
                                sender.FindControl().BalloonBox(GetCaptionByKey("ValidationRule_Activity_Private_Dimension_ID"))
                            Catch
                            End Try
                            cancel = True
                        End If
                    Case "290bb7cf-ab64-49b4-b6d4-3de7465144aa"
                End Select

            Case "Activity_AssignedTo_Personnel_ID"
                If SuppressSubRequests Then Exit Sub
                ' Any nonzero new assignee passes. Clearing the assignee is refused while the
                ' privacy value is one of those that need an assignee.
                If CLng(NewValue) Then Exit Select
                Select Case Portal.GetItemGUIDbyID(CLng(Properties("Activity_Private_Dimension_ID").Value))
                    Case "0c3e563e-b6ff-4798-9bd3-b8dd5dbd4a35", "6492f59f-df66-4803-a729-0fee7670f5ad", "faaac25d-3c33-4979-96c5-6f501a0b9697"
                        Try
                            sender.FindControl().BalloonBox(GetCaptionByKey("ValidationRule_Activity_AssignedTo_Personnel_ID"))
                        Catch
                        End Try
                        cancel = True
                End Select

            Case "Activity_AssignedTo_Team_ID"
                If SuppressSubRequests Then Exit Sub
                ' Clearing the team is refused while the privacy value is the one that needs a
                ' team.
                If CLng(NewValue) Then Exit Select
                Select Case Portal.GetItemGUIDbyID(CLng(Properties("Activity_Private_Dimension_ID").Value))
                    Case "b3cf8c07-e489-4360-9b06-ee46f3b1c7f0"
                        Try
                            sender.FindControl().BalloonBox(GetCaptionByKey("ValidationRule_Activity_AssignedTo_Team_ID"))
                        Catch
                        End Try
                        cancel = True
                End Select

            Case "Activity_Project_ID"
                If SuppressSubRequests Then Exit Sub
                ' Only clearing the project while the privacy value needs a project is refused;
                ' every other case passes.
                If Not CLng(NewValue) = 0 OrElse
                    Portal.GetItemGUIDbyID(CLng(Properties("Activity_Private_Dimension_ID").Value)) <> "faaac25d-3c33-4979-96c5-6f501a0b9697" Then Exit Select
                Try
                    sender.FindControl().BalloonBox(GetCaptionByKey("ValidationRule_Activity_Project_ID"))
                Catch
                End Try
                cancel = True
        End Select
        ' The base validation runs only when no rule above cancelled the change.
        If Not cancel Then MyBase.OnPropertyValidate(sender, NewValue, cancel)
    End Sub

    Protected Overrides Sub OnSyncUIState(reason As BusinessProperty)
        MyBase.OnSyncUIState(reason)
        ' Runs when no reason is given or the reason is the start or reminder date, because only
        ' those can switch the reminder mode.
        If reason IsNot Nothing AndAlso reason.Name <> "Activity_DateStart" AndAlso reason.Name <> "Activity_DateReminder" Then Exit Sub
        Try
            Dim hasChanged As Boolean = False
            If Host.Control("InputReminderDateDuration") IsNot Nothing Then
                ' The children are refreshed only when the visibility of the duration control
                ' actually changes.
                If Not Host.Control("InputReminderDateDuration").Visible = ReminderAsDuration Then hasChanged = True
                Host.Control("InputReminderDateDuration").Visible = ReminderAsDuration
            End If
            If Host.Control("InputReminderDateDay") IsNot Nothing Then Host.Control("InputReminderDateDay").Visible = Not ReminderAsDuration
            If Host.Control("InputReminderDateTime") IsNot Nothing Then Host.Control("InputReminderDateTime").Visible = Not ReminderAsDuration
            If hasChanged Then Host.RefreshChildren()
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub OnCopy(FromItem As BusinessItem)
        ' Copying an activity for someone else records the copying user as the delegator.
        If CLng(Properties("Activity_AssignedTo_Personnel_ID").Value) <> Portal.User.ID Then Properties("Activity_AssignedFrom_Personnel_ID").Value = Portal.User.ID
        ' The copy loses its parent, item, campaign and recurrence links and its participant flag,
        ' so it stands alone rather than joining the source activity's links.
        Properties("Activity_Activity_ID").ManagedValue = Nothing
        Properties("Activity_Item_ID").ManagedValue = Nothing
        Properties("Activity_Campaign_Activity_ID").ManagedValue = Nothing
        Properties("Activity_CreatedAsParticipant").ManagedValue = False
        Properties("Activity_Recurrence_ID").ManagedValue = Nothing
        MyBase.OnCopy(FromItem)
    End Sub

    ''' <summary>
    ''' Joins the cached medium texts of the default item, the account, the account contact and the
    ''' personnel contact with ", ". IDs of zero, uncached IDs, or IDs equal to the default item are
    ''' skipped. Example: default 10 cached as "X", account 10 and contact 11 cached as "Y" give "X,
    ''' Y". If the default item is not cached, firstItem stays 0 and there is no dedupe.
    ''' </summary>
    Public Shared Function GetInfo(portal As BW2Browser.Portal, tb As Table, Optional defaultItemID As Int64 = 0) As String
        Dim info As String = ""
        Dim sid As Int64
        Dim firstItem As Int64 = 0

        If defaultItemID Then
            sid = defaultItemID
            If portal.Cache.IsCached(sid) Then
                info &= ", " & portal.Cache.GetItemTextMedium(sid)
                firstItem = sid
            End If
        End If
        sid = tb.GetValue("Activity_Account_ID")
        If sid AndAlso sid <> firstItem AndAlso portal.Cache.IsCached(sid) Then info &= ", " & portal.Cache.GetItemTextMedium(sid)
        sid = tb.GetValue("Activity_AccountContact_ID")
        If sid AndAlso sid <> firstItem AndAlso portal.Cache.IsCached(sid) Then info &= ", " & portal.Cache.GetItemTextMedium(sid)
        sid = tb.GetValue("Activity_PersonnelContact_ID")
        If sid AndAlso sid <> firstItem AndAlso portal.Cache.IsCached(sid) Then info &= ", " & portal.Cache.GetItemTextMedium(sid)
        ' Removes the leading ", " that every text appended above carries.
        If info.StartsWith(", ") Then info = info.Substring(2)
        Return info
    End Function

    Public Shared Sub OnAddActionsMenu(sharedactions As SharedActions, ItemID As Long, boi As BW2Browser.Infos.BusinessObjectInfo)
        ' For an item that offers a restore entry, every other action is removed and nothing else
        ' is added.
        If sharedactions.MenuItem.FindMenuItem("RestoreFromRecycleBin") IsNot Nothing Then
            Dim restoremenu As BW2Browser.Tools.MenuItem = sharedactions.MenuItem.FindMenuItem("RestoreFromRecycleBin")
            For Each menu In sharedactions.MenuItem.GetChildren
                If menu IsNot restoremenu Then menu.Remove()
            Next
            Exit Sub
        End If

        'Add Submenu for PropertyChangeAction-Delegate 
        If sharedactions.MenuItem.KeyExists("propertychange") Then
            Dim propertychange As BW2Browser.Tools.MenuItem = sharedactions.MenuItem.Item("propertychange")
            Dim activityFrom As Int64 = sharedactions.GetValueFromSource(ItemID, "Activity_AssignedFrom_Personnel_ID")
            Dim propertychangeinfosExcluded() As PropertyChangeActionInfo

            ' The team and assignee change actions are offered only when the activity is not
            ' delegated, or was delegated by the current user; this matches SetReadOnly, which
            ' locks the assignee for others.
            If activityFrom = 0 OrElse activityFrom = boi.Portal.User.ID Then
                propertychangeinfosExcluded = {
                    New PropertyChangeActionInfo("Activity_Account_ID"),
                    New PropertyChangeActionInfo("Activity_AccountContact_ID", , True),
                    New PropertyChangeActionInfo("Activity_Project_ID"),
                    New PropertyChangeActionInfo("Activity_ProjectTask_ID"),
                    New PropertyChangeActionInfo("Activity_AssignedTo_Team_ID"),
                    New PropertyChangeActionInfo("Activity_AssignedTo_Personnel_ID"),
                    New PropertyChangeActionInfo(),
                    New PropertyChangeActionInfo("Activity_Priority_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadActiveDimension),
                    New PropertyChangeActionInfo("Activity_Flag_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadActiveDimension)
                }
            Else
                propertychangeinfosExcluded = {
                    New PropertyChangeActionInfo("Activity_Account_ID"),
                    New PropertyChangeActionInfo("Activity_AccountContact_ID", , True),
                    New PropertyChangeActionInfo("Activity_Project_ID"),
                    New PropertyChangeActionInfo("Activity_ProjectTask_ID"),
                    New PropertyChangeActionInfo(),
                    New PropertyChangeActionInfo("Activity_Priority_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadActiveDimension),
                    New PropertyChangeActionInfo("Activity_Flag_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.LoadActiveDimension)
                }
            End If
            sharedactions.AddPropertyChangeActions(propertychange, ItemID, boi, propertychangeinfosExcluded)
        End If

        'Add Submenu for privacy actions
        If sharedactions.MenuItem.KeyExists("setprivacy") Then
            ' These act as presence flags: 0 means the project-shared or team-shared privacy value
            ' must not be offered. With several items, a flag starts at 1 and drops to 0 as soon
            ' as one item lacks a project or a team. With a single item, the flags hold the real
            ' IDs. Without a usable ID both stay 0, so both values are forbidden.
            Dim forbiddenProjectId As Int64 = 0
            Dim forbiddenTeamId As Int64 = 0
            If sharedactions.IsMultiselect Then
                forbiddenProjectId = 1
                forbiddenTeamId = 1
                For i As Int32 = 0 To sharedactions.IDs.Length - 1
                    'Private Property Values can't be set to shared in project if project is empty
                    If forbiddenProjectId = 1 AndAlso (Not sharedactions.ExistsInSource(sharedactions.IDs(i), "Activity_Project_ID") OrElse CLng(sharedactions.GetValueFromSource(sharedactions.IDs(i), "Activity_Project_ID")) = 0) Then forbiddenProjectId = 0
                    'Private Property Values can't be set to shared with team if team is empty
                    If forbiddenTeamId = 1 AndAlso (Not sharedactions.ExistsInSource(sharedactions.IDs(i), "Activity_AssignedTo_Team_ID") OrElse CLng(sharedactions.GetValueFromSource(sharedactions.IDs(i), "Activity_AssignedTo_Team_ID")) = 0) Then forbiddenTeamId = 0
                Next
            ElseIf sharedactions.IDs IsNot Nothing AndAlso sharedactions.IDs.Length AndAlso sharedactions.IDs(0) <> 0 Then
                If sharedactions.ExistsInSource(ItemID, "Activity_Project_ID") Then forbiddenProjectId = sharedactions.GetValueFromSource(ItemID, "Activity_Project_ID")
                If sharedactions.ExistsInSource(ItemID, "Activity_AssignedTo_Team_ID") Then forbiddenTeamId = sharedactions.GetValueFromSource(ItemID, "Activity_AssignedTo_Team_ID")
            End If
            Dim forbiddenValues() As Int64 = Nothing
            Dim currentPrivacyState As BW2Browser.Tools.MenuItem = sharedactions.MenuItem.Item("setprivacy")
            ' The forbidden values are the privacy items whose validation rules in
            ' OnPropertyValidate would fail for lack of a project or a team.
            If forbiddenProjectId = 0 AndAlso forbiddenTeamId = 0 Then
                forbiddenValues = {boi.Portal.GetItemIDbyGUID("faaac25d-3c33-4979-96c5-6f501a0b9697"), boi.Portal.GetItemIDbyGUID("b3cf8c07-e489-4360-9b06-ee46f3b1c7f0")}
            ElseIf forbiddenProjectId = 0 Then
                forbiddenValues = {boi.Portal.GetItemIDbyGUID("faaac25d-3c33-4979-96c5-6f501a0b9697")}
            ElseIf forbiddenTeamId = 0 Then
                forbiddenValues = {boi.Portal.GetItemIDbyGUID("b3cf8c07-e489-4360-9b06-ee46f3b1c7f0")}
            End If
            Dim boi_Activities As BW2Browser.Infos.BusinessObjectInfo = boi.Portal.ConfigurationInfo.BusinessObjectInfos("5197d365-75b9-4d73-bae6-f6da5dfcd6c5")
            sharedactions.AddPropertyExpandedActions(currentPrivacyState, boi_Activities, boi.PropertyInfos("Activity_Private_Dimension_ID"), PropertyChangeActionInfo.ExpansionMode.LoadFromCache, Nothing, forbiddenValues)
        End If
    End Sub

    Protected Overrides Sub OnSaveInternal(dbs As DBScript, propertyResolver As Hashtable)
        ' Pictures are written again only when the property exists, the remarks changed, the
        ' pictures were loaded or set, and loading did not fail.
        If Properties.Exists("Activity_EmbeddedPictures_Document_ID") AndAlso Properties("Activity_Remarks").HasChanged AndAlso m_Pictures IsNot Nothing AndAlso Not m_PicturesLoadFailed Then

            'Delete last hidden attachment
            Dim picAttachmentID As Int64 = Properties("Activity_EmbeddedPictures_Document_ID").Value
            ' Any previous attachment is deleted unchecked; a new one is created only when
            ' pictures remain.
            If picAttachmentID Then
                Dim imagelibguid As Int64 = Portal.GetItemIDbyGUID("d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8")
                dbs.AddDeleteItemUnchecked(picAttachmentID, imagelibguid)
            End If

            'Save
            Dim valueProperty As String = "NULL"
            Dim contentBoId As String = Nothing
            If m_Pictures.Count > 0 Then
                contentBoId = SavePictureAttachment(dbs, m_Pictures)
                valueProperty = ResolveID.GetResolverString(dbs, contentBoId)
            End If
            ' A new item has ID 0, so its row is addressed through the resolver string for its
            ' GUID, which becomes valid once the script runs.
            If ID Then
                dbs.AddSQL("UPDATE terpActivities SET Activity_EmbeddedPictures_Document_ID = " & valueProperty & " WHERE Activity_ID = " & ID)
            Else
                dbs.AddSQL("UPDATE terpActivities SET Activity_EmbeddedPictures_Document_ID = " & valueProperty & " WHERE Activity_ID = " & ResolveID.GetResolverString(dbs, GUID))
            End If
            ' The resolver lets the in-memory property take the new document's ID, or Nothing,
            ' after the script has executed.
            If contentBoId IsNot Nothing Then
                propertyResolver("Activity_EmbeddedPictures_Document_ID") = New ResolveID(New ItemUniqueId(contentBoId))
            Else
                propertyResolver("Activity_EmbeddedPictures_Document_ID") = New ResolveConstant(Nothing)
            End If

        End If

        ' The base save runs after the picture statements have been queued into the same script.
        MyBase.OnSaveInternal(dbs, propertyResolver)
    End Sub

#Region "Functions"

    ''' <summary>
    ''' Without registry this sets the Activity_Private_Dimension_ID in order to avoid any default value
    ''' </summary>
    Protected Overridable Sub SetDefaultSecurity()
    End Sub

    ''' <summary>
    ''' Applies the registry value when one is given, logging any failure, and uses the fallback
    ''' whenever the result is still 0. Example: with no registry setting and a fallback of 7, the
    ''' privacy value becomes 7.
    ''' </summary>
    Protected Sub SetDefaultSecurity(registrySetting As Nortavex.Business.Constants.RegistryInfoItem, fallbackPrivateDimensionId As Int64)
        Dim p As BusinessProperty = Properties("Activity_Private_Dimension_ID")
        If registrySetting IsNot Nothing Then
            Try
                p.ManagedValue = registrySetting.ValueId
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End If
        If p.ValueAsInt64 = 0 Then p.ManagedValue = fallbackPrivateDimensionId
    End Sub

    Protected Overridable Sub SetRequiredProperties()
        ' The assignee is required exactly when no team is set.
        Properties("Activity_AssignedTo_Personnel_ID").RequiresValue = Properties("Activity_AssignedTo_Team_ID").IsEmpty
    End Sub

    Public Overridable Function IsPrivate() As Boolean
        ' The item counts as private when its privacy ID equals the ID resolved from this GUID.
        Return CLng(Properties("Activity_Private_Dimension_ID").Value) = Portal.GetItemIDbyGUID("0c3e563e-b6ff-4798-9bd3-b8dd5dbd4a35")
    End Function

    Public Overridable Function IsStatusActive() As Boolean
    End Function

    Public Overridable Function GetStatusCompletedGUID() As String
    End Function

#Region "Durations"

    ''' <summary>
    ''' Selects the span's minutes in the duration list, adding an entry labelled by FormatTimeSpan
    ''' when none matches, so a span such as 95 minutes can be shown. CInt rounds the minutes, so
    ''' seconds are rounded away.
    ''' </summary>
    Protected Sub SetDuration(t As TimeSpan)
        Dim durations As ListItems = Properties("Runtime_Duration").ListItems
        For i As Int32 = 0 To durations.Count - 1
            If CInt(durations.Item(i).Key) = CInt(t.TotalMinutes) Then
                Properties("Runtime_Duration").Value = CInt(t.TotalMinutes)
                Exit Sub
            End If
        Next
        durations.Add(CInt(t.TotalMinutes), DateTimeFunctions.FormatTimeSpan(Me, t))
        Properties("Runtime_Duration").Value = CInt(t.TotalMinutes)
    End Sub

    Private Sub SetDuration()
        Dim durations As ListItems = Properties("Runtime_Duration").ListItems
        If IsDate(Properties("Activity_DateEnd").Value) AndAlso IsDate(Properties("Activity_DateStart").Value) Then
            Dim t As TimeSpan = CType(Properties("Activity_DateEnd").Value, Date).Subtract(CType(Properties("Activity_DateStart").Value, Date))
            SetDuration(t)
        Else
            ' With either date missing, the duration shows 0.
            Properties("Runtime_Duration").Value = 0
        End If
    End Sub

    ''' <summary>
    ''' The offset is start minus reminder. A reminder after the start gives a negative key labelled
    ''' with the ReminderDurationLater caption, whose [{Duration}] placeholder receives the positive
    ''' span: start 09:00 and reminder 09:30 give -30, labelled with 30 minutes. Other offsets are
    ''' matched or added like durations, and missing dates give 0.
    ''' </summary>
    Private Sub SetReminderDuration()
        If Not ReminderAsDuration Then Exit Sub
        Dim durations As ListItems = Properties("Runtime_ReminderDuration").ListItems
        If IsDate(Properties("Activity_DateStart").Value) AndAlso IsDate(Properties("Activity_DateReminder").Value) Then
            Dim t As TimeSpan = CType(Properties("Activity_DateStart").Value, Date).Subtract(CType(Properties("Activity_DateReminder").Value, Date))
            If CInt(t.TotalMinutes) < 0 Then
                If ReminderAsDuration Then
                    If Not durations.KeyExists(CInt(t.TotalMinutes)) Then
                        Dim reminderDurationLater As String = GetCaptionByKey("ReminderDurationLater")
                        reminderDurationLater = Replace(reminderDurationLater, "[{Duration}]", DateTimeFunctions.FormatTimeSpan(Me, t.Negate), 1, -1, vbTextCompare)
                        durations.Add(CInt(t.TotalMinutes), reminderDurationLater)
                    End If
                    Properties("Runtime_ReminderDuration").Value = CInt(t.TotalMinutes)
                End If
            Else
                For i As Int32 = 0 To durations.Count - 1
                    If CInt(durations.Item(i).Key) = CInt(t.TotalMinutes) Then
                        Properties("Runtime_ReminderDuration").Value = CInt(t.TotalMinutes)
                        Exit Sub
                    End If
                Next
                durations.Add(CInt(t.TotalMinutes), DateTimeFunctions.FormatTimeSpan(Me, t))
                Properties("Runtime_ReminderDuration").Value = CInt(t.TotalMinutes)
            End If
        Else
            Properties("Runtime_ReminderDuration").Value = 0
        End If
    End Sub

#End Region

    Private Sub CheckReminderDuration()
        Dim reminderDate As DateTime = Properties("Activity_DateReminder").Value
        Dim startDate As DateTime = Properties("Activity_DateStart").Value
        Dim currentDate As DateTime = DateTime.Now()
        ' Empty dates read as Ticks 0. Relative mode is chosen when the start lies in the future
        ' or there is no reminder. The assignment below only switches the mode off, when the start
        ' is past and a reminder is set, or on, when the reminder is empty; a future start with a
        ' reminder set keeps the current mode.
        Dim asDuration As Boolean = (startDate.Ticks > currentDate.Ticks) OrElse (reminderDate.Ticks = 0)
        If Not asDuration OrElse reminderDate.Ticks = 0 Then ReminderAsDuration = asDuration 'for empty item startdate > now give the relative Option a head start
        ' The UI is synchronised only when a host exists.
        If Host IsNot Nothing Then SyncUIState(Properties("Activity_DateReminder"))
    End Sub

    Public Overridable Sub SetReminder(dateTime As Date?)
        If dateTime IsNot Nothing Then
            ' A Nothing argument clears the reminder, which is how DismissReminder uses this
            ' method.
            Properties("Activity_DateReminder").Value = CDate(dateTime)
        Else
            Properties("Activity_DateReminder").Value = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Assumes that Activity_DateStart has a value
    ''' </summary>
    Public Overridable Sub SetReminderBeforeStart(minutes As Int32)
        ' Subtracts both the requested minutes and the pre-processing minutes: start 10:00, 15
        ' minutes and 30 pre-processing minutes give 09:15. With no start date nothing changes.
        If Not Properties("Activity_DateStart").IsEmpty Then
            Dim dt As DateTime = Properties("Activity_DateStart").ValueAsDateTime
            Properties("Activity_DateReminder").Value = dt.AddMinutes(-minutes - Properties("Activity_PreProcessingMinutes").ValueAsInt32)
        End If
    End Sub

    Public Overridable Sub DismissReminder()
        SetReminder(Nothing)
    End Sub

    Public Overridable Sub Snooze(minutes As Int32)
        ' The snooze time counts from now, not from the start date.
        SetReminder(Date.Now.AddMinutes(minutes))
    End Sub

    <CallableAction(CallableActionMode.None)>
    Public Sub MarkComplete()
        ' The status takes whatever GetStatusCompletedGUID returns, the reminder is cleared, and
        ' the item is marked as read.
        Properties("Activity_Status_Dimension_ID").Value = GetStatusCompletedGUID()
        Properties("Activity_DateReminder").Value = Nothing
        ItemRead = True
    End Sub

    ''' <summary>
    ''' Restores activity when recycled
    ''' </summary>
    ''' <remarks></remarks>
    <CallableAction(CallableActionMode.None)>
    Public Overridable Sub RestoreFromRecycleBin()
        ' Clears the recycle flags and parses the snapshot written by DeleteToRecycleBin. Pairs
        ' that are malformed or name unknown properties are skipped, and "0" restores Nothing.
        ' Cached IDs are set directly. Uncached IDs are checked in one query and restored only if
        ' the item still exists, otherwise set to Nothing. Example: "Activity_Account_ID=42" with
        ' 42 uncached queries IN (42).
        Silent = True
        Properties("Activity_RecycleBin").Value = False
        Properties("Activity_DateRecycleBin").Value = Nothing
        Properties("Activity_RecycleBin_User_ID").Value = Nothing
        Dim propvals As String = Properties("Activity_RecycleProperties").Value
        If propvals <> "" Then
            Dim recyclevalues As New System.Collections.Hashtable
            Dim relations As String = ""
            For Each s In Split(propvals, ";")
                Dim sa As String() = Split(s, "=")
                If sa.Length <> 2 OrElse Not Properties.Exists(sa(0)) Then Continue For
                If sa(1) = "0" Then
                    Properties(sa(0)).Value = Nothing
                Else
                    If Portal.Cache.CacheExists(CLng(sa(1))) Then
                        Properties(sa(0)).Value = sa(1)
                    Else
                        If relations <> "" Then relations = relations & ","
                        relations = relations & CLng(sa(1))
                        recyclevalues(sa(0)) = sa(1)
                    End If
                End If
            Next
            If recyclevalues.Count Then
                Dim tb As Table = GetTable("SELECT Item_ID FROM tbw2Items WHERE Item_ID IN (" & relations & ")")
                For Each d As DictionaryEntry In recyclevalues
                    If tb.GetRowIndex(CLng(d.Value)) >= 0 Then
                        Properties(CStr(d.Key)).Value = CLng(d.Value)
                    Else
                        Properties(CStr(d.Key)).Value = Nothing
                    End If
                Next
            End If
            ' The snapshot is cleared so that a later recycle writes a fresh one.
            Properties("Activity_RecycleProperties").Value = Nothing
        End If
        ' The recurrence link is never restored, because the snapshot values are not used for it.
        Properties("Activity_Recurrence_ID").Value = Nothing
    End Sub

    <CallableAction(CallableActionMode.None)>
    Public Sub ShowCreateQuoteFromActivityWizard()
        ' The wizard is prefilled with the activity's account. After OK, the chosen sales document
        ' is converted into a quote, the activity is saved and closed, and the new document is
        ' opened.
        Dim createQuoteFromActivityWizard = DirectCast(CreateItem(Nortavex.Business.Constants.Sales.Objects.CreateQuoteFromActivityWizard.Guid, False), CreateQuoteFromActivityWizard)
        createQuoteFromActivityWizard.Properties("Runtime_Account_ID").Value = Properties("Activity_Account_ID").ValueAsInt64

        If createQuoteFromActivityWizard.ShowDialog() = BusinessItem.BW2DialogResult.OK Then
            Try
                Dim quoteId As Int64 = createQuoteFromActivityWizard.SalesDocumentId
                Dim conversion = New SalesDocumentCopyConversion(Application, Portal, BusinessObject.GUID, Nortavex.Business.Constants.Sales.Objects.Quote.Guid, createQuoteFromActivityWizard.AccountId, createQuoteFromActivityWizard.ProjectId, createQuoteFromActivityWizard.RecalculatePrices)
                Dim newDocGuids As String = conversion.ConvertDocuments(New Int64() {quoteId}, Nothing, Nothing)
                SaveAndClose()
                BW2Browser.Portal.CurrentInstance.OpenItem(newDocGuids).Show()
            Catch ex As BW2Global.PelriVexException
                ' For this exception type, the Mark is shown when it has a translation; otherwise
                ' the exception message is shown.
                If ex.Mark IsNot Nothing AndAlso Not String.IsNullOrEmpty(ex.Mark) AndAlso Portal.Translation.ContainsTranslation(ex.Mark) Then
                    MsgBox(ex.Mark)
                Else
                    MsgBox(ex.Message)
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

    <CallableAction(CallableActionMode.SharedAction)>
    Public Shared Sub GenerateActivities(aci As ActionCallerInfo)
        ' The wizard opens only when related items were passed in; it receives them as its source
        ' documents.
        If aci.RelatedItemIDRange.Length > 0 Then
            Dim wizard As GenerateActivityWizard = CType(BW2Browser.Portal.CurrentInstance.CreateItem(Nortavex.Business.Constants.Activities.Objects.GenerateActivitiesWizard.Guid, False), GenerateActivityWizard)
            wizard.RelatedGroupId = Nortavex.Business.Constants.Activities.Groups.Activities.Id
            wizard.SourceDocumentIds = aci.RelatedItemIDRange
            wizard.Show()
        End If
    End Sub

    Protected Sub OnPropertyNeedsData(propertyName As String)
        ' Raises the rich-content event so listeners can supply data for the named property.
        RaiseEvent PropertyNeedsData(Me, New RichContentEventArgs(propertyName))
    End Sub

    Public Function GetEmbeddedImages(propertyName As String) As System.Collections.Generic.Dictionary(Of String, Byte()) Implements IRichContentItem.GetEmbeddedImages

        ' Reading Pictures triggers the lazy load, and the returned copy keeps caller changes out
        ' of m_Pictures until SetEmbeddedImages is called.
        Return New Dictionary(Of String, Byte())(Pictures)

    End Function
    Public Event PropertyNeedsData(sender As Object, e As RichContentEventArgs) Implements IRichContentItem.PropertyNeedsData
    Public Sub SetEmbeddedImages(propertyName As String, images As System.Collections.Generic.Dictionary(Of String, Byte())) Implements IRichContentItem.SetEmbeddedImages
        ' The property name is ignored and the reference is stored as given. OnSaveInternal
        ' persists it only if the remarks changed.
        m_Pictures = images
    End Sub

    Public Function RequiresInlineImages(propertyName As String) As Boolean Implements IRichContentItem.RequiresInlineImages
        Return False
    End Function

    Public Function InlineCssStyles(propertyName As String) As Boolean Implements IRichContentItem.InlineCssStyles
        Return False
    End Function

    <CallableAction(CallableActionMode.SharedAction)>
    Public Shared Sub AssignActivityToSupportCase(aci As ActionCallerInfo)
        Dim currentPortal As BW2Browser.Portal = aci.GetCallingBusinessItem().Portal
        ' Runs only in interactive sessions, because it needs a browse dialog.
        If currentPortal.Application.Interactive = False Then Exit Sub
        Dim singleItem As ActivityBase = Nothing
        ' When called from an open activity with exactly one related item, that instance is edited
        ' directly.
        If TypeOf (aci.CallingObject) Is ActivityBase AndAlso aci.RelatedItemIDRange.Length = 1 Then singleItem = CType(aci.CallingObject, ActivityBase)
        Dim supportCaseID As Int64
        Dim pressedButton As MessageBoxButton
        supportCaseID = If(singleItem, aci.GetCallingBusinessItem()).Browse(Nortavex.Business.Constants.CustomerServices.Groups.ServiceOrder.Guid, 0, "", "", pressedButton)
        If pressedButton = MessageBoxButton.Cancel OrElse pressedButton = MessageBoxButton.Cancel Then Exit Sub

        If singleItem IsNot Nothing Then
            singleItem.Properties("Activity_Item_ID").Value = supportCaseID
            ' The single item is saved only when its host shows a tree grid keyed on Case_ID,
            ' which is then refreshed; otherwise the change stays unsaved in the open item.
            Dim treeGridView As BW2Browser.Controls.TreeGrid = singleItem.Host?.GetControls().OfType(Of BW2Browser.Controls.TreeGrid)().FirstOrDefault(Function(x) String.Equals(x.IDColumn, "Case_ID", StringComparison.InvariantCultureIgnoreCase))
            If treeGridView IsNot Nothing Then
                singleItem.Save()
                treeGridView.InvalidateData()
            End If
        Else
            For Each itemId As ItemUniqueId In aci.RelatedItemUniqueIdRange
                ' Each related item is opened, linked to the case and saved; the Finally block
                ' closes it if saving throws.
                Dim item As ActivityBase = currentPortal.OpenTypedItem(Of ActivityBase)(itemId, BusinessItem.OpenStyle.Normal)
                Try
                    item.Properties("Activity_Item_ID").Value = supportCaseID
                    item.SaveAndClose()
                Finally
                    BusinessItem.CloseItemIfOpen(item)
                End Try
            Next
        End If
    End Sub

    Public Overrides Function IsDeletedToRecycleBin() As Boolean
        ' Reads the current value, so it changes as soon as RestoreFromRecycleBin clears the flag.
        Return Properties("Activity_RecycleBin").ValueAsBoolean
    End Function

    Public Overrides Function WasDeletedToRecycleBin() As Boolean
        ' Reads the value as loaded, so an item still counts as recycled until the restore has
        ' been saved.
        Return CBool(Me.Properties("Activity_RecycleBin").OriginalValue)
    End Function

#End Region

End Class

End Namespace
