' Keeps item texts in line with vocabulary entries. After a vocabulary item is saved,
' OnSaveInternal calls UpdateEntry, which walks the members of a configured business object group
' and skips any member whose registry flag is off. The GUID of the saved item's business object
' decides the path: one vocabulary type updates caption tables and the other updates description
' tables. The inner methods only append statements and write mutations to the DBScript they are
' given, so nothing reaches the database until that script is executed. The IsActivated overloads
' read the same four registry booleans, either any of them or the one for a given type.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database

Namespace Catalogs
	Public Class Vocabulary
		Inherits BusinessSuiteBase
        ''' <summary>
        ''' Calls the base save first, then queues the reference updates into the same script so
        ''' they run in the same batch as the save. ID is this item's ID, and BusinessObject.ID is
        ''' its type, which UpdateEntry resolves to a GUID to choose between captions and
        ''' descriptions.
        ''' </summary>
        Protected Overrides Sub OnSaveInternal(dbs As DBScript, propertyResolver As Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)
            UpdateEntry(dbs, ID, BusinessObject.ID)
        End Sub

        ''' <summary>
        ''' Returns True as soon as any of the four flags is set, checked in order. It reads the
        ''' same four keys the per-GUID overload maps to, so a False here means no group member can
        ''' pass its own check.
        ''' </summary>
        Friend Shared Function IsActivated(ByVal Portal As Portal) As Boolean
            If Portal.RegistryEntryBoolean("fdc74a10-53f0-4f9c-9efc-202c9df84442") = True Then
                Return True
            End If
            If Portal.RegistryEntryBoolean("e1ac2cf7-a89c-41a3-a6ec-5528cd11f0e3") = True Then
                Return True
            End If
            If Portal.RegistryEntryBoolean("5f1b2bf4-8e33-48dd-9267-d3c618838907") = True Then
                Return True
            End If
            Return Portal.RegistryEntryBoolean("bffd1574-9c3c-457f-aa34-69c2297a1009")
        End Function

        Public Shared Function IsActivated(ByVal ForBItem As BusinessItem) As Boolean
            ' Resolves the item to its business object GUID and uses the per-type flag.
            Return IsActivated(ForBItem.Portal, ForBItem.BusinessObject.GUID)
        End Function

        ''' <summary>
        ''' Three known business object GUIDs each map to their own registry flag. Any other GUID,
        ''' including an empty one, falls back to the fourth flag.
        ''' </summary>
        Friend Shared Function IsActivated(ByVal Portal As Portal, ByVal ForBItemGUID As String) As Boolean
            Select Case ForBItemGUID
                Case "e40702f6-b281-4f91-8d03-0a8442b61b6f"
                    Return Portal.RegistryEntryBoolean("fdc74a10-53f0-4f9c-9efc-202c9df84442")
                Case "d3832fee-f005-48ff-9230-36a48c6af5d9"
                    Return Portal.RegistryEntryBoolean("e1ac2cf7-a89c-41a3-a6ec-5528cd11f0e3")
                Case "a7afc62b-fb05-4091-bbcc-63167e72f73b"
                    Return Portal.RegistryEntryBoolean("5f1b2bf4-8e33-48dd-9267-d3c618838907")
                Case Else
                    Return Portal.RegistryEntryBoolean("bffd1574-9c3c-457f-aa34-69c2297a1009")
            End Select
        End Function

        ''' <summary>
        ''' Zero, or any GUID other than the two vocabulary types, reaches End Function without a
        ''' Return and so yields the default False. The GUID is looked up twice when the first
        ''' comparison fails.
        ''' </summary>
        Public Shared Function IsVocabularyItem(ByVal Portal As Portal, ByVal ItemBOID As Long) As Boolean
            If ItemBOID <> 0 Then
                If Portal.GetItemGUIDbyID(ItemBOID) = "d3ff8197-f058-43e9-81f9-4a95ebf26198" OrElse Portal.GetItemGUIDbyID(ItemBOID) = "bdf1987e-c861-48a0-9681-01c5427dd8df" Then
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Tests whether the item's GUID occurs as text inside the comma-separated member list,
        ''' ignoring case. A zero ID falls through and returns the default False.
        ''' </summary>
        Public Shared Function IsVocabularyRelatedItem(ByVal Portal As Portal, ByVal ItemBOID As Long) As Boolean
            If ItemBOID <> 0 Then
                Return InStr(Portal.ConfigurationInfo.BusinessObjectGroupInfos("cfd60cbc-5ac3-47c3-a918-918dd6df6079").MembersGUID, Portal.GetItemGUIDbyID(ItemBOID), CompareMethod.Text) > 0
            End If
        End Function

