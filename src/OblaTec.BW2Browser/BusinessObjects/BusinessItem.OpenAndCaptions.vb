Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Instances
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Transactions
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Messaging
Imports System.Threading

Namespace BusinessObjects
    Partial Public Class BusinessItem
        Implements IDisposable, OblaTec.BW2Browser.Forms.IntelliSensePropertyProvider, IProgressBarProvider, IControlDataProvider

        ''' <summary>
        ''' not intended for usage in busines logic. Only to solve special technical cases
        ''' </summary>
        ''' <param name="boi"></param>
        ''' <param name="id"></param>
        ''' <param name="tdata"></param>
        ''' <param name="open_Style"></param>
        ''' <param name="copyTable"></param>
        ''' <param name="UseSecurity"></param>
        ''' <param name="IsLocked"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function OpenItemInternalMulti(boi As BusinessObjectInfo,
                                              id As Long,
                                              tdata As Table,
                                              Optional ByVal open_Style As OpenStyle = OpenStyle.OpenForWrite,
                                              Optional ByVal copyTable As Table = Nothing, Optional UseSecurity As Boolean = True, Optional IsLocked As Boolean = False) As BusinessItem
            Dim readOnlyFlag As Boolean

            ' Objects without a lock method always open as Normal. OpenForWrite therefore never
            ' throws for a missing write right or an existing lock on them, and never reserves the
            ' item.
            If boi.LockMethod = BusinessObjectInfo.ItemLockMethod.NoLocks Then open_Style = OpenStyle.Normal


            If open_Style = OpenStyle.OpenReadOnly Then readOnlyFlag = True

            If UseSecurity = True Then

                If Not (Portal.User.HasPermission(boi.SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.QueryRead, boi, id, Me)) Then
                    Portal.Trace.Log("No read permission on " & boi.CurrentCaption & " for " & id, Me)
                    Throw New BW2SecurityException("no read permission")
                End If

                '   No write permission ?
                If open_Style <> OpenStyle.OpenReadOnly Then
                    If Not (Portal.User.HasPermission(boi.SecurityGroupGUID, Nortavex.ObjectModel.ItemPermission.QueryWrite, boi, id, Me)) Then
                        ' Only OpenForWrite makes a missing write right fatal. Any other
                        ' non-read-only style falls back to opening read-only.
                        If open_Style = OpenStyle.OpenForWrite Then
                            Throw New BW2SecurityException("no write permission")
                        Else
                            '   It's read-only
                            readOnlyFlag = True
                        End If
                    End If
                End If
            End If

            ' A fresh random GUID on every open, so two opens of the same item never share a class
            ' GUID.
            Dim ClassGuid As String = System.Guid.NewGuid.ToString
            Dim rid As Integer = tdata.GetRowIndex(id, "Item_ID")

            ' Sets the table's current row so that the GetValue calls without a row index below
            ' read this item's row.
            tdata.CurrentRowIndex = rid

            Try
                'Create a Construction class to use for Create call.
                Dim bic As New BusinessItemConstructor(Me, id)

                bic.m_Create = False
                bic.m_CopyTable = copyTable
                bic.m_ReadOnly = readOnlyFlag

                ' The lock state is only read when the table carries the ItemLock_Item_ID column.
                ' A non-zero value means the item is locked.
                If tdata.Columns("ItemLock_Item_ID") Then
                    bic.m_Locked = (CLng(tdata.GetValue("ItemLock_Item_ID")) <> 0)
                End If

                ' A lock is checked when the caller asks for write access or the object uses
                ' pessimistic locking. A locked item opened for write throws. A locked item opened
                ' any other way opens without a reservation. An unlocked item that is not
                ' read-only is reserved.
                If (open_Style = OpenStyle.OpenForWrite) OrElse (boi.LockMethod = BusinessObjectInfo.ItemLockMethod.Pessimistic) Then
                    If bic.m_Locked Then
                        If open_Style = OpenStyle.OpenForWrite Then
                            'Write on locked object??
                            Throw New BW2SecurityException("Open for write not allowed on locked object")
                        End If
                    ElseIf Not readOnlyFlag Then
                        bic.m_Reserved = True
                    End If
                End If

                ' IsLocked forces a reservation even on a read-only or locked open, so ItemLocked
                ' is raised for it as well.
                If IsLocked Then bic.m_Reserved = True

                bic.m_GUID = CStr(tdata.GetValue("Item_Guid"))
                bic.m_BInfo = boi
                bic.m_ClassGUID = ClassGuid

                Dim ix As Integer
                ' One value per column, in column order, so m_Values(ix) matches column ix of
                ' tdata.
                ReDim bic.m_Values(tdata.Columns.Count - 1)

                For ix = 0 To tdata.Columns.Count - 1
                    bic.m_Values(ix).Datatype = tdata.Columns.Column(ix).DataType
                    bic.m_Values(ix).Name = tdata.Columns.Column(ix).Name
                    bic.m_Values(ix).Value = tdata.GetValue(rid, ix)
                Next

                Try
                    Dim m_bi As BusinessItem = Application.BusinessItems.Create(bic)

                    ' ItemLocked is raised before OnOpen runs. If OnOpen then fails, the event has
                    ' already gone out.
                    If (m_bi.m_Reserved) Then
                        Application.RaiseItemLocked(m_bi.ID, m_bi.BusinessObject)
                    End If

                    ' If OnOpen fails, the item is closed again. An error from Close is only
                    ' traced, and the original OnOpen exception is rethrown.
                    Try
                        m_bi.OnOpen()
                    Catch ex As Exception
                        Trace(ex)

                        Try
                            m_bi.Close()
                        Catch ex2 As Exception
                            Trace(ex2)
                        End Try

                        Throw
                    End Try

                    Return m_bi

                Catch sx As BW2SecurityException
                    Throw
                Catch ex As Exception
                    Throw New BW2Exception("Unable To OpenItem: " & bic.m_GUID & " => " & ex.Message, ex)
                Finally
                    bic.m_BInfo = Nothing
                    bic.m_BItem = Nothing
                    bic.m_dbs = Nothing
                    bic.m_ItemLockedBy_ht = Nothing
                    bic.m_Values = Nothing
                    bic = Nothing
                End Try
            Catch sx As BW2SecurityException
                Throw
            Catch ex As Exception
                m_Portal.Trace.BW2Trace(ex, Me)
                Throw
            End Try

        End Function

        ''' <summary>
        ''' To open an item from the database by his GUID
        ''' </summary>
        ''' <param name="GUID">the GUID</param>
        ''' <param name="OpenStyle">OpenStyle enumeration, to specify how you want open the item [Read,Write with Lock]</param>
        ''' <returns>BusinessItem</returns>
        ''' <remarks></remarks>
        Public Function OpenItem(ByVal GUID As String, Optional open_Style As OpenStyle = OpenStyle.Normal) As BusinessItem
            Return OpenItem(GUID, Nothing, open_Style)
        End Function

        ''' <summary>
        ''' To open an item from the database by his GUID
        ''' </summary>
        ''' <param name="GUID">the GUID</param>
        ''' <param name="OpenStyle">OpenStyle enumeration, to specify how you want open the item [Read,Write with Lock]</param>
        ''' <returns>BusinessItem</returns>
        ''' <remarks></remarks>
        Friend Function OpenItem(ByVal GUID As String, CopyTable As Table, Optional open_Style As OpenStyle = OpenStyle.OpenForWrite, Optional UseSecurity As Boolean = True) As BusinessItem
            Dim m_bi As BusinessItem
            Try
                Application.Hourglass()
                Dim dbss As New DBScript(Me, True)
                Dim SQL As String

                Dim rs As ResultSet
                Dim bo_GUID As String

                ' The self-join maps the item row to its business object row through Item_BOID.
                ' Item_Guid is the business object's GUID, while Item_ID is the item's own ID.
                SQL = "SELECT tbw2Items_1.Item_Guid AS Item_Guid, tbw2Items.Item_ID as Item_ID "
                SQL = SQL & "FROM tbw2Items INNER JOIN "
                SQL = SQL & "tbw2Items tbw2Items_1 ON tbw2Items.Item_BOID = tbw2Items_1.Item_ID "

                ' Single quotes in the GUID are doubled so that the value stays inside the SQL
                ' string literal.
                SQL = SQL & "WHERE (tbw2Items.Item_Guid = '" & Replace(GUID, "'", "''") & "' )"

                Try
                    dbss.AddSelect("BOGuid", SQL)
                    rs = dbss.Execute
                Finally
                    ' The script is disposed before the result set is read, so rs must stand on its
                    ' own.
                    dbss.Dispose()
                End Try

                ' A GUID that matches no item throws instead of returning Nothing.
                If Not rs.HasData("BOGuid") Then Throw New PelriVexException("Unknown GUID for BO: " & GUID, "Unknown GUID for BO: " & GUID)

                bo_GUID = rs.GetValue("BOGuid", "Item_Guid").ToString
                Dim bid As Long = CLng(rs.GetValue("BOGuid", "Item_ID"))

                Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos.Item(bo_GUID)

                m_bi = OpenItemInternal(boi, bid, open_Style, CopyTable, UseSecurity)
            Finally
                Application.EndHourglass()
            End Try

            Return m_bi
        End Function

        ''' <summary>
        ''' To open an item from the database by his ID
        ''' </summary>
        ''' <param name="ID">the "Item_ID" of the Item</param>
        ''' <param name="OpenStyle">OpenStyle enumeration, to specify how you want open the item [Read,Write with Lock]</param>
        ''' <param name="boi"></param>
        ''' <returns>BusinessItem opened</returns>
        ''' <remarks></remarks>
        Public Function OpenTypedItem(Of T As BusinessItem)(ByVal ID As Long, Optional open_Style As OpenStyle = OpenStyle.Normal, Optional ByVal boi As BusinessObjectInfo = Nothing) As T
            ' Both the read and the write check run through OpenItemInternal with security on.
            Dim item As BusinessItem = OpenItem(ID, open_Style, boi)
            Dim typedItem As T

            ' A Nothing from OpenItem is passed on as Nothing rather than treated as a type
            ' mismatch.
            If item Is Nothing Then
                Return Nothing
            End If

            typedItem = TryCast(item, T)
            If typedItem IsNot Nothing Then
                Return typedItem
            End If

            ' The opened item is closed before throwing, so a type mismatch does not leave it
            ' open.
            CloseItemIfOpen(item)
            Throw New InvalidCastException(String.Format("Cannot convert {0} to {1}", item.GetType().FullName, GetType(T).FullName))
        End Function

        ''' <summary>
        ''' To open an item from the database by his ID
        ''' </summary>
        ''' <param name="ID">the "Item_ID" of the Item</param>
        ''' <param name="BOID">the "Item_ID" of the BO</param>
        ''' <param name="OpenStyle">OpenStyle enumeration, to specify how you want open the item [Read,Write with Lock]</param>
        ''' <returns>BusinessItem opened</returns>
        ''' <remarks></remarks>
        Public Function OpenTypedItem(Of T As BusinessItem)(ByVal ID As Long, ByVal BOID As Long, Optional open_Style As OpenStyle = OpenStyle.Normal) As T
            Dim item As BusinessItem = OpenItem(ID, BOID, open_Style)
            Dim typedItem As T

            If item Is Nothing Then
                Return Nothing
            End If

            typedItem = TryCast(item, T)
            If typedItem IsNot Nothing Then
                Return typedItem
            End If

            CloseItemIfOpen(item)
            Throw New InvalidCastException(String.Format("Cannot convert {0} to {1}", item.GetType().FullName, GetType(T).FullName))
        End Function

        ''' <summary>
        ''' To open an item from the database by his ID
        ''' </summary>
        ''' <param name="ID">the "Item_ID" of the Item</param>
        ''' <param name="OpenStyle">OpenStyle enumeration, to specify how you want open the item [Read,Write with Lock]</param>
        ''' <returns>BusinessItem opened</returns>
        ''' <remarks></remarks>
        Public Function OpenItem(ByVal ID As Long, Optional open_Style As OpenStyle = OpenStyle.Normal, Optional ByVal boi As BusinessObjectInfo = Nothing) As BusinessItem
            Try
                '   Get boid from database
                Application.Hourglass()
                If boi Is Nothing Then boi = Portal.ConfigurationInfo.BusinessObjectInfos(Portal.GetItemBOID(ID))

                Dim bi As BusinessItem = OpenItemInternal(boi, ID, open_Style, Nothing, True)

                Return bi
            Finally
                Application.EndHourglass()
            End Try
        End Function

        Friend Function OpenItem(ByVal ID As Long, OpenStyle As OpenStyle, UseSecurity As Boolean, Optional ByVal boi As BusinessObjectInfo = Nothing) As BusinessItem
            Try
                '   Get boid from database
                Application.Hourglass()
                If boi Is Nothing Then boi = Portal.ConfigurationInfo.BusinessObjectInfos(Portal.GetItemBOID(ID))

                Dim bi As BusinessItem = OpenItemInternal(boi, ID, OpenStyle, Nothing, UseSecurity)

                Return bi
            Finally
                Application.EndHourglass()
            End Try
        End Function

        ''' <summary>
        ''' To open an item from the database by his ID
        ''' </summary>
        ''' <param name="ID">the "Item_ID" of the Item</param>
        ''' <param name="OpenStyle">OpenStyle enumeration, to specify how you want open the item [Read,Write with Lock]</param>
        ''' <returns>BusinessItem opened</returns>
        ''' <remarks></remarks>
        Public Function OpenItem(ByVal ID As Long, ByVal BOID As Long, Optional open_Style As OpenStyle = OpenStyle.Normal) As BusinessItem
            Dim Bi As BusinessItem
            Try
                '   Get boid from database
                Application.Hourglass()

                Dim boi As BusinessObjectInfo
                ' A BOID of 0 (Nothing for Long) means the business object is looked up from the
                ' item ID.
                If BOID = Nothing Then boi = Portal.ConfigurationInfo.BusinessObjectInfos(Portal.GetItemBOID(ID)) Else boi = Portal.ConfigurationInfo.BusinessObjectInfos(BOID)

                Bi = OpenItemInternal(boi, ID, open_Style, Nothing, True)
            Finally
                Application.EndHourglass()
            End Try
            Return Bi
        End Function

        Friend Function OpenItem(ByVal GUID As String, OpenStyle As OpenStyle, UseSecurity As Boolean) As BusinessItem
            Return OpenItem(GUID, Nothing, OpenStyle, UseSecurity)
        End Function

        ''' <summary>
        ''' Called after the Tab holding this BI is selected and before start a sub request.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub OnVisibleChanged(visible As Boolean)
            ' An item counts as read only when it becomes visible and its business object tracks
            ' reads.
            If visible AndAlso BusinessObject.TrackReads = True Then
                ItemRead = True
            End If
        End Sub

        Public Property ItemRead As Boolean
            Get
                ' Without an ID or read tracking, the getter returns False and the setter does
                ' nothing.
                If ID = Nothing OrElse BusinessObject.TrackReads = False Then Return Nothing
                Return Portal(ID)
            End Get
            Set(value As Boolean)
                If ID = Nothing OrElse BusinessObject.TrackReads = False Then Exit Property
                Portal(ID) = value
            End Set
        End Property

        Public Sub CopyFrom(bi As BusinessItem)

            Dim bp As BusinessProperty

            Try
                ' The flag stays set through OnAfterCopyFrom and is cleared in Finally, even when
                ' a property copy throws.
                m_CreatingWithoutSubrequests = True

                ' Copies from bi into this item, walking this item's properties and reading bi's
                ' value under the same name.
                For Each bp In Properties.GetProperties()

                    'Do not copy Item_* fields
                    If bp.Name.StartsWith("Item_", StringComparison.InvariantCultureIgnoreCase) = True Then Continue For

                    If String.Equals(bp.Table, "tbw2items", StringComparison.InvariantCultureIgnoreCase) = True Then Continue For

                    'Is the property managed ?
                    If bp.IsManaged Then Continue For

                    'Check if the target bi has a property named the same
                    If Not bi.Properties.Exists(bp.Name) Then Continue For

                    'Only propertis NOT associated with another properties or are manual copies
                    If bp.AddedByCode = True OrElse (bp.m_Info.m_SynchronizeWithProperty = "" AndAlso bp.m_Info.m_AutoNumber = PropertyInfo.AutoNumberType.No) Then
                        '   OK
                    Else
                        Continue For
                    End If

                    ' OverrideReadOnly writes the value even into read-only properties.
                    bp.OverrideReadOnly(bi.Properties(bp.Name).Value)

                Next

                OnAfterCopyFrom(bi)
            Finally
                m_CreatingWithoutSubrequests = False
            End Try

        End Sub

        Public Sub CopyFrom(t As Table, ix As Integer)
            FillFromTable(t, ix)
        End Sub


        Protected Overridable Sub OnAfterCopyFrom(bi As BusinessItem)

        End Sub

