' Builds one transactional database script that stores a business item and, unless told not to,
' runs it. The script inserts or updates the tbw2Items row and one row in each table listed for
' the business object, sends byte and stream properties through stored procedures, draws auto
' numbers, and records locks, mutations and mutation details. It also rebuilds the phone-number
' and e-mail search rows. Values that exist only once the script runs, such as a new Item_ID, are
' written as [{ResultSet.<name>.<column>}] placeholders that point at named selects added earlier
' in the same script, and every name is prefixed with a new per-save GUID. After execution the
' returned result sets are copied back into the item's properties, so that their original values
' match what was stored.
Imports System.ComponentModel
Imports System.Globalization
Imports OblaTec.BW2Browser.Infos
Imports System.Web
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools

Namespace BusinessObjects
    Partial Public Class BusinessItem
        Implements IDisposable, OblaTec.BW2Browser.Forms.IntelliSensePropertyProvider, IProgressBarProvider, IControlDataProvider

#Region " Save "

        ''' <summary>
        ''' Appends the whole save to dbs and, unless SuppressExecute is True, commits and executes
        ''' it and then reads the server-generated values back. cv (an item with ID 0) leads to
        ''' INSERT statements and a new tbw2Items row, while mv adds per-property mutation details
        ''' for items that already exist. close adds CloseInternal to the script when the item is
        ''' not locked. AdditionalDBScript is appended after the hook scripts and queued scripts. On
        ''' any exception, m_Reserved is set back to its value on entry, the error is traced and
        ''' then rethrown.
        ''' </summary>
        Private Sub SaveInternal(ByVal dbs As DBScript, Optional ByVal close As Boolean = False, Optional ByVal SuppressExecute As Boolean = False,
                                 Optional ByVal AdditionalDBScript As DBScript = Nothing)
            Me.AssertUserHasWritePermission()
            ' Reservation is set to True below before the script runs, so this saved value is what
            ' the catch block restores if building or executing the script fails.
            Dim wasReserved As Boolean = m_Reserved

            ' Collects the statements that IResolver values write for their own sub-items. It is
            ' appended directly after the transaction begins, so those statements run before this
            ' item's rows that refer to them.
            Dim scriptProps As DBScript = m_Portal.CreateDBScript()
            ' Once an item has a database ID it no longer counts as just created, even if the flag
            ' was still set.
            If m_IsJustCreated AndAlso (Me.ID <> 0) Then
                m_IsJustCreated = False
            End If

            ' BW2-2814 - add 100 milliseconds to timeout. This enables the server to handle the timeout before the client does, so the DBScriptException is thrown,
            ' instead of a SqlIOException, which will result eventually to a generic BW2Exception.
            dbs.Timeout += 100
            Try
                Dim c As Integer
                Dim f As Integer
                ' Maps each table name of the business object to its zero-based position, and that
                ' position indexes propTable, valTable, btva and UpdateStatement.Table.
                ' Hashtable.Add throws on a repeated key, so Tables must name each table only
                ' once.
                Dim tCounter As New Hashtable
                Dim tables() As String = Split(BusinessObject.Tables, ";")
                For c = 0 To tables.GetUpperBound(0)
                    tCounter.Add(tables(c), c)
                Next c

                Dim dept As Boolean
                Dim depicounter As Integer
                Dim pts As Guid = System.Guid.NewGuid()
                ' The lowercase GUID prefixes every result-set name this save creates
                ' (<guid>_Items, <guid>_Mutations, <guid>_AutoNumber_<name>). This keeps the names
                ' of this save apart from those of other saves added to the same script.
                Dim propsCacheGuid As String = pts.ToString.ToLower(CultureInfo.InvariantCulture)
                ' Both arrays have upper bound Count and so hold Count + 1 entries. pcounter and
                ' vcounter count the entries actually filled, and a binary-persisted text property
                ' uses two entries of values.
                Dim props(Me.Properties.Count) As UpdateStreamStatement
                Dim values(Me.Properties.Count) As UpdateStatement
                Dim pcounter, vcounter As Integer
                Dim autoNumbers As New Hashtable
                Dim strprop As String
                Dim isCachedPropertyChanged As Boolean
                Dim hasPhoneNumberPropChanged As Boolean
                Dim phoneSQL As New ArrayList
                Dim hasEmailPropChanged As Boolean
                Dim emailSQL As New ArrayList
                ' chProp collects properties whose original values go to tbw2MutationDetails.
                ' refreshRelated holds properties whose related items get an update event.
                ' resolvers maps a property to the result-set path its value is read back from
                ' after execution.
                Dim chProp As New ArrayList
                Dim refreshRelated As New ArrayList
                Dim resolvers As New Hashtable
                Dim cv, mv As Boolean
                Dim a As DictionaryEntry
                Dim pr As BusinessProperty
                Dim refers() As ActionHistoryInfo
                Dim abl As OblaTec.BW2Browser.Tools.Table

                ' cv marks a new item. mv is True only for existing items whose business object
                ' tracks mutations above the Version level, which is when per-property detail rows
                ' are written.
                If ID = 0 Then
                    cv = True
                End If
                mv = Not cv AndAlso BusinessObject.TrackMutations > TrackMutationType.Version

                Dim fi As String
                ' For a new item the ID is not known until the script runs, so fi becomes a
                ' placeholder such as [{ResultSet.<guid>_Items.Item_ID}]. It resolves against the
                ' select added when the tbw2Items row is inserted.
                If Me.ID = 0 Then
                    fi = "[{ResultSet." & propsCacheGuid & "_Items.Item_ID}]"
                Else
                    fi = Me.ID.ToString
                End If

                With m_Portal.User
                    .SetActive(dbs)
                End With

                ' Mark this as saved. This way the properties on the same object after save won't cause reload
                dbs("BW2ItemSaveGuid." & GUID) = propsCacheGuid

                ' Properties stored in tbw2ItemsPropertyStreams are packed together into the
                ' single ItemPropertyStream_Values value. The packed bytes are assigned only when
                ' at least one of them changed, so the byte property is then saved by the property
                ' loop below. Changed members are also queued for mutation details.
                If m_Properties.Exists("ItemPropertyStream_Values") Then
                    Dim propStreamItems As New BusinessStreamProperties("ItemPropertyStream_Values")
                    Dim didChage As Boolean = False

                    For Each de As DictionaryEntry In Me.Properties
                        Dim prop As BusinessProperty = CType(de.Value, BusinessProperty)

                        If prop.m_Info.m_Table = "tbw2ItemsPropertyStreams" Then
                            propStreamItems.Add(prop)
                            If mv AndAlso prop.HasChanged Then
                                chProp.Add(prop)
                            End If

                            didChage = didChage OrElse prop.HasChanged
                        End If
                    Next

                    If didChage Then
                        m_Properties.Item("ItemPropertyStream_Values").Value = propStreamItems.GetBytes()
                    End If
                    propStreamItems = Nothing
                End If

                ' Only properties outside tbw2Items that are not of BOID or ID type and exist on
                ' this item are handled here. tbw2Items columns are written by the dedicated Item
                ' statements further down.
                For f = 0 To BusinessObject.PropertyInfos.Count - 1
                    ' Fields from tbw2Items (Item)
                    If Not BusinessObject.PropertyInfos(f).m_Table = "tbw2Items" AndAlso
                       Not BusinessObject.PropertyInfos(f).m_PropertyType = PropertyInfo.PropertyTypeEnum.BOID AndAlso
                       Not BusinessObject.PropertyInfos(f).m_PropertyType = PropertyInfo.PropertyTypeEnum.ID AndAlso
                       Me.Properties.Exists(BusinessObject.PropertyInfos(f).m_Name) Then

                        Dim p As BusinessProperty = Me.Properties(BusinessObject.PropertyInfos(f).m_Name)

                        ' For a new item whose property is numbered on save, the lowercase
                        ' property name is mapped to its number key. The number is drawn inside
                        ' the script and used in place of the property's own value.
                        If (ID = 0 AndAlso p.m_Info.m_AutoNumber = PropertyInfo.AutoNumberType.OnSave _
                            AndAlso p.m_Info.m_AutoNumberKey.Trim <> "") Then

                            autoNumbers.Add(p.Name.ToLower(CultureInfo.InvariantCulture), p.m_Info.m_AutoNumberKey)
                        End If

                        ' Update parent property is obsolete
                        If p.m_Info.m_UpdateParentBOProperty <> "" Then
                            Throw New NotImplementedException(String.Format("Update parent property is obsolete and no longer supported: {0}, {1}", p.m_Info.Name, p.m_Info.m_UpdateParentBOProperty))
                        End If

                        ' Columns the database fills itself are never written, but the code still
                        ' falls through to the phone and e-mail collection below.
                        If m_Portal.ConfigurationInfo.IsDBManagedColumn(p.Name) Then
                            ' no need to update
                        Else
                            ' A property is written when it changed, when saving is forced, or,
                            ' for a new item, when it has a default value or an auto-number key.
                            If p.HasChanged OrElse
                               p.ForceSave OrElse
                               (ID = 0 AndAlso p.m_DefaultSet) OrElse
                               (ID = 0 AndAlso p.m_Info.m_AutoNumber <> PropertyInfo.AutoNumberType.No AndAlso p.m_Info.m_AutoNumberKey <> "") Then ' bor or stream properties have to be saved

                                ' Format columns of binary-persisted text are skipped here because
                                ' their value is derived from the matching text column in the
                                ' branch further below.
                                If m_Portal.ConfigurationInfo.IsBinaryPersistedTextColumnFormat(p.Name) Then ' TicketBinaryPersistedTextColumnFormat - these shall be saved with the text column
                                Else
                                    If p.m_Info.m_RefreshRelatedItem Then
                                        refreshRelated.Add(p)
                                    End If

                                    ' Mutation
                                    If mv Then
                                        chProp.Add(p)
                                    End If

                                    ' Byte properties are written through a stored procedure
                                    ' rather than in the UPDATE or INSERT statement. Names that
                                    ' also exist as stream properties are skipped completely,
                                    ' including the phone and e-mail handling, because the stream
                                    ' loop writes them.
                                    If p.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBytes Then
                                        If Me.m_StreamProps.ContainsKey(p.Name) Then Continue For

                                        props(pcounter).Field = p.Name

                                        ' A value that cannot be cast to a byte array is stored as
                                        ' an empty array instead of aborting the save.
                                        Try
                                            props(pcounter).Bytes = CType(p.Value, Byte())
                                        Catch ex As Exception
                                            props(pcounter).Bytes = New Byte() {}
                                        End Try
                                        pcounter += 1
                                        Continue For
                                    End If

                                    values(vcounter) = New UpdateStatement
                                    values(vcounter).PropertyName = p.Name
                                    values(vcounter).Table = CType(tCounter(BusinessObject.PropertyInfos(f).m_Table), Integer)
                                    ' Example: for property Ticket_No the value becomes
                                    ' [{ResultSet.<guid>_AutoNumber_ticket_no.Number}], which
                                    ' names the select added for that key in the auto-number
                                    ' section.
                                    If autoNumbers.ContainsKey(p.Name.ToLower(CultureInfo.InvariantCulture)) Then
                                        values(vcounter).NewValue = "[{ResultSet." & propsCacheGuid & "_AutoNumber_" & p.Name.ToLower(CultureInfo.InvariantCulture) & ".Number}]"
                                    ElseIf TypeOf p.Value Is IResolver Then
                                        ' Complex resolver - properties like parent index or depends on other properties
                                        ' Need to save any subitems
                                        Dim ir As IResolver = CType(p.Value, IResolver)
                                        ' The resolver first writes its sub-item statements, and
                                        ' its string must have the form [{resultset.X}] in any
                                        ' casing. For example, [{ResultSet.abc_Items.Item_ID}]
                                        ' keeps the full placeholder as the column value and
                                        ' records abc_Items.Item_ID, so that the value can be read
                                        ' back after execution. Any other form throws.
                                        CType(p.Value, IResolver).SaveToDBScript(dbs, scriptProps, p)
                                        Dim s As String = ir.ToResolverString
                                        Dim rs As String = s
                                        If rs.StartsWith("[{resultset.", StringComparison.InvariantCultureIgnoreCase) AndAlso rs.EndsWith("}]", StringComparison.InvariantCultureIgnoreCase) Then
                                            rs = rs.Substring("[{resultset.".Length)
                                            rs = rs.Substring(0, rs.Length - 2)
                                            values(vcounter).NewValue = s
                                            resolvers.Add(p, rs)
                                        Else
                                            Throw New BW2Exception("IResolver could not be resolved: " & s)
                                        End If
                                    ElseIf m_Portal.ConfigurationInfo.IsBinaryPersistedTextColumn(p.Name) Then
                                        ' RTF or HTML column - the text column holds the formated text (compatibility) while
                                        ' the _data column holds the formatted value in a binary column
                                        ' if the text column is empty - the binary is always ignored (not NULL)
                                        values(vcounter).NewValue = Nothing

                                        ' Empty text stores an empty byte array and a NULL format.
                                        ' RTF is stored as ASCII bytes with format 'rtf'. HTML and
                                        ' plain text are stored as UTF-16 LE bytes with format
                                        ' 'html' or 'txt'.
                                        Dim txt As String = p.Value
                                        Dim fmt As String = Nothing

                                        If String.IsNullOrEmpty(txt) Then
                                            fmt = "NULL"
                                            values(vcounter).NewData = New Byte() {}
                                        Else
                                            ' serialize text to binary
                                            Dim b As Byte() = Nothing

                                            ' try interpret RTF
                                            If BW2Browser.TextConverter.IsRtf(txt) Then
                                                ' store as RTF
                                                b = System.Text.Encoding.ASCII.GetBytes(txt)
                                                fmt = "'rtf'"

                                            Else
                                                ' try interpret HTML
                                                If BW2Browser.TextConverter.IsHtml(txt) Then
                                                    fmt = "'html'"

                                                Else
                                                    fmt = "'txt'"
                                                End If

                                                ' Encoding.Unicode.GetBytes never adds the
                                                ' byte-order mark, so the loop only finds it when
                                                ' the text itself begins with U+FEFF. Example: "Hi"
                                                ' gives 48 00 69 00, which does not start with the
                                                ' FF FE preamble, so the stored bytes become FF FE
                                                ' 48 00 69 00.
                                                Dim dataPreamble As Byte() = System.Text.Encoding.Unicode.GetPreamble()
                                                Dim dataBuffer As Byte() = System.Text.Encoding.Unicode.GetBytes(txt)

                                                Dim includesPreamble As Boolean = True

                                                For i As Integer = 0 To dataPreamble.Length - 1
                                                    If i >= dataBuffer.Length OrElse dataPreamble(i) <> dataBuffer(i) Then
                                                        includesPreamble = False
                                                        Exit For
                                                    End If
                                                Next
                                                If includesPreamble Then
                                                    ' store as Unicode text with BOM
                                                    b = dataBuffer
                                                Else
                                                    ' ensure string has BOM of Unicode text
                                                    b = New Byte(dataPreamble.Length + dataBuffer.Length - 1) {}
                                                    Array.Copy(dataPreamble, 0, b, 0, dataPreamble.Length)
                                                    Array.Copy(dataBuffer, 0, b, dataPreamble.Length, dataBuffer.Length)
                                                End If
                                            End If

                                            values(vcounter).NewData = b

                                        End If
                                        ' The text property takes this entry, and the next entry
                                        ' writes the format literal into the format column of the
                                        ' same table. The increment at the end of the branch then
                                        ' moves past both entries.
                                        vcounter += 1

                                        values(vcounter) = New UpdateStatement
                                        values(vcounter).PropertyName = m_Portal.ConfigurationInfo.GetBinaryPersistedTextColumnFormat(p.Name)
                                        values(vcounter).Table = CType(tCounter(BusinessObject.PropertyInfos(f).m_Table), Integer)
                                        values(vcounter).NewValue = fmt
                                        values(vcounter).NewData = Nothing

                                    Else
                                        ' Simple standard data types - GUID, STRING, IDs, numbers, date etc.
                                        values(vcounter).NewValue = p.GetValueSQL(True, DateFormat.GeneralDate)

                                        ' Setting NewData makes the fragment builder bind the
                                        ' value as a numbered parameter instead of using the SQL
                                        ' literal from GetValueSQL.
                                        If p.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tString OrElse
                                           p.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBinary OrElse
                                           p.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBytes Then

                                            values(vcounter).NewData = p.Value

                                        End If
                                    End If

                                    ' Each phone property that was written marks the phone table
                                    ' for a full rebuild. Its normalized number becomes an INSERT
                                    ' statement, and single quotes are doubled; an empty
                                    ' normalized number adds no row.
                                    If p.IsPhoneNumber Then
                                        hasPhoneNumberPropChanged = True
                                        Dim d As String = TextConverter.PhoneNumberToSearchableString(CStr(p.Value))
                                        If d <> "" Then
                                            phoneSQL.Add("INSERT INTO tbw2PhoneNumbers (PhoneNumber_SearchString, PhoneNumber_Item_ID) VALUES " &
                                                         "('" & Replace(d, "'", "''") & "'," & fi & ")")
                                        End If
                                    ElseIf p.IsEmailAddress Then
                                        hasEmailPropChanged = True
                                        Dim d As String = If(p.DisplayValue("", "") IsNot Nothing, p.DisplayValue("", "").ToLower(CultureInfo.InvariantCulture), Nothing)
                                        If d <> "" Then
                                            Dim ip As Integer = d.IndexOf("@")
                                            Dim domain As String = ""
                                            If ip >= 0 Then domain = d.Substring(ip + 1)

                                            emailSQL.Add("INSERT INTO tbw2EmailAddresses (EmailAddress_Address, EmailAddress_Item_ID, EmailAddress_Domain) VALUES " &
                                                         "('" & Replace(d, "'", "''") & "'," & fi & "," & CDBStr(domain) & ")")
                                        End If
                                    End If

                                    ' Update parent statement is obsolete
                                    If p.m_Info.m_UpdateParentStatement <> "" Then
                                        Throw New NotImplementedException(String.Format("Update parent property is obsolete and no longer supported: {0}, {1}", p.m_Info.Name, p.m_Info.m_UpdateParentStatement))
                                    End If
                                    vcounter += 1
                                    Continue For
                                End If
                            End If

                        End If

                        ' Add phone numbers if disabled already
                        If p.IsPhoneNumber Then
                            ' Phone and e-mail properties that were not written above still add
                            ' their rows. The search tables are cleared and rebuilt as a whole
                            ' whenever any such property is saved, so unchanged numbers and
                            ' addresses must be inserted again.
                            Dim d As String = TextConverter.PhoneNumberToSearchableString(CStr(p.Value))
                            If d <> "" Then
                                phoneSQL.Add("INSERT INTO tbw2PhoneNumbers (PhoneNumber_SearchString, PhoneNumber_Item_ID) VALUES " &
                                             "('" & Replace(d, "'", "''") & "'," & fi & ")")
                            End If
                        ElseIf p.IsEmailAddress Then
                            Dim d As String = If(p.DisplayValue("", "") IsNot Nothing, p.DisplayValue("", "").ToLower(CultureInfo.InvariantCulture), Nothing)
                            If d <> "" Then
                                Dim i As Integer = d.IndexOf("@")
                                Dim domain As String = ""
                                If i >= 0 Then domain = d.Substring(i + 1)

                                emailSQL.Add("INSERT INTO tbw2EmailAddresses (EmailAddress_Address, EmailAddress_Item_ID, EmailAddress_Domain) VALUES " &
                                             "('" & Replace(d, "'", "''") & "'," & fi & "," & CDBStr(domain) & ")")
                            End If
                        End If

                    End If
                Next

                ' Stream item
                Dim dic As IDictionaryEnumerator = m_StreamProps.GetEnumerator
                Dim bsp As BusinessStreamProperties
                ' Each stream-property group is written in full when the item is new or any member
                ' changed. For existing items with mv, only the changed members are queued for
                ' mutation details.
                While dic.MoveNext
                    Dim de As DictionaryEntry = dic.Current
                    bsp = CType(de.Value, BusinessStreamProperties)

                    If cv OrElse bsp.HasChanged Then
                        If mv Then
                            Dim ii As Integer
                            For ii = 0 To bsp.m_Count - 1
                                If bsp.m_Props(ii).HasChanged Then
                                    chProp.Add(bsp.m_Props(ii))
                                End If
                            Next
                        End If

                        ' A stream write always marks the mutation as cache-related.
                        isCachedPropertyChanged = True

                        props(pcounter).Field = bsp.m_Field
                        props(pcounter).Bytes = bsp.GetBytes
                        pcounter += 1
                    End If
                End While

                ' Main item table
                dbs.AddBeginTransaction()
                ' The resolver sub-item statements go inside the transaction, ahead of everything
                ' that might refer to their result sets.
                dbs.AddScript(scriptProps)

                ' Select all autonumbers
                If ID = 0 AndAlso autoNumbers.Count > 0 Then
                    Dim bo As OblaTec.BW2Browser.Infos.BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos("c8412c54-829e-4a79-8896-dbf6b0c57851")
                    Dim filter As String
                    For Each a In autoNumbers
                        filter = CType(a.Value, String)

                        Dim tsql As String
                        ' The UPDATE ... OUTPUT deleted.Number_Next returns the value from before
                        ' the increment, so drawing and advancing the number is one statement.
                        ' Example: if Number_Next is 42, the item gets 42 and the row is left at
                        ' 43. The row is chosen by the ID of a fixed business object together with
                        ' the property's number key.
                        tsql = vbCrLf & "DECLARE @numbers TABLE(Number INT)" & vbCrLf &
                                        "UPDATE tbw2Numbers" & vbCrLf &
                                        "SET Number_Next = Number_Next + 1" & vbCrLf &
                                        "OUTPUT deleted.Number_Next INTO @numbers(Number)" & vbCrLf &
                                        "WHERE Number_BOID = " & CStr(bo.ID) & " AND Number_Filter = '" & Replace(filter, "'", "''") & "'" & vbCrLf &
                                        "SELECT Number FROM @numbers"

                        ' The result-set name matches both the placeholder built for the column
                        ' value and the name used to read the number back after execution.
                        dbs.AddSelect(propsCacheGuid & "_AutoNumber_" & CStr(a.Key), tsql)
                    Next
                End If

                ' Update normal properties
                Dim propTable(tCounter.Count - 1) As String
                Dim valTable(tCounter.Count - 1) As String

                Dim btva(propTable.Length - 1) As ArrayList

                ' Save Cached properties IF it exists in the Caches!
                Dim lCachedPropertyArray() As String
                Dim lCachedPropertyDic As New Hashtable
                ' Cached-property names are compared in lowercase. Because Hashtable.Add throws on
                ' a duplicate, a name that appears twice in CachedProperties, even in different
                ' casing, fails the save.
                lCachedPropertyArray = BusinessObject.CachedProperties.Split(";".ToCharArray)
                For f = 0 To lCachedPropertyArray.GetUpperBound(0)
                    lCachedPropertyDic.Add(lCachedPropertyArray(f).ToLower(CultureInfo.InvariantCulture), f)
                Next

                Dim lStrings() As String
                For c = 0 To vcounter - 1
                    ' Only names that pass IsLegalName are added to the SQL. The checks below
                    ' decide whether the saved value affects cached data, which sets the
                    ' mutation's CacheRelated flag.
                    If IsLegalName(values(c).PropertyName) Then
                        lStrings = values(c).PropertyName.Split("_"c)

                        If lCachedPropertyDic.ContainsKey(values(c).PropertyName.ToLower(CultureInfo.InvariantCulture)) Then
                            isCachedPropertyChanged = True
                        ElseIf lStrings(lStrings.GetUpperBound(0)).StartsWith("caption", StringComparison.InvariantCultureIgnoreCase) AndAlso
                            lStrings(lStrings.GetUpperBound(0)).Length = "caption".Length + 2 AndAlso
                            IsNumeric(lStrings(lStrings.GetUpperBound(0)).Substring("caption".Length)) Then

                            'If property is LanguagePrefixCaption then check whether the value of the LanguagePrefixCaption has changed or not
                            For Each lDic As DictionaryEntry In lCachedPropertyDic
                                ' Language-specific columns end in a two-character numeric suffix.
                                ' Example: X_Caption07 has last segment Caption07 (7 letters + 2),
                                ' so "x_caption07" without its last two characters, "x_caption",
                                ' is compared with each cached entry
                                ' "x_caption[{currentlanguage}]" after that suffix is removed.
                                If CStr(lDic.Key).EndsWith("[{currentlanguage}]") AndAlso
                                    CStr(lDic.Key).Substring(0, CStr(lDic.Key).Length - "[{currentlanguage}]".Length) = values(c).PropertyName.ToLower(CultureInfo.InvariantCulture).Substring(0, values(c).PropertyName.Length - "00".Length) Then
                                    isCachedPropertyChanged = True
                                    Exit For
                                End If
                            Next
                        ElseIf lStrings(lStrings.GetUpperBound(0)).StartsWith("description", StringComparison.InvariantCultureIgnoreCase) AndAlso
                            lStrings(lStrings.GetUpperBound(0)).Length = "description".Length + 2 AndAlso
                            IsNumeric(lStrings(lStrings.GetUpperBound(0)).Substring("description".Length)) Then

                            'If property is LanguagePrefixLookupDescription then check whether the value of the LanguagePrefixLookupDescription has changed or not
                            For Each lDic As DictionaryEntry In lCachedPropertyDic
                                If CStr(lDic.Key).EndsWith("[{currentlanguage}]") AndAlso
                                    CStr(lDic.Key).Substring(0, CStr(lDic.Key).Length - "[{currentlanguage}]".Length) = values(c).PropertyName.ToLower(CultureInfo.InvariantCulture).Substring(0, values(c).PropertyName.Length - "00".Length) Then
                                    isCachedPropertyChanged = True
                                    Exit For
                                End If
                            Next
                        End If

                        ' Normal DB property

                        propTable(values(c).Table) = propTable(values(c).Table) & values(c).PropertyName
                        ' For an update the fragment is Name=value, and for an insert the names go
                        ' to propTable and the values to valTable. Parameter numbers are per table
                        ' and start at 1 because ArrayList.Add returns a zero-based index: the
                        ' first binary value of a table is @1 and the second is @2.
                        If btva(values(c).Table) Is Nothing Then btva(values(c).Table) = New ArrayList

                        If Not cv Then
                            If values(c).NewData Is Nothing Then
                                propTable(values(c).Table) &= "=" & values(c).NewValue & ", "
                            Else
                                f = btva(values(c).Table).Add(values(c).NewData)
                                propTable(values(c).Table) &= "=@" & CStr(f + 1) & ", "
                            End If
                        Else
                            If values(c).NewData Is Nothing Then
                                propTable(values(c).Table) &= ", "
                                valTable(values(c).Table) &= values(c).NewValue & ", "
                            Else
                                propTable(values(c).Table) &= ", "
                                f = btva(values(c).Table).Add(values(c).NewData)
                                valTable(values(c).Table) &= "@" & CStr(f + 1) & ", "
                            End If
                        End If
                    End If
                Next

                ' Get dependants
                Dim pgs As String = m_Portal.m_SessionGuid
                Dim itg As String = Me.GUID
                Dim itid As String = Me.ID.ToString
                Dim bt As String = BusinessObject.ID.ToString
                Dim sc As String = m_Portal.SessionID.ToString

                ' The identity select fills the Items set, and the second select copies the ID and
                ' creation date into the per-save <guid>_Items set, which every later placeholder
                ' refers to.
                If cv Then 'created
                    dbs.AddSQL("INSERT INTO tbw2Items (Item_Guid, Item_BOID, Item_Creation_Session_ID, Item_Mutation_Session_ID ) VALUES ('" & itg & "', " & bt & ", " & sc & ", " & sc & ")")
                    dbs.AddSelect("Items", m_Portal.DBHelper.SelectLastIdentity("tbw2Items", "Item_ID", ""))
                    dbs.AddSelect(propsCacheGuid & "_Items", "SELECT Item_ID,Item_CreationDate FROM tbw2Items WHERE Item_ID=[{ResultSet.Items.Item_ID}]")

                    itid = "[{ResultSet." & propsCacheGuid & "_Items.Item_ID}]"

                    ' BW2-2558 insert read record for new item as well
                    If BusinessObject.TrackReads AndAlso Host IsNot Nothing Then
                        ' When the new item has a host, a read record is inserted for the current
                        ' user so the creator does not see their own new item as unread.
                        dbs.AddSQL("INSERT INTO tbw2ItemsReads (ItemRead_User_ID,ItemRead_Item_ID) VALUES (" & CStr(m_Portal.User.ID) & "," & itid & ")")
                    End If
                End If

                ' Add Fulltext notification in DBScript.
                OnAddFTNotification(dbs)

                ' Make sure the item is marked as reserved before commiting
                dbs.AddMark("Update Item Lock")
                ' A new item is always marked reserved. A lock row and lock event are only added
                ' when the business object allows lock and unlock server events and the script
                ' does not suppress locks.
                If cv Then 'created
                    If BusinessObject.AllowServerEventsLockUnlock AndAlso Not dbs.SuppressLocks Then
                        dbs.IntegerItem("BW2ItemLockedGuid." & m_GUID) = 1
                        dbs.AddSQL("INSERT INTO tbw2ItemsLocks (ItemLock_InstanceGuid, ItemLock_Item_ID, ItemLock_Item_BOID, ItemLock_Session_Guid) VALUES " &
                                   "('" & m_ClassGUID & "', " & "[{ResultSet." & propsCacheGuid & "_Items.Item_ID}]," & bt & ",'" & pgs & "')")
                        PostServerEvent(dbs, ServerEventEnum.LockEvent, m_Portal.User.ID, Long.MaxValue, "")
                    End If
                    m_Reserved = True
                ElseIf Me.m_Reserved Then
                    ' lock forced by user
                ElseIf Me.m_Locked Then
                    ' An item locked by someone else cannot be saved, and this throw lands in the
                    ' catch block, which restores m_Reserved.
                    Throw New BW2ItemIsLockedException(Nothing)
                ElseIf BusinessObject.LockMethod = BusinessObjectInfo.ItemLockMethod.Optimistic AndAlso
                    Not m_Reserved Then
                    ' Under optimistic locking an unreserved item takes its lock inside the same
                    ' transaction as the save. The event is distributed or kept local depending on
                    ' the business object's event setting.
                    dbs.AddSQL("INSERT INTO tbw2ItemsLocks (ItemLock_InstanceGuid, ItemLock_Item_ID, ItemLock_Item_BOID, ItemLock_Session_Guid) VALUES " &
                               "('" & m_ClassGUID & "'," & itid & "," & bt & ",'" & pgs & "')")
                    If BusinessObject.AllowServerEventsLockUnlock Then
                        PostServerEvent(dbs, ServerEventEnum.LockEvent, m_Portal.User.ID, Long.MaxValue, "")
                    Else
                        PostLocalServerEvent(dbs, ServerEventEnum.LockEvent, m_Portal.User.ID, Long.MaxValue, "")
                    End If
                    m_Reserved = True
                End If

                ' Each action that created this item gets a row in tbw2ItemsActions. An entry with
                ' ItemID 0 on a new item refers to the new item itself through the placeholder,
                ' and NoOpenID stores NULL as the opened item. refers is kept for the callbacks
                ' after execution.
                If Application.m_ItemsCreatedByAction.ContainsKey(Me) Then
                    refers = CType(Application.m_ItemsCreatedByAction.Item(Me), ActionHistoryInfo())
                    Dim im As String
                    Dim j As Integer
                    For j = 0 To refers.GetUpperBound(0)
                        im = "INSERT INTO tbw2ItemsActions ( ItemAction_Item_ID, ItemAction_Session_ID, ItemAction_ActionGuid, ItemAction_Open_Item_ID ) "

                        Dim refid As String = CStr(refers(j).ItemID)
                        If refers(j).ItemID = 0 AndAlso ID = 0 Then
                            refid = "[{ResultSet." & propsCacheGuid & "_Items.Item_ID}]"
                        End If

                        If refers(j).NoOpenID Then
                            im &= "VALUES ( " & refid & ", " & m_Portal.SessionID.ToString &
                                  ", '" & Replace(refers(j).Key, "'", "''") & "', NULL )"
                        Else
                            im &= "VALUES ( " & refid & ", " & m_Portal.SessionID.ToString &
                                  ", '" & Replace(refers(j).Key, "'", "''") & "', " & itid & " )"
                        End If

                        dbs.AddSQL(im)
                    Next
                End If

                Dim updSql(tCounter.Count - 1) As String
                Dim updVals(tCounter.Count - 1)() As Object
                ' A new item gets an INSERT into every table, even one with no values, so each
                ' table has a row. An existing item gets an UPDATE only for tables with changed
                ' columns. depicounter packs the statements without gaps, which keeps each
                ' statement aligned with its parameter array.
                For c = 0 To tCounter.Count - 1
                    If cv OrElse propTable(c) <> "" Then
                        Dim tablePrefix As String = m_Portal.ConfigurationInfo.GetTableInfo(tables(c)).Prefix
                        If cv Then 'created
                            updSql(depicounter) = "INSERT INTO " & tables(c) & " ( " & tablePrefix & "ID, " & tablePrefix & "BOID"
                            ' Trim removes commas and spaces at both ends. For example, "A, B, "
                            ' becomes "A, B".
                            If propTable(c) <> "" Then updSql(depicounter) = updSql(depicounter) & ", " & propTable(c).Trim(", ".ToCharArray())
                            updSql(depicounter) = updSql(depicounter) & " ) VALUES ([{ResultSet." & propsCacheGuid & "_Items.Item_ID}], " & bt
                            If valTable(c) <> "" Then
                                updSql(depicounter) = updSql(depicounter) & ", " & valTable(c).Trim(", ".ToCharArray()) & " )"
                            Else
                                updSql(depicounter) = updSql(depicounter) & ")"
                            End If
                        Else
                            updSql(depicounter) = "UPDATE " & tables(c) & " SET " & propTable(c).Trim(", ".ToCharArray())
                            updSql(depicounter) = updSql(depicounter) & " WHERE " & tablePrefix & "ID = " & Me.ID.ToString
                        End If
                        ' The parameter list for a table goes with its statement, and the list is
                        ' then released.
                        If btva(c) IsNot Nothing Then
                            updVals(depicounter) = CType(btva(c), ArrayList).ToArray
                            btva(c).Clear()
                            btva(c) = Nothing
                        End If
                        depicounter += 1
                    End If
                Next

                Dim mi As DBMutationType
                If cv Then
                    mi = DBMutationType.Create
                Else
                    mi = DBMutationType.Change
                End If

                ' Example: CType(True, Integer) is -1 in Visual Basic, so Math.Abs turns the flag
                ' into 1, and False gives 0. The identity select named <guid>_Mutations supplies
                ' the Mutation_ID used by detail rows, by Item_Version and by PortalInfo, and its
                ' Mutation_DateTime is read back.
                If BusinessObject.TrackMutations > TrackMutationType.Mutation Then
                    dbs.AddMark("Update Mutations")
                    dbs.AddSQL("INSERT INTO tbw2Mutations (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID, Mutation_CacheRelated, Mutation_Type, Mutation_User_ID) VALUES (" & itid & "," & bt & "," & sc & "," & Math.Abs(CType(isCachedPropertyChanged, Integer)) & "," & CByte(mi).ToString(CultureInfo.InvariantCulture) & "," & m_Portal.User.ID.ToString & ")")
                    dbs.AddSelect(propsCacheGuid & "_Mutations", m_Portal.DBHelper.SelectLastIdentity("tbw2Mutations", "Mutation_ID", "Mutation_DateTime"))
                    If isCachedPropertyChanged Then
                        dbs.AddSQL("DELAYED INSERT INTO tbw2CacheUpdates (CacheUpdate_Item_ID, CacheUpdate_Item_BOID, CacheUpdate_MutationType) VALUES (" & itid & ", " & bt & ", " & CByte(mi).ToString(CultureInfo.InvariantCulture) & ")")
                    End If

                    ' Insert detailed mutations also
                    If mv Then
                        Dim detailSqls As String
                        Dim detailValues As String
                        Dim anum As String
                        Dim avals() As Object
                        Dim tstring As String
                        ' Each detail row stores the property's original value. avals(0) is always
                        ' the lowercase property name bound to @1.
                        For Each pr In chProp
                            detailSqls = ""
                            detailValues = ""
                            avals = New Object(0) {}
                            tstring = pr.Name.ToLower(CultureInfo.InvariantCulture)
                            avals(0) = tstring
                            If pr.OriginalValue Is Nothing Then
                                detailSqls &= ",MutationDetail_IsNull"
                                detailValues &= ",1"

                                detailSqls &= ",MutationDetail_Text"
                                detailValues &= ",'(null)'"
                            ElseIf pr.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tString OrElse pr.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                                anum = pr.OriginalValue.ToString
                                detailSqls &= ",MutationDetail_Text"
                                ' Growing avals by one makes its length the number of the new
                                ' parameter. For example, after the name slot, the length goes
                                ' from 1 to 2 and the value is bound as @2.
                                ReDim Preserve avals(avals.Length)

                                ' Strings of 500 characters or more are cut to 497 characters plus
                                ' "..." (500 in total) in the text column. The full value goes
                                ' into a column of the single-row table abl, and IsBinary is set
                                ' to 1.
                                If anum.Length >= 500 Then
                                    detailValues &= ",@" & avals.Length.ToString(CultureInfo.InvariantCulture)
                                    avals(avals.GetUpperBound(0)) = Left(anum, 497) & "..."
                                    If abl Is Nothing Then
                                        abl = New OblaTec.BW2Browser.Tools.Table
                                        abl.Rows.Add(1)
                                    End If
                                    abl.Columns.Add(tstring, DataTypeEnum.tString)
                                    abl.SetValue(0, tstring, anum)

                                    detailSqls &= ",MutationDetail_IsBinary"
                                    detailValues &= ",1"
                                Else
                                    detailValues &= ",@" & avals.Length.ToString(CultureInfo.InvariantCulture)
                                    avals(avals.GetUpperBound(0)) = anum
                                End If
                            ElseIf pr.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBinary OrElse pr.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBytes Then
                                ' Binary originals are kept only in abl, and the text column shows
                                ' '(binary)'. Each property adds its own column to the same
                                ' one-row table.
                                If abl Is Nothing Then
                                    abl = New OblaTec.BW2Browser.Tools.Table
                                    abl.Rows.Add(1)
                                End If
                                abl.Columns.Add(tstring, DataTypeEnum.tByteArray)
                                abl.SetValue(0, tstring, pr.OriginalValue)

                                detailSqls &= ",MutationDetail_Text"
                                detailValues &= ",'(binary)'"
                                detailSqls &= ",MutationDetail_IsBinary"
                                detailValues &= ",1"
                            ElseIf pr.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
                                detailSqls &= ",MutationDetail_Text"

                                Dim dt As Date = CType(pr.OriginalValue, Date)
                                ' Date.MinValue counts as an empty date. Other dates may be
                                ' converted to server time, depending on the property's time-zone
                                ' rule checked against the original values.
                                If dt = Date.MinValue Then
                                    detailValues &= ",'(null)'"
                                    detailSqls &= ",MutationDetail_IsNull"
                                    detailValues &= ",1"
                                Else
                                    Dim propConv As OblaTec.BW2Browser.TimeZoneConversion.PropertyConversion = Portal.TimeZoneConversion.IsRequiredForProperty(pr.Name)
                                    If propConv = OblaTec.BW2Browser.TimeZoneConversion.PropertyConversion.Always OrElse
                                       (
                                          propConv = OblaTec.BW2Browser.TimeZoneConversion.PropertyConversion.ContextDependent AndAlso
                                          m_Portal.TimeZoneConversion.GetContextValidator(pr.Name).IsRequired(m_Properties,
                                                                                                              OblaTec.BW2Browser.TimeZoneConversion.ContextValidatorValueKind.Original)) Then
                                        dt = m_Portal.TimeZoneConversion.ToServerTime(pr.Name, dt)
                                    End If

                                    ' Milliseconds are written only when present. For example,
                                    ' 12:30:05.000 becomes "…12:30:05" and 12:30:05.250 becomes
                                    ' "…12:30:05.250".
                                    If dt.Millisecond = 0 Then
                                        detailValues &= ",'" & Format(dt, "yyyy-MM-dd HH:mm:ss") & "'"
                                    Else
                                        detailValues &= ",'" & Format(dt, "yyyy-MM-dd HH:mm:ss.fff") & "'"
                                    End If
                                End If
                            ElseIf pr.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                                detailSqls &= ",MutationDetail_Text"
                                ' An ID of 0 is recorded as null, and any other ID as a plain
                                ' number literal.
                                If CType(pr.OriginalValue, Long) = 0 Then
                                    detailValues &= ",'(null)'"
                                    detailSqls &= ",MutationDetail_IsNull"
                                    detailValues &= ",1"
                                Else
                                    detailValues &= "," & CType(pr.OriginalValue, Long).ToString(CultureInfo.InvariantCulture)
                                End If
                            ElseIf pr.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal OrElse
                                   pr.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tInteger Then

                                ReDim Preserve avals(avals.Length)

                                anum = CStr(pr.OriginalValue)
                                detailSqls &= ",MutationDetail_Text"
                                detailValues &= ",@" & avals.Length.ToString(CultureInfo.InvariantCulture)
                                avals(avals.GetUpperBound(0)) = anum
                            Else
                                ReDim Preserve avals(avals.Length)
                                anum = pr.OriginalValue.ToString
                                detailSqls &= ",MutationDetail_Text"
                                detailValues &= ",@" & avals.Length.ToString(CultureInfo.InvariantCulture)
                                avals(avals.GetUpperBound(0)) = anum
                            End If

                            If detailSqls <> "" Then
                                dbs.AddSQL("INSERT INTO tbw2MutationDetails (MutationDetail_Mutation_ID,MutationDetail_PropertyName" & detailSqls & ") VALUES ([{ResultSet." & propsCacheGuid & "_Mutations.Mutation_ID}],@1" & detailValues & ")", avals)
                            End If
                        Next pr

                        ' Save images
                        If abl IsNot Nothing Then
                            ' All large and binary originals of this save go into one serialized
                            ' table, which is stored against the new mutation through a procedure
                            ' call.
                            Dim cPars As New List(Of KeyValuePair(Of String, Object))
                            cPars.Add(New KeyValuePair(Of String, Object)("Image", abl.GetBytes))
                            cPars.Add(New KeyValuePair(Of String, Object)("ID", "[{ResultSet." & propsCacheGuid & "_Mutations.Mutation_ID}]"))
                            dbs.AddProcedureCall("updMutDet", "BW2_Images_Mutation_Changes", cPars)
                            abl.Clear()
                            cPars.Clear()
                        End If
                    End If
                End If

                ' On creation Item_Version is set only at Version tracking and above. For existing
                ' items the SQL depends on the tracking level, and every level increments
                ' Item_Mutations and stamps Item_MutationDate.
                If cv Then
                    If BusinessObject.TrackMutations >= TrackMutationType.Version Then
                        strprop = "UPDATE tbw2Items SET Item_Version = [{ResultSet." & propsCacheGuid & "_Mutations.Mutation_ID}]" &
                            " WHERE Item_ID = [{ResultSet." & propsCacheGuid & "_Items.Item_ID}]"
                    End If
                Else
                    Select Case BusinessObject.TrackMutations
                        Case TrackMutationType.None, TrackMutationType.Historize
                            strprop = "UPDATE tbw2Items SET Item_Mutations = Item_Mutations + 1, Item_MutationDate = GetDate()"

                        Case TrackMutationType.Mutation
                            strprop = "UPDATE tbw2Items SET Item_MutationDate = GetDate(), Item_Mutation_Session_ID = " & sc & ", Item_Mutations = Item_Mutations + 1"

                        Case Else
                            strprop = "UPDATE tbw2Items SET Item_Version = [{ResultSet." & propsCacheGuid & "_Mutations.Mutation_ID}], Item_MutationDate = GetDate(), Item_Mutation_Session_ID = " & sc & ", Item_Mutations = Item_Mutations + 1"

                    End Select
                    strprop &= " WHERE Item_ID = " & Me.ID.ToString
                End If

                ' strprop stays unassigned for a new item tracked below Version, and Visual Basic
                ' treats Nothing as equal to "", so no statement is added.
                If strprop <> "" Then dbs.AddSQL(strprop)

                dbs.AddMark("Update Normal Properties")
                ' The table rows are written after the tbw2Items row and the mutation row, so the
                ' new item's ID placeholder is already available.
                For c = 0 To depicounter - 1
                    dbs.AddSQL(updSql(c), updVals(c))
                Next

                ' Update streams
                dbs.AddMark("Update Stream Properties")
                ' Each byte or stream value is passed to a procedure named BW2_Images_ plus its
                ' field. The call keys sp_0, sp_1 and so on keep the calls apart.
                For c = 0 To pcounter - 1
                    Dim cPars As New List(Of KeyValuePair(Of String, Object))
                    cPars.Add(New KeyValuePair(Of String, Object)("Image", props(c).Bytes))
                    cPars.Add(New KeyValuePair(Of String, Object)("ID", itid))
                    dbs.AddProcedureCall("sp_" & CStr(c), "BW2_Images_" & props(c).Field, cPars)
                Next

                ' Update parent statements and other stuff we don't
                ' know about or want to know.
                ' This, btw, is not run upon user actions.
                dbs.AddMark("Update Parent Statement")
                For c = 0 To vcounter - 1
                    If values(c).UpdateParentStatement <> "" Then
                        dbs.AddSQL(values(c).UpdateParentStatement)
                    End If
                Next

                ' Update phone numbers
                If hasPhoneNumberPropChanged OrElse (cv AndAlso phoneSQL.Count > 0) Then
                    dbs.AddMark("Phone Numbers")

                    ' For an existing item all old search rows are deleted first, and the set is
                    ' rebuilt from the collected statements. A new item has no rows yet.
                    If Not cv Then dbs.AddSQL("DELETE FROM tbw2PhoneNumbers WHERE PhoneNumber_Item_ID=" & fi)

                    Dim phd As New Hashtable 'phone numbers
                    Dim phs As String
                    For Each phs In phoneSQL
                        ' Identical statements are sent only once, so two phone properties that
                        ' normalize to the same number produce a single row.
                        If Not phd.ContainsKey(phs) Then
                            phd.Add(phs, 1)
                            dbs.AddSQL(phs)
                        End If
                    Next
                End If

                ' Update Email addresses
                If hasEmailPropChanged OrElse (cv AndAlso emailSQL.Count > 0) Then
                    dbs.AddMark("Email Addresses")

                    If Not cv Then dbs.AddSQL("DELETE FROM tbw2EmailAddresses WHERE EmailAddress_Item_ID=" & fi)

                    Dim phd As New Hashtable
                    Dim phs As String
                    For Each phs In emailSQL
                        If Not phd.ContainsKey(phs) Then
                            phd.Add(phs, 1)
                            dbs.AddSQL(phs)
                        End If
                    Next
                End If

                ' When saving an item, raise an event for all related items with new id AND old id (if it changed)
                If refreshRelated.Count > 0 Then
                    Dim prop As BusinessProperty
                    For Each prop In refreshRelated
                        ' Both the new and the original value are checked, and OfType keeps only
                        ' Long values. A related item that was replaced or newly assigned is
                        ' refreshed, and nonzero IDs each get an update event carrying this item's
                        ' GUID.
                        For Each relatedItemID As Long In {prop.Value, prop.OriginalValue}.OfType(Of Long)()
                            If relatedItemID <> 0 Then
                                ' Refresh related item when parents property changes
                                Dim evi As New ServerEventInfo(ServerEventEnum.UpdateEvent, relatedItemID, m_Portal.GetItemBOID(relatedItemID), m_Portal.User.ID, Long.MaxValue, "", "")
                                evi.DataDictionary.Add("ChildItem", GUID) ' _1_ old implementation of refresh related used principal to pass the clientid that issued the call. It was changed.
                                m_Portal.PostServerEvent(dbs, evi, ServerEventContext.TargetType.All)
                            End If
                        Next
                    Next
                End If

                ' Update Custom stuff
                dbs.AddMark("Update Custom Property Resolver")
                Try
                    ' Hooks may add statements and resolver entries. A failure is traced, any
                    ' error during tracing is ignored, and the original exception is rethrown.
                    OnSaveInternal(dbs, resolvers)
                Catch ex As Exception
                    Try
                        m_Portal.Trace.BW2Trace(ex, Me)
                    Catch
                    End Try

                    resolvers = Nothing
                    Throw
                End Try

                ' This updates staff like ItemFileSystem within ItemExtender.
                InvokeItemExtenderMethod("OnSaveInternal", dbs, resolvers)

                ' receive db-script from AppServer.DispatchAddItemSave and add them to main-script
                ' they are added at the end of the main-dbscript, so AppServer.DispatchAddItemSave can access updated item-values
                For Each toInsertDBS As DBScript In m_OnSaveDBScripts
                    ' Queued scripts run after the item's own statements so they can read the
                    ' updated values. The queue is emptied so a later save does not run them
                    ' again.
                    dbs.AddScript(toInsertDBS)
                Next
                m_OnSaveDBScripts.Clear()

                ' Add the userdefined SQL - probably intended Ticket stuff...
                If AdditionalDBScript IsNot Nothing Then dbs.AddScript(AdditionalDBScript)

                Dim se As ServerEventEnum
                ' New items raise a create event and existing items an update event. The event is
                ' distributed to others only when the business object allows it, and otherwise
                ' stays local.
                If BusinessObject.AllowServerEventsCreateUpdateDelete Then
                    se = ServerEventEnum.UpdateEvent
                    If cv Then
                        se = ServerEventEnum.CreateEvent
                    End If

                    ' Post a Server update event
                    PostServerEvent(dbs, se, m_Portal.User.ID, Long.MaxValue, "")
                Else
                    se = ServerEventEnum.UpdateEvent
                    If cv Then
                        se = ServerEventEnum.CreateEvent
                    End If

                    ' Post a public local server update message
                    PostLocalServerEvent(dbs, se, m_Portal.User.ID, Long.MaxValue, "")
                End If

                ' Invalidate the Item Cache entry
                BusinessObject.CreateCacheEntry(dbs, fi)

                ' Invalidate the cache if necessary
                Select Case BusinessObject.GUID
                    ' Saving an item of one of these business objects also moves
                    ' PortalInfo_BOVersion to this save's mutation ID.
                    Case "6757bd16-bb73-4418-96b9-0371e087edee", "fdd6c153-1360-46b2-b4cf-6d31648c4f6c", "957f6f11-c47e-4237-aab4-8cf31318fd22",
                         "94fcaf5c-c372-4867-a58f-b0f011b36014", "3231470f-6b50-41a5-827b-26280d49c25d", "c88b82d7-97da-4be1-95d3-268950cc8be3",
                         "36c4a51a-a5ca-42df-beea-e36eb787b30e", "8c3adf7f-389e-4833-8da8-2821735f367e", "667ccc9e-fa23-4c67-9a15-207d7dd111ed"
                        dept = True
                End Select

                ' Update PortalInfo if tickets are saved
                If dept Then
                    dbs.AddMark("Update PortalInfo")

                    strprop = "UPDATE tbw2PortalInfo SET "

                    strprop &= "PortalInfo_BOVersion = [{ResultSet." & propsCacheGuid & "_Mutations.Mutation_ID}]"

                    dbs.AddSQL(strprop)
                End If
                ' Counts the items saved through this script.
                dbs.IntegerItem("SavedItems") += 1

                If close AndAlso Not m_Locked Then
                    CloseInternal(dbs)
                End If

                ' The caller keeps the unexecuted script. No commit is added, nothing is read
                ' back, and dbs is not disposed here.
                If SuppressExecute Then Exit Sub

                ' Commit and execution come last, so the hook scripts, queued scripts and close
                ' statements are all part of the same transaction.
                dbs.AddCommitAllTransactionsOnExecute()

                ' Note, if rolledback sometime, addItem must be transformed into a tempID so db can function before 
                ' revalidation.
                Dim results As ResultSet = dbs.Execute

                ' remove itemfromDictionary
                Application.m_ItemsCreatedByAction.Remove(Me)

                Dim nid As Long
                Dim idx As Integer
                ' The new ID is written into the read-only Item_ID with changed set to False and
                ' matching original and old values. This way the item no longer counts as new, and
                ' the property is not seen as edited.
                If cv Then 'created
                    ' We have saved a new item!
                    nid = CType(results.GetValue(propsCacheGuid & "_Items"), Long)

                    ' No readOnly
                    Me.Properties("Item_ID").OverrideReadOnly(nid)

                    Me.Properties("Item_ID").m_Changed = False
                    Me.Properties("Item_ID").m_OriginalValue = nid
                    Me.Properties("Item_ID").m_OldValue = nid

                    m_ID = nid
                    m_Reserved = True

                    ' Register ID with CurrentBusinessItems
                    Application.BusinessItems().RegisterItemOnSave(Me)

                    ' This will reload the properties which are setable.
                    ' Any properties dependent upon server supplied information
                    ' are often specified to be read-only.
                    Dim rdt As Date
                    rdt = CType(results.GetValue(propsCacheGuid & "_Items", "Item_CreationDate"), Date)
                    Me.Properties("Item_CreationDate").OverrideReadOnly(rdt)
                    Me.Properties("Item_CreationDate").m_Changed = False
                    Me.Properties("Item_CreationDate").m_OriginalValue = rdt
                    Me.Properties("Item_CreationDate").m_OldValue = rdt

                    ' Every property of type ID on the business object, such as each table's own
                    ' ID column, takes the new item ID.
                    For idx = 0 To BusinessObject.PropertyInfos.Count - 1
                        pr = Me.Properties.Item(BusinessObject.PropertyInfos.Item(idx).m_Name)
                        If pr.m_Info.m_PropertyType = PropertyInfo.PropertyTypeEnum.ID Then
                            pr.OverrideReadOnly(nid)
                            pr.m_OriginalValue = nid
                            pr.m_OldValue = nid
                            pr.m_Changed = False
                        End If
                    Next idx
                End If

                ' Registers the item's ID, business object and GUID with the portal's item cache.
                m_Portal.SetItemCache(m_ID, BusinessObject.ID, m_GUID)

                ' Invalidate the Active BO version to reflect updates of the last item.
                Dim ai As Long
                ai = Me.m_Portal.SessionID
                ' The local copy takes the current session as the last-mutating session without
                ' reloading the item.
                Me.Properties("Item_Mutation_Session_ID").OverrideReadOnly(ai)
                Me.Properties("Item_Mutation_Session_ID").m_Changed = False
                Me.Properties("Item_Mutation_Session_ID").m_OriginalValue = ai
                Me.Properties("Item_Mutation_Session_ID").m_OldValue = ai

                ' Update Version property in BusinessItem if tickets are saved
                Dim lBOVersion As Long
                Dim lMutationDate As DateTime
                If BusinessObject.TrackMutations > TrackMutationType.Mutation Then
                    lBOVersion = CType(results.GetValue(propsCacheGuid & "_Mutations"), Long)
                    Me.Properties("Item_Version").OverrideReadOnly(lBOVersion)
                    Me.Properties("Item_Version").m_Changed = False
                    Me.Properties("Item_Version").m_OriginalValue = lBOVersion
                    Me.Properties("Item_Version").m_OldValue = lBOVersion
                End If

                ' The local counter is raised by one without reloading, which matches the
                ' Item_Mutations + 1 in the update statement.
                Dim mutationsCount As Long = CType(Me.Properties("Item_Mutations").Value, Long)
                mutationsCount = mutationsCount + 1
                Me.Properties("Item_Mutations").OverrideReadOnly(mutationsCount)
                Me.Properties("Item_Mutations").m_Changed = False
                Me.Properties("Item_Mutations").m_OriginalValue = mutationsCount
                Me.Properties("Item_Mutations").m_OldValue = mutationsCount

                If BusinessObject.TrackMutations > TrackMutationType.Mutation Then
                    lMutationDate = CType(results.GetValue(propsCacheGuid & "_Mutations", "Mutation_DateTime"), Date)
                    Me.Properties("Item_MutationDate").OverrideReadOnly(lMutationDate)
                    Me.Properties("Item_MutationDate").m_Changed = False
                    Me.Properties("Item_MutationDate").m_OriginalValue = lMutationDate
                    Me.Properties("Item_MutationDate").m_OldValue = lMutationDate
                End If

                ' Update autonumbers on me according to store
                Dim ak As String
                Dim av As String
                ' Each drawn number is read as a string from its per-property result set and
                ' becomes the property's unchanged value.
                For Each a In autoNumbers
                    ak = CType(a.Key, String)
                    av = CType(results.GetValue(propsCacheGuid & "_AutoNumber_" & ak), String)
                    If Me.Properties.Exists(ak) Then
                        Me.Properties(ak).OverrideReadOnly(av)
                        Me.Properties(ak).m_Changed = False
                        Me.Properties(ak).m_OriginalValue = av
                        Me.Properties(ak).m_OldValue = av
                    End If
                Next a

                ' reset properties original values, resolvers are handled below
                Dim btDeps As String
                Dim btDep As String = ""
                ' After a successful save every value becomes its own original value, except
                ' ResolveID placeholders, which stay changed until the resolver loop replaces
                ' them.
                For Each de As DictionaryEntry In Me.Properties
                    pr = CType(de.Value, BusinessProperty)
                    If Not (TypeOf pr.Value Is ResolveID) Then
                        pr.m_OriginalValue = pr.Value
                        pr.m_OldValue = pr.Value
                        pr.m_Changed = False
                    End If
                Next

                ' Standardcode for failed postback properties.
                ' Note phonenumbers or emailaddresses are not resolved until after save.
                For Each a In resolvers
                    ' Each entry is resolved on its own, and a failure is traced without stopping
                    ' the others. Keys may be a property name or a property, and values may be a
                    ' ResolveID, a ResolveConstant or a result-set path string like the ones
                    ' collected in the property loop.
                    Try
                        If TypeOf a.Key Is String Then
                            pr = Me.Properties.Item(CType(a.Key, String))
                        Else
                            pr = CType(a.Key, BusinessProperty)
                        End If

                        btDeps = ""
                        If TypeOf a.Value Is ResolveID Then
                            Dim s As String
                            s = CType(a.Value, ResolveID).m_guid
                            ' A plain GUID refers to another item saved earlier in the same
                            ' script, which stored its per-save prefix under
                            ' BW2ItemSaveGuid.<guid>. Its new ID is then read from
                            ' <prefix>_Items.Item_ID, and an item that is not found throws.
                            If Not s.StartsWith("[{") Then
                                ' It's a GUID
                                btDep = dbs.StringItem("BW2ItemSaveGuid." & CType(a.Value, ResolveID).m_guid)

                                If btDep = "" Then
                                    btDep = "Get_" & System.Guid.NewGuid().ToString()
                                    Throw New BW2Exception("ID could not be resolved from guid " & CType(a.Value, ResolveID).m_guid)
                                Else
                                    btDeps = btDep & "_Items.Item_ID"
                                End If
                            Else
                                ' Example: [{ResultSet.abc_Items.Item_ID}] becomes the path
                                ' abc_Items.Item_ID.
                                If s.StartsWith("[{resultset.", StringComparison.InvariantCultureIgnoreCase) AndAlso s.EndsWith("}]", StringComparison.InvariantCultureIgnoreCase) Then
                                    s = s.Substring("[{resultset.".Length)
                                    s = s.Substring(0, s.Length - 2)
                                    btDeps = s
                                Else
                                    Throw New BW2Exception("ID could not be resolved from guid " & CType(a.Value, ResolveID).m_guid)
                                End If
                            End If
                        ElseIf TypeOf a.Value Is ResolveConstant Then
                            pr.OverrideReadOnly(CType(a.Value, ResolveConstant).Value)
                            pr.m_OriginalValue = pr.Value
                            pr.m_OldValue = pr.Value
                            pr.m_Changed = False
                            btDeps = ""
                        Else
                            btDeps = CStr(a.Value)
                        End If

                        If btDeps <> "" Then
                            Dim spl() As String = Split(btDeps, ".")
                            ' The path is split at "." into a set name and an optional column:
                            ' abc_Items.Item_ID reads column Item_ID, and a bare set name reads
                            ' the set's first value. A set without data leaves the property
                            ' unchanged.
                            If results.HasData(spl(0)) Then
                                If spl.Length > 1 Then
                                    pr.OverrideReadOnly(results.GetValue(spl(0), spl(1)))
                                Else
                                    pr.OverrideReadOnly(results.GetValue(spl(0)))
                                End If
                                pr.m_OriginalValue = pr.Value
                                pr.m_OldValue = pr.Value
                                pr.m_Changed = False
                            End If
                        End If
                    Catch ex As Exception
                        Me.Trace(ex)
                    End Try
                Next

                ' The script is disposed only after its string items were read above for GUID
                ' resolution, so this call must stay after that loop.
                dbs.Dispose()

                ' The callbacks of the actions that created this item are run through
                ' Application.Invoke, but only while their host exists and is not disposed.
                If refers IsNot Nothing AndAlso refers.Length > 0 Then
                    For i As Integer = 0 To refers.GetUpperBound(0)
                        Dim code As ActionHistoryInfo = refers(i)
                        If code.RefHost IsNot Nothing AndAlso Not code.RefHost.Disposed Then
                            Application.Invoke(New System.EventHandler(AddressOf code.Invoke), Nothing)
                        End If
                    Next
                End If
                ' Existing items of business objects without distributed events only got a local
                ' event in the script, so the application is told about the update directly here.
                If BusinessObject.AllowServerEventsCreateUpdateDelete OrElse cv Then
                    ' The event was raised via PostServerEvent
                Else
                    ' Let the application see local (outself) changes as well
                    Dim sEvent As New ServerEvent
                    With sEvent
                        .ServerEvent_Type_ID = ServerEventEnum.UpdateEvent
                        .ServerEvent_Item_ID = Me.ID
                        .ServerEvent_Item_BOID = BusinessObject.ID
                    End With
                    m_Portal.Application.RaiseItemUpdated(sEvent)
                End If

                ' Closing after the save gives up the reservation on the local object.
                If close AndAlso Not m_Locked Then
                    m_Reserved = False
                End If

                ' Broadcast the ItemReadChanged event for new item
                If cv AndAlso BusinessObject.TrackReads AndAlso Host IsNot Nothing Then
                    ' The creator's read cache is marked read for the new item, matching the read
                    ' record inserted in the script.
                    m_Portal.User.UpdateItemReadCache(Me.ID, True)
                    m_Portal.RaiseItemReadChanged(Me.ID)
                End If
            Catch ex As Exception
                ' Undoes any reservation set while building the script and then lets the error
                ' propagate to the caller.
                m_Reserved = wasReserved
                m_Portal.Trace.BW2Trace(ex, Me)
                Throw
            End Try
        End Sub

#End Region ' Save

    End Class
End Namespace