#Region "Referenced Vocacbulars"
        Private Shared Sub UpdateCaptionEntryInner(ByVal DBS As DBScript, ByVal BOGUID As String, ByVal VocabularyID As Long, ByVal TableName As String)
            Dim tii As Infos.DatabaseTableInfo = DBS.Portal.ConfigurationInfo.GetTableInfo(TableName)
            ' For terpCaptions the prefix is "Caption_", as the VocCaps columns show, which gives
            ' Caption_Referenced_Caption_ID. In that case the join is terpCaptions with itself,
            ' and the two aliases keep the vocabulary row apart from the referencing rows.
            Dim ReferencefieldName As String = tii.Prefix & "Referenced_Caption_ID"

            ' The select and the update share this FROM/WHERE text, so they address exactly the
            ' same rows. VocabularyID is a Long, so it is concatenated as a plain number.
            Dim JoinSQL As String = " FROM terpCaptions AS VocCaps"
            JoinSQL += " INNER JOIN " & TableName & " AS ItemCaps ON ItemCaps." + ReferencefieldName + " = VocCaps.Caption_ID "
            JoinSQL += " WHERE VocCaps.Caption_ID = " & VocabularyID
            JoinSQL += " AND ItemCaps." + tii.Prefix & "BOID = @1"
            ' The result set is named VocUse so that the ForEach placeholder below can read the
            ' IDs of the rows it returns.
            DBS.AddSelect("VocUse", "SELECT ItemCaps." + tii.Prefix & "ID, ItemCaps." + tii.Prefix & "BOID " & JoinSQL, DBS.Portal.GetItemIDbyGUID(BOGUID))

            ' UPDATE on an alias with a FROM join copies all five texts from the vocabulary row
            ' into every matching item row.
            Dim SQL As String = "UPDATE ItemCaps SET ItemCaps." + tii.Prefix & "Caption01 = VocCaps.Caption_Caption01,"
            SQL += " ItemCaps." + tii.Prefix & "Caption02 = VocCaps.Caption_Caption02,"
            SQL += " ItemCaps." + tii.Prefix & "Caption03 = VocCaps.Caption_Caption03,"
            SQL += " ItemCaps." + tii.Prefix & "Caption04 = VocCaps.Caption_Caption04,"
            SQL += " ItemCaps." + tii.Prefix & "Caption05 = VocCaps.Caption_Caption05"
            DBS.AddSQL(SQL & JoinSQL, DBS.Portal.GetItemIDbyGUID(BOGUID))

            ' The placeholder expands once per VocUse row and records a write mutation for each
            ' updated item row under the item type.
            DBS.AddWriteMutationsForEach("[{ForEach.ResultSet.VocUse." + tii.Prefix & "ID}]", DBS.Portal.GetItemIDbyGUID(BOGUID))

            ' Also marks the vocabulary item itself as written, under the caption vocabulary type.
            DBS.AddWriteMutation(VocabularyID, DBS.Portal.GetItemIDbyGUID("d3ff8197-f058-43e9-81f9-4a95ebf26198"))
        End Sub

        ''' <summary>
        ''' Mirrors the caption version, using terpDescriptions as the source and the Description01
        ''' to Description05 columns.
        ''' </summary>
        Private Shared Sub UpdateDescriptionEntryInner(ByVal DBS As DBScript, ByVal BOGUID As String, ByVal VocabularyID As Long, ByVal TableName As String)
            Dim tii As Infos.DatabaseTableInfo = DBS.Portal.ConfigurationInfo.GetTableInfo(TableName)
            Dim ReferencefieldName As String = tii.Prefix & "Referenced_Description_ID"

            Dim JoinSQL As String = " FROM terpDescriptions AS VocDesc"
            JoinSQL += " INNER JOIN " & TableName & " AS ItemDesc ON ItemDesc." + ReferencefieldName + " = VocDesc.Description_ID"
            JoinSQL += " WHERE VocDesc.Description_ID = " & VocabularyID
            JoinSQL += " AND ItemDesc." + tii.Prefix & "BOID = @1"
            DBS.AddSelect("VocUse", "SELECT ItemDesc." + tii.Prefix & "ID, ItemDesc." + tii.Prefix & "BOID " & JoinSQL, DBS.Portal.GetItemIDbyGUID(BOGUID))

            Dim SQL As String = "UPDATE ItemDesc SET ItemDesc." + tii.Prefix & "Description01 = VocDesc.Description_Description01,"
            SQL += " ItemDesc." + tii.Prefix & "Description02 = VocDesc.Description_Description02,"
            SQL += " ItemDesc." + tii.Prefix & "Description03 = VocDesc.Description_Description03,"
            SQL += " ItemDesc." + tii.Prefix & "Description04 = VocDesc.Description_Description04,"
            SQL += " ItemDesc." + tii.Prefix & "Description05 = VocDesc.Description_Description05"
            DBS.AddSQL(SQL & JoinSQL, DBS.Portal.GetItemIDbyGUID(BOGUID))

            DBS.AddWriteMutationsForEach("[{ForEach.ResultSet.VocUse." + tii.Prefix & "ID}]", DBS.Portal.GetItemIDbyGUID(BOGUID))

            ' Records the mutation for the vocabulary item under the description vocabulary type.
            DBS.AddWriteMutation(VocabularyID, DBS.Portal.GetItemIDbyGUID("bdf1987e-c861-48a0-9681-01c5427dd8df"))
        End Sub