#Region "Captions stuff"


        ''' <summary>
        ''' Gets the GUID of the BusinessSolution to which the Business Item belongs to
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overridable Function GetAssignedBusinessSolutionGUID() As String
            Return BusinessSolution.GUID
        End Function

        ''' <summary>
        ''' Returns Me.GetAssignedBusinessSolutionGUID(); Avoid "override by refsig" problem 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property AssignedBusinessSolutionGUID As String
            Get
                Return GetAssignedBusinessSolutionGUID()
            End Get
        End Property

        ''' <summary>
        ''' Determines if there exists a caption with the given key in the TranslationCache for the current loaded BusinessSolution.
        ''' </summary>
        ''' <param name="Key"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CaptionExists(ByVal Key As String) As Boolean
            ' Login items never report a caption.
            If TypeOf Me Is LoginItem Then
                Return False
            End If
            Dim Cap As String = ""
            If Not Key = "" Then
                ' Appending "" turns a Nothing from the cache into an empty string, which then
                ' counts as no caption.
                Cap = m_Portal.m_TranslationCache.GetFieldCurrentCaption(Key, GetAssignedBusinessSolutionGUID()) & ""
            End If
            If Cap = BW2Browser.TranslationCache.NO_TRANSLATION_FOUND Then Return False
            If Cap = "" Then Return False
            Return True
        End Function

        Public Function GetCaptionByKey(ByVal Key As String) As String
            Return GetCaptionByKey(Key, -1)
        End Function

        ''' <summary>
        ''' Get a caption saved for a key in the TranslationTable
        ''' </summary>
        ''' <param name="Key">the key to search for</param>
        ''' <returns>the Caption or the Key themselves</returns>
        ''' <remarks></remarks>
        Public Function GetCaptionByKey(ByVal Key As String, ByVal LanguageNo As Integer) As String
            ' Login items and items without a portal get the key back untranslated.
            If TypeOf Me Is LoginItem OrElse m_Portal Is Nothing Then
                Return Key
            End If

            Dim Cap As String = ""
            ' An empty key skips the lookup, and an empty caption is passed on.
            If Not Key = "" Then

                ' The current-language cache is used only when the user is not acting as someone
                ' else and no language was asked for. Otherwise the first user language or the
                ' given number is looked up, formatted to two digits, so 3 becomes "03".
                If m_Portal.RealUser.ID = m_Portal.User.ID AndAlso LanguageNo = -1 Then
                    'For user security test: according to updating routine, on relogging unit of the realuser has to be set to the toplevel-unit. This stops test from working correctly.
                    Cap = m_Portal.m_TranslationCache.GetFieldCurrentCaption(Key, AssignedBusinessSolutionGUID)
                Else
                    If LanguageNo = -1 Then
                        LanguageNo = Portal.User(0)
                    End If
                    Cap = m_Portal.m_TranslationCache.GetFieldCaption(Key, Format(LanguageNo, "00"), AssignedBusinessSolutionGUID)
                End If
            End If

            ' A missing translation returns the key itself, so callers always get a non-Nothing
            ' string for a non-empty key.
            If Cap = BW2Browser.TranslationCache.NO_TRANSLATION_FOUND Then
                Cap = Key
            ElseIf Cap Is Nothing Then
                Cap = Key
            Else
                Cap = ReplaceHierarchalValues(Cap, False)
            End If

            Return Cap
        End Function

        Friend Function GetCaptionByKey(ByVal Key As String, Field As String, Translation As String, TranslateFormat As String) As String

            'First try key directly
            Dim Cap As String = m_Portal.m_TranslationCache.GetFieldCurrentCaption(Key, AssignedBusinessSolutionGUID)
            If Cap = BW2Browser.TranslationCache.NO_TRANSLATION_FOUND Then

                If Field = "" Then Field = Key

                Cap = GetLanguageSpecificCaption(Field, Translation, TranslateFormat)
                If Cap = BW2Browser.TranslationCache.NO_TRANSLATION_FOUND Then
                    Cap = Key
                End If
            End If

            Return Cap
        End Function

        Friend Function GetLanguageSpecificCaption(ByVal Caps() As String, Optional ByVal Field As String = "", Optional ByVal Translation As String = "", Optional ByVal TranslateFormat As String = "", Optional [Default] As String = "") As String
            Return GetLanguageSpecificCaption(Caps, m_Portal.User.m_Languages, Field, Translation, TranslateFormat, [Default])
        End Function

        ''' <summary>
        ''' Get a caption saved in the TranslationTable with the fields of a Row of a DataBase Table
        ''' </summary>
        ''' <param name="Field">The field where look for a translation</param>
        ''' <param name="Translation">the fields where the caption is stored</param>
        ''' <returns>The translated Caption or the Database fieldname</returns>
        ''' <remarks></remarks>
        Friend Function GetLanguageSpecificCaption(ByVal Field As String, ByVal Translation As String, ByVal TranslateFormat As String) As String
            Dim Cap As String

            If TranslateFormat Is Nothing Then TranslateFormat = ""
            ' Lower-cased with the invariant culture, so format keywords and the currentlanguage
            ' placeholder match in any casing.
            TranslateFormat = TranslateFormat.Trim.ToLower(System.Globalization.CultureInfo.InvariantCulture)

            'Convert old special keywords to usage in dynamic translation
            'replace Code = "s" => translate always in short caption
            'Code = "m" => translate always in medium caption
            'Code = "l" => translate always in long caption
            Select Case TranslateFormat
                ' These older size keywords select no dynamic format and are treated like an empty
                ' format.
                Case "short", "medium", "long", "picturename"
                    TranslateFormat = ""
            End Select

            If Not TranslateFormat = "" Then
                ' The placeholder is kept and only the bracket markers inside each part are
                ' stripped, so "[{a}]_[{currentlanguage}]" becomes "a_[{currentlanguage}]". "}]"
                ' and "[{" are removed before single brackets.
                Dim _Format() As String = Split(TranslateFormat, "[{currentlanguage}]")
                Dim x As Integer
                For x = 0 To _Format.GetUpperBound(0)
                    _Format(x) = Replace(Replace(Replace(Replace(_Format(x), "}]", ""), "[{", ""), "[", ""), "]", "")
                Next
                Field = Join(_Format, "[{currentlanguage}]")
            ElseIf Not Translation = "" Then
                ' Without a format, only the last backslash-separated segment of Translation is
                ' used as the key, so "x\y" gives "y".
                Dim _Format() As String = Split(Translation, "\")
                Field = _Format(_Format.GetUpperBound(0))
            End If


            Cap = m_Portal.m_TranslationCache.GetFieldCurrentCaption(Field, AssignedBusinessSolutionGUID)
            ' If no translation is found, a readable caption is built from the field name itself.
            If Cap = BW2Browser.TranslationCache.NO_TRANSLATION_FOUND Then
                Cap = Field
                If Not Field = "" Then
                    Cap = RemovePrefix(Field)
                    If Cap.EndsWith("_dimension_id", StringComparison.InvariantCultureIgnoreCase) Then
                        ' "_dimension_id" is 13 characters long and "_id" is 3. After
                        ' RemovePrefix, "abc_customer_id" ends up as "customer".
                        Cap = Cap.Substring(0, Cap.Length - 13)
                    ElseIf Cap.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) Then
                        Cap = Cap.Substring(0, Cap.Length - 3)
                    End If
                End If
                If Not Cap = "" Then
                    Cap = ReplaceHierarchalValues(Cap, False)
                End If
            End If
            Return Cap
        End Function

        ''' <summary>
        ''' Determines if the cache contains a translation for the given field.
        ''' </summary>
        ''' <param name="Field">The field where look for a translation</param>
        ''' <param name="Translation">the fields where the caption is stored</param>
        ''' <remarks></remarks>
        Friend Function HasLanguageSpecificCaption(ByVal Field As String, ByVal Translation As String, ByVal TranslateFormat As String) As Boolean
            ' Builds the key with the same rules as GetLanguageSpecificCaption, so both agree on
            ' which key they look up.
            If TranslateFormat Is Nothing Then TranslateFormat = ""
            TranslateFormat = TranslateFormat.Trim.ToLower(System.Globalization.CultureInfo.InvariantCulture)

            'Convert old special keywords to usage in dynamic translation
            'replace Code = "s" => translate always in short caption
            'Code = "m" => translate always in medium caption
            'Code = "l" => translate always in long caption
            Select Case TranslateFormat
                Case "short", "medium", "long", "picturename"
                    TranslateFormat = ""
            End Select

            If Not TranslateFormat = "" Then
                Dim _Format() As String = Split(TranslateFormat, "[{currentlanguage}]")
                Dim x As Integer
                For x = 0 To _Format.GetUpperBound(0)
                    _Format(x) = Replace(Replace(Replace(Replace(_Format(x), "}]", ""), "[{", ""), "[", ""), "]", "")
                Next
                Field = Join(_Format, "[{currentlanguage}]")
            ElseIf Not Translation = "" Then
                Dim _Format() As String = Split(Translation, "\")
                Field = _Format(_Format.GetUpperBound(0))
            End If

            Return CaptionExists(Field)
        End Function

        ''' <summary>
        '''  Get a caption saved in the TranslationTable with the fields saved in the DataBase
        ''' </summary>
        ''' <param name="Caps">array of strings of Key Captions in each language</param>
        ''' <param name="Field"></param>
        ''' <param name="Translation">the fields where the caption is stored</param>
        ''' <param name="TranslateFormat">The Format type of the data</param>
        ''' <param name="Languages">The used displaying Language</param>
        ''' <returns>The right Caption</returns>
        ''' <remarks></remarks>
        Friend Function GetLanguageSpecificCaption(ByVal Caps() As String, ByVal Languages() As Integer, Optional ByVal Field As String = "", Optional ByVal Translation As String = "", Optional ByVal TranslateFormat As String = "", Optional [Default] As String = "") As String
            ' Fallback order is the first language's caption, then the field's translation, then
            ' the first non-empty caption in the user's language order, then Default, then the
            ' field name without prefix and _id suffix.
            Dim Cap As String
            ' Without a portal there is no user language list, so the first caption is used.
            If Me.Portal Is Nothing Then Return Caps(0)
            ' Language numbers start at 1, so language n is at Caps(n - 1). For languages {2, 1}
            ' the first choice is Caps(1).
            Cap = Caps(Languages(0) - 1)
            If Cap = "" AndAlso Not Field = "" Then
                Cap = GetLanguageSpecificCaption(Field, Translation, TranslateFormat)
            End If

            Dim DefaultCap As String = ""
            ' VB's = treats Nothing as equal to "", so a Nothing from GetLanguageCaption falls
            ' through to Default.
            If Cap = "" Then DefaultCap = GetLanguageCaption(Caps, -1)

            If Cap = "" Then Cap = DefaultCap
            If Cap = "" Then Cap = [Default]
            If Cap = "" AndAlso Field <> "" Then
                Cap = RemovePrefix(Field)
                If Cap.EndsWith("_dimension_id", StringComparison.InvariantCultureIgnoreCase) Then
                    Cap = Cap.Substring(0, Cap.Length - 13)
                ElseIf Cap.EndsWith("_id", StringComparison.InvariantCultureIgnoreCase) Then
                    Cap = Cap.Substring(0, Cap.Length - 3)
                End If
            End If

            If Not Cap = "" Then
                Cap = ReplaceHierarchalValues(Cap, False)
            End If

            Return Cap
        End Function

        Private Function GetLanguageCaption(ByVal Caps As String(), Optional ByRef Index As Integer = 0) As String
            Return GetLanguageCaption(m_Portal, Caps, Index)
        End Function

        ''' <summary>
        ''' Gets the next availabe caption by iterating the installed languages
        ''' </summary>
        ''' <param name="Portal">The portal to be used </param>
        ''' <param name="Caps">Array with all language captions (sorted by language ID)</param>
        ''' <param name="Index">Index of the language of the returned caption (1..)</param>
        ''' <returns></returns>
        Friend Shared Function GetLanguageCaption(Portal As Portal, ByVal Caps() As String, Optional ByRef Index As Integer = 0) As String
            Dim i As Integer
            Try
                ' Walks the user's languages in order and returns the first non-empty caption,
                ' setting Index to its language number. If none is found, or a language number
                ' falls outside Caps, the function ends without Return and yields Nothing.
                For i = 0 To Portal.User.LanguagesCount - 1
                    If Not Caps(Portal.User(i) - 1) = "" Then
                        Index = Portal.User(i)
                        Return Caps(Index - 1)
                    End If
                Next
            Catch
            End Try
        End Function

        ''' <summary>
        ''' Removes prefix from database fieldname
        ''' </summary>
        ''' <param name="Fieldname"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function RemovePrefix(ByVal Fieldname As String) As String
            ' A name without an underscore is returned unchanged. Otherwise everything up to the
            ' first underscore is dropped, so "abc_customer_id" becomes "customer_id".
            If InStr(Fieldname, "_") <= 0 Then Return Fieldname
            Dim pieces() As String = Split(Fieldname, "_")
            Dim newPieces(pieces.GetUpperBound(0) - 1) As String

            Array.Copy(pieces, 1, newPieces, 0, newPieces.Length)
            Return Join(newPieces, "_")
        End Function