#End Region

#Region "Referenced Vocabulars"
        ''' <summary>
        ''' Returns at once when the ID is zero or when no flag is activated. Exceptions are logged
        ''' with the script and not rethrown, so statements queued before the failure stay in the
        ''' script and the caller carries on.
        ''' </summary>
        Public Shared Sub UpdateEntry(ByVal DBS As DBScript, ByVal VocabularyID As Long, ByVal VocabularyBOID As Long)
            Try
                If VocabularyID = 0 Then Return

                If IsActivated(DBS.Portal) = False Then Return

                ' Splits the group's member list on commas and looks up each GUID as a business
                ' object.
                Dim ListOfAvailableBOGUID As String() = Split(DBS.Portal.ConfigurationInfo.BusinessObjectGroupInfos("cfd60cbc-5ac3-47c3-a918-918dd6df6079").MembersGUID, ",")
                For iLoop01 = 0 To ListOfAvailableBOGUID.GetUpperBound(0)
                    Dim BOI As Infos.BusinessObjectInfo = DBS.Portal.ConfigurationInfo.BusinessObjectInfos(ListOfAvailableBOGUID(iLoop01))
                    If IsActivated(DBS.Portal, BOI.GUID) = False Then Continue For

                    ' The vocabulary type is re-resolved on every iteration. A VocabularyBOID that
                    ' is neither vocabulary type matches no branch, so nothing is queued for any
                    ' member.
                    If DBS.Portal.GetItemGUIDbyID(VocabularyBOID) = "d3ff8197-f058-43e9-81f9-4a95ebf26198" Then
                        ' The table is updated only when the property exists and has a non-empty
                        ' BrowseGUID; the same test guards the other three tables.
                        If BOI.PropertyInfos.KeyExists("Caption_Referenced_Caption_ID") AndAlso BOI.PropertyInfos("Caption_Referenced_Caption_ID").BrowseGUID <> "" Then
                            UpdateCaptionEntryInner(DBS, BOI.GUID, VocabularyID, "terpCaptions")
                        End If

                        If BOI.PropertyInfos.KeyExists("Caption2_Referenced_Caption_ID") AndAlso BOI.PropertyInfos("Caption2_Referenced_Caption_ID").BrowseGUID <> "" Then
                            UpdateCaptionEntryInner(DBS, BOI.GUID, VocabularyID, "terpCaptions2")
                        End If

                    ElseIf DBS.Portal.GetItemGUIDbyID(VocabularyBOID) = "bdf1987e-c861-48a0-9681-01c5427dd8df" Then
                        If BOI.PropertyInfos.KeyExists("Description_Referenced_Description_ID") AndAlso BOI.PropertyInfos("Description_Referenced_Description_ID").BrowseGUID <> "" Then
                            UpdateDescriptionEntryInner(DBS, BOI.GUID, VocabularyID, "terpDescriptions")
                        End If

                        If BOI.PropertyInfos.KeyExists("Description2_Referenced_Description_ID") AndAlso BOI.PropertyInfos("Description2_Referenced_Description_ID").BrowseGUID <> "" Then
                            UpdateDescriptionEntryInner(DBS, BOI.GUID, VocabularyID, "terpDescriptions2")
                        End If
                    End If
                Next
            Catch ex As Exception
                DBS.Portal.Trace.Log(ex, DBS)
            End Try
        End Sub
#End Region
    End Class
End Namespace