#End Region

#Region "Getting Data"
        Friend Function MapGetTable(ByVal Statement As String) As Table
            Return GetTable(Statement)
        End Function

        Protected Function GetTable(ByVal Statement As String) As Table
            Return Portal.GetTable(ReplaceSQL(Statement, False, Nothing, False))
        End Function

        Friend Function MapGetTables(ByVal Statements As String()) As Table()
            Return GetTables(Statements)
        End Function

        Protected Function GetTables(ByVal ParamArray Statements As String()) As Table()
            Return GetTables(Statements, 0)
        End Function

        Protected Function GetTables(ByVal Statements As String(), ByVal ItemID As Long) As Table()
            ' Rewrites the passed array in place, so afterwards the caller's array holds the
            ' replaced SQL. Empty statements are left as they are.
            For x As Integer = 0 To Statements.GetUpperBound(0)
                If Statements(x) <> "" Then
                    Statements(x) = ReplaceSQL(Statements(x), False, Nothing, False)
                End If
            Next
            Return Portal.GetTables(Statements)
        End Function

        Protected Function GetTables(ByVal RequestKey As String, ByVal SQL As String()) As Table()
            Dim OnBeforeSQL() As String
            Dim AllSQL(SQL.Length - 1) As String
            ' Works on a copy so the caller's array is never resized.
            SQL.CopyTo(AllSQL, 0)

            ' Extra statements from the hook are run in the same call, after the caller's. With 2
            ' caller statements and 1 extra, 3 tables come back. Tables 0–1 are returned and table
            ' 2 goes to OnAfterGetTables.
            OnBeforeGetTables(RequestKey, OnBeforeSQL)
            If OnBeforeSQL IsNot Nothing AndAlso OnBeforeSQL.Length > 0 Then
                ReDim Preserve AllSQL(SQL.Length + OnBeforeSQL.Length - 1)
                OnBeforeSQL.CopyTo(AllSQL, SQL.Length)
            End If

            Dim AllTables As Table() = GetTables(AllSQL)

            If OnBeforeSQL IsNot Nothing AndAlso OnBeforeSQL.Length > 0 Then
                Dim ExtraTables(OnBeforeSQL.Length - 1) As Table
                Array.Copy(AllTables, SQL.Length, ExtraTables, 0, ExtraTables.Length)

                OnAfterGetTables(RequestKey, ExtraTables)
            End If

            Dim Tables(SQL.Length - 1) As Table
            Array.Copy(AllTables, 0, Tables, 0, Tables.Length)

            Return Tables
        End Function

        Protected Overridable Sub OnBeforeGetTables(ByVal RequestKey As String, ByRef SQL As String())
        End Sub

        Protected Overridable Sub OnAfterGetTables(ByVal RequestKey As String, ByRef Tables As Table())
        End Sub

        Public Function GetSQLValue(ByVal Statement As String) As Object
            Return Portal.GetSQLValue(ReplaceSQL(Statement, True, Nothing, False))
        End Function

        Public Function GetSQLValues(ByVal ParamArray Statements As String()) As Object() Implements IControlDataProvider.GetSQLValues
            ' An empty list is refused before any query is sent.
            If Statements.Length = 0 Then Throw New Exception("no statements available !")

            Dim x As Integer
            Dim SQL(Statements.GetUpperBound(0)) As String
            For x = 0 To Statements.GetUpperBound(0)
                SQL(x) = ReplaceSQL(Statements(x), False, Nothing, False)
            Next
            Return Portal.GetSQLValues(SQL)
        End Function

#End Region

#Region "Caches and multi user"

        ''' <summary>
        ''' Order: page counts first, then item extenders, then the overridable handler.
        ''' </summary>
        Friend Sub CallOnRegistryEntryChanged(ByVal entryGuid As String)
            If entryGuid = "2042b574-26b8-4635-bb38-c36f8415c4be" Then
                '   Host can be Nothing when the request is from background
                Host?.UpdatePageCountsByControl(Nothing, Nothing)
            End If

            InvokeItemExtenderMethod("OnRegistryEntryChanged", New Object() {entryGuid})

            OnRegistryEntryChanged(entryGuid)
        End Sub

        Protected Overridable Sub OnRegistryEntryChanged(ByVal entryGuid As String)
        End Sub

        ''' <summary>
        ''' Invalidate the TreeGrid row for the changed item
        ''' </summary>
        ''' <param name="ItemID">The ID of the changed item</param>
        ''' <param name="BOI">The businessobject info of the changed item</param>
        ''' <remarks></remarks>
        Private Sub InvalidateAllTreeGridRowsForItem(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)

            If Not Host Is Nothing Then
                Dim c As Object
                For Each ch As KeyValuePair(Of String, Object) In Host.ControlNames
                    c = ch.Value

                    'Check for Treegrid
                    If TypeOf c Is TreeGrid Then
                        ' Only TreeGrids bound to this fixed business object GUID are refreshed,
                        ' and only if they show a row for the item.
                        If CType(c, TreeGrid).DefaultBusinessObjectGUID = "5ca5cde0-907e-4ef8-833b-b7a5877682b8" Then
                            If CType(c, TreeGrid).GetRowIndex(ItemID) >= 0 Then CType(c, TreeGrid).InvalidateRow(ItemID)
                        End If
                    End If
                Next
            End If

        End Sub

        Protected Overridable Sub OnCacheUpdateComplete()
        End Sub

        Protected Overridable Sub OnServerEventItemDeleted(ByVal ItemID As Long, boi As BusinessObjectInfo)
        End Sub

        Protected Overridable Sub OnServerEventItemUpdated(ByVal ItemID As Long, boi As BusinessObjectInfo)
        End Sub

        Protected Overridable Sub OnServerEventItemCreated(ByVal ItemID As Long, boi As BusinessObjectInfo)
        End Sub

        Protected Overridable Sub OnServerEventItemLocked(ByVal ItemID As Long, boi As BusinessObjectInfo)
        End Sub

        Protected Overridable Sub OnServerEventItemUnlocked(ByVal ItemID As Long, boi As BusinessObjectInfo)
        End Sub

        Protected Overridable Sub OnServerEventUpdateComplete()
        End Sub

        Protected Overridable Sub OnServerItemEventDeleted(ByVal e As ItemEventArgs)
        End Sub

        Protected Overridable Sub OnServerItemEventUpdated(ByVal e As ItemEventArgs)
        End Sub

        Protected Overridable Sub OnServerItemEventCreated(ByVal e As ItemEventArgs)
        End Sub

#End Region

    End Class

End Namespace
