' Converts text, placeholders and default values into typed values for a business item's
' properties. FormatText and the rounding helpers are standalone utilities. Current-user tokens
' are resolved by IsCurrentUserStatement and GetCurrentUserValue, and "[{parent.Name}]" style
' placeholders are resolved by walking up m_Parent through GetHierarchicalProperty. LoadProperties
' creates each property, groups it by field into stream-property buckets and hands defaults to
' SetDefaultValue. SetDefaultValue either converts and stores a value at once through
' SetPropValue, or parks "select ..." defaults in a hashtable that the caller must later pass to
' ExecuteDefaultSQLStatements, which runs them in one batch.
Imports System.Data.SqlClient
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports System.ComponentModel

Namespace BusinessObjects
    Partial Public Class BusinessItem
        Implements IDisposable, IntelliSensePropertyProvider, IProgressBarProvider, IControlDataProvider

#Region "Private Fields"

#End Region

#Region "Procedures"

        ''' <summary>
        ''' The format name is matched case-insensitively, and an unrecognised format returns
        ''' Nothing. In SQL mode dates become ODBC timestamp escapes and text becomes a quoted
        ''' literal with embedded quotes doubled, e.g. "upper" on o'neil gives 'O''NEIL'.
        ''' </summary>
        Public Function FormatText(ByVal text As String, ByVal format As String,
                                   ByVal SQLConform As Boolean) As String
            If SQLConform Then
                Select Case format.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                    Case "shortdate"
                        ' In SQL mode both date formats emit the full "yyyy-MM-dd HH:mm:ss"
                        ' timestamp; they differ only in the third ValidateDate argument.
                        Return "{ ts '" & Strings.Format(Controls.InputControl.ValidateDate(text, True, False, Today, ""), "yyyy-MM-dd HH:mm:ss") & "'}"
                    Case "longdate"
                        Return "{ ts '" & Strings.Format(Controls.InputControl.ValidateDate(text, True, True, Today, ""), "yyyy-MM-dd HH:mm:ss") & "'}"
                    Case "upper"
                        Return "'" & Replace(text.ToUpper(System.Globalization.CultureInfo.InvariantCulture), "'", "''") & "'"
                    Case "lower"
                        Return "'" & Replace(text.ToLower(System.Globalization.CultureInfo.InvariantCulture), "'", "''") & "'"
                End Select


            Else
                ' For display, shortdate renders as dd.MM.yyyy and longdate adds HH:mm:ss; case
                ' formats return the text unquoted.
                Select Case format.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                    Case "shortdate"
                        Return Strings.Format(Controls.InputControl.ValidateDate(text, True, False, Today, ""), "dd.MM.yyyy")
                    Case "longdate"
                        Return Strings.Format(Controls.InputControl.ValidateDate(text, True, True, Today, ""), "dd.MM.yyyy HH:mm:ss")
                    Case "upper"
                        Return text.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                    Case "lower"
                        Return text.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                End Select
            End If
        End Function


        ''' <summary>
        ''' Returns number unchanged when it is an exact multiple of delta; otherwise it returns the
        ''' next multiple above, since floor((n+2d)/d-1) equals floor(n/d+1). Example: 7 with delta
        ''' 5 gives floor(2.4)*5 = 10, and -7 gives floor(-0.4)*5 = -5. A zero delta throws on the
        ''' division.
        ''' </summary>
        Friend Shared Function RoundUpDown(ByVal number As Decimal, ByVal delta As Decimal) As Decimal
            Dim z As Decimal = number / delta
            If Math.Floor(z) = z Then Return number Else _
                Return Math.Floor((number + 2 * delta) / delta - 1) * delta

        End Function

        ''' <summary>
        ''' Rounds to the nearest multiple of delta, with halves going toward positive infinity: 12
        ''' with delta 5 gives 10, 12.5 gives 15, and -12.5 gives -10.
        ''' </summary>
        Friend Shared Function RoundNear(ByVal number As Decimal, ByVal delta As Decimal) As Decimal
            Dim z As Decimal = number / delta
            Dim y As Decimal = Math.Floor(z)
            If z - y >= 0.5 Then Return delta * (y + 1) Else Return delta * y
        End Function

        ''' <summary>
        ''' Lowercases the token, then accepts the fixed token names or anything under the three
        ''' dotted prefixes. Every other input yields the Boolean default False.
        ''' </summary>
        Friend Function IsCurrentUserStatement(ByVal s As String) As Boolean
            s = s.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Select Case s
                Case "currentuserid", "currentuserguid", "currentusername", "currentmachinename", "currenttime", "currentdate", "currentdatetime"
                    Return True
            End Select
            If s.StartsWith("currentuserproperty.") OrElse
                s.StartsWith("currentuserfunction.") OrElse
                s.StartsWith("currentuser.") Then
                Return True
            End If
        End Function

        ''' <summary>
        ''' The input is lowercased first, so role names and user property names are looked up in
        ''' lower case.
        ''' </summary>
        Friend Function GetCurrentUserValue(ByVal s As String, Optional ByVal SQLConform As Boolean = False) As Object
            s = s.ToLower(System.Globalization.CultureInfo.InvariantCulture)

            ' 20 is the length of "currentuserfunction.", and 9 is the length of "isinrole(".
            ' Stripping quotes and ")" leaves the bare role, so isinrole('admin') checks "admin".
            ' Results are 1 or 0 so they can be used directly in SQL.
            If s.StartsWith("currentuserfunction.") Then
                s = s.Substring(20)
                If s.StartsWith("isinrole(") Then
                    s = s.Substring(9)
                    s = Replace(s, "'", "")
                    s = Replace(s, ")", "")
                    If Portal.User.IsInRole(s) Then Return 1 Else Return 0
                ElseIf s.StartsWith("issolutiondeveloper(") Then
                    s = s.Substring(20)
                    s = Replace(s, "'", "")
                    s = Replace(s, ")", "")
                    If Portal.User.IsSolutionDeveloper Then Return 1 Else Return 0
                End If
            ElseIf s.StartsWith("currentuser.") Then
                ' 12 is the length of "currentuser."; the remainder is the user property name,
                ' which maps to an index into m_UserProperties.
                s = s.Substring(12)
                If s.Length > 0 Then
                    s = s.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                    Dim PropIndex As Integer = -1
                    If Portal.User.m_UserPropertyNames.TryGetValue(s, PropIndex) Then
                        With Portal.User.m_UserProperties(PropIndex)
                            ' In SQL mode a missing value becomes "0" for ID, decimal and integer
                            ' types and "" for the rest, so the generated statement still has a
                            ' literal. Outside SQL mode Nothing becomes "".
                            If SQLConform AndAlso .Value Is Nothing Then
                                If .DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID OrElse
                                    .DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal OrElse
                                    .DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tInteger Then
                                    Return "0"
                                Else
                                    Return ""
                                End If
                            Else
                                If .Value Is Nothing Then
                                    Return ""
                                Else
                                    Return .Value
                                End If
                            End If
                        End With


                    End If
                End If
            End If

            ' Only plain token names match here. A prefixed token that did not return above has
            ' already been stripped, so it falls through and the function returns Nothing.
            Select Case s
                Case "currentuserid"
                    Return Me.Portal.User.ID
                Case "currentuserguid"
                    Return Me.Portal.User.GUID
                Case "currentusername"
                    Return Me.Portal.User.Name
                Case "currentmachinename"
                    Return System.Environment.MachineName
                Case "currenttime"
                    ' In SQL mode the dates go through GetTimeStamp. currenttime and
                    ' currentdatetime both use Date.Now, and currentdate uses today's midnight.
                    If SQLConform Then Return BusinessProperty.GetTimeStamp(Date.Now, DateFormat.GeneralDate) _
                    Else Return Date.Now
                Case "currentdate"
                    If SQLConform Then Return BusinessProperty.GetTimeStamp(Date.Today, DateFormat.GeneralDate) _
                    Else Return Date.Today
                Case "currentdatetime"
                    If SQLConform Then Return BusinessProperty.GetTimeStamp(Date.Now, DateFormat.GeneralDate) _
                    Else Return Date.Now
            End Select

        End Function

        Friend Function ReplaceHierarchalValues(ByVal ReplaceSource As String, Optional ByVal SQLConform As Boolean = True) As String
            ' Instance shortcut that resolves placeholders relative to this item.
            Return ReplaceHierarchalValues(Me, ReplaceSource, SQLConform)

        End Function

        ''' <summary>
        ''' Placeholders are found in s, an unmodified copy, while the replacements are applied to
        ''' ReplaceSource, so InStr positions stay valid. With "[{a}]", pos=1 and posend=4, so
        ''' Substring(2, 1) yields "a". Replace substitutes every occurrence of the same placeholder
        ''' at once. Unresolvable placeholders stay in the text, and a missing "}]" ends the scan.
        ''' </summary>
        Friend Shared Function ReplaceHierarchalValues(ByVal FromItem As BusinessItem, ByVal ReplaceSource As String, Optional ByVal SQLConform As Boolean = True) As String
            Dim ReplaceKey As String
            Dim s As String = ReplaceSource
            Dim pos As Integer = InStr(s, "[{")
            Do While pos > 0
                Dim posend As Integer = InStr(pos, s, "}]")
                If posend > 0 Then
                    ReplaceKey = s.Substring(pos + 1, posend - pos - 2)

                    Dim p As BusinessProperty = GetHierarchicalProperty(FromItem, ReplaceKey)
                    If p IsNot Nothing Then
                        ' SQL mode inserts the property's SQL literal, and display mode inserts
                        ' its DisplayValue.
                        If SQLConform Then
                            ReplaceSource = Replace(ReplaceSource, "[{" & ReplaceKey & "}]", p.GetValueSQL(True))
                        Else
                            ReplaceSource = Replace(ReplaceSource, "[{" & ReplaceKey & "}]", p.DisplayValue)
                        End If
                    End If
                    ' Scanning resumes at the closing "}]", so the next "[{" found lies after the
                    ' current placeholder.
                    pos = InStr(posend, s, "[{")
                Else
                    pos = 0
                End If

            Loop
            Return ReplaceSource
        End Function

        ''' <summary>
        ''' True only for the exact shape "alias.property", with or without [{ }], where alias is a
        ''' key of m_Replacement.OpenedItems. "Order.Number" qualifies, but "Number" and "a.b.c" do
        ''' not.
        ''' </summary>
        Private Function IsReplacementStatement(ByVal Key As String) As Boolean
            If m_Replacement Is Nothing Then Return False

            Dim s As String = ""
            If Key.StartsWith("[{") AndAlso Key.EndsWith("}]") Then s = Key.Substring(2, Key.Length - 4) _
            Else s = Key

            Dim NameList As String() = Split(s, ".")
            If NameList.GetUpperBound(0) = 1 AndAlso m_Replacement.OpenedItems.ContainsKey(NameList(0)) Then Return True Else Return False
        End Function

        ''' <summary>
        ''' Returns "" when there is no replacement context or the key is not two dotted parts. It
        ''' returns the opened item's property value when both names exist, and Nothing otherwise.
        ''' </summary>
        Private Function GetReplacementValue(ByVal Key As String) As Object
            If m_Replacement Is Nothing Then Return ""
            Dim s As String = ""
            If Key.StartsWith("[{") AndAlso Key.EndsWith("}]") Then s = Key.Substring(2, Key.Length - 4) _
            Else s = Key

            Dim NameList As String() = Split(s, ".")
            If NameList.GetUpperBound(0) <> 1 Then Return ""

            Dim ht As Hashtable = m_Replacement.OpenedItems
            If ht.ContainsKey(NameList(0)) Then
                Dim bi As BusinessItem = CType(ht.Item(NameList(0)), BusinessItem)
                If bi.Properties.Exists(NameList(1)) Then Return bi.Properties(NameList(1)).Value
            End If

        End Function

        ''' <summary>
        ''' Resolves keys such as "parent.parent.Amount": every segment before the last must be
        ''' "parent" (case-insensitive) and moves one level up, and the last segment names the
        ''' property. Any other leading segment, or a missing or closed parent, gives Nothing. A key
        ''' with no dots reads from the starting item itself.
        ''' </summary>
        Friend Shared Function GetHierarchicalProperty(ByVal FromItem As BusinessItem, ByVal Key As String) As BusinessProperty
            If FromItem.m_ClassGUID = "" OrElse FromItem.m_App Is Nothing Then Return Nothing
            Dim s As String = ""
            If Key.StartsWith("[{") AndAlso Key.EndsWith("}]") Then s = Key.Substring(2, Key.Length - 4) _
            Else s = Key

            ' A BrowseLayoutItem starts from its parent, and from its grandparent when that level
            ' is still open, so layout items resolve against the item they display.
            If TypeOf (FromItem) Is BrowseLayoutItem Then
                FromItem = FromItem.m_Parent
                If FromItem IsNot Nothing AndAlso
                    FromItem.Parent IsNot Nothing AndAlso
                    Not FromItem.Parent.IsClosed Then FromItem = FromItem.m_Parent

            End If

            If FromItem Is Nothing Then Return Nothing

            Dim NameList As String() = Split(s, ".")
            For i As Integer = 0 To NameList.GetUpperBound(0) - 1
                If Not String.Equals(NameList(i), "parent", StringComparison.InvariantCultureIgnoreCase) Then Return Nothing

                If FromItem.m_Parent IsNot Nothing AndAlso Not FromItem.Parent.IsClosed Then
                    FromItem = FromItem.m_Parent
                Else
                    Return Nothing
                End If

            Next

            ' The property must exist on the item reached; otherwise the result is Nothing.
            If FromItem IsNot Nothing AndAlso FromItem.Properties IsNot Nothing AndAlso FromItem.Properties.Exists(NameList(NameList.GetUpperBound(0))) Then Return FromItem.Properties(NameList(NameList.GetUpperBound(0)))
            Return Nothing

        End Function


        Friend Shared Function GetHierarchicalValue(ByVal FromItem As BusinessItem, ByVal Key As String) As Object
            ' Returns the resolved property's Value, or Nothing when the key cannot be resolved.
            Dim p As BusinessProperty = GetHierarchicalProperty(FromItem, Key)
            If p IsNot Nothing Then Return p.Value

        End Function

        Friend Function GetHierarchicalValue(ByVal Key As String) As Object
            Return GetHierarchicalValue(Me, Key)
        End Function

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' When true, ExecuteDefaultSQLStatements skips the deferred default queries entirely.
        ''' </summary>
        Public ReadOnly Property SuppressSubRequests() As Boolean
            Get
                Return m_CreatingWithoutSubrequests
            End Get
        End Property

        ''' <summary>
        ''' Passes straight through to the property collection's own flag.
        ''' </summary>
        Public Property SuppressPropertyChanged() As Boolean
            Get
                Return m_Properties.SuppressPropertyChanged
            End Get
            Set(ByVal value As Boolean)
                m_Properties.SuppressPropertyChanged = value
            End Set
        End Property

        ''' <summary>
        ''' The collector is copied into two parallel arrays in a single enumeration, so index i
        ''' pairs each property with its statement. It relies on GetSQLValues returning one value
        ''' per statement in the same order. Each statement is run through ReplaceSQL before
        ''' execution.
        ''' </summary>
        Friend Sub ExecuteDefaultSQLStatements(ByVal StatementCollector As Hashtable, Optional ByVal DoRaise As Boolean = False)
            If Not m_CreatingWithoutSubrequests Then
                Dim BPropArray(StatementCollector.Count - 1) As BusinessProperty
                Dim StatementArray(StatementCollector.Count - 1) As String
                Dim i As Integer
                For Each de As DictionaryEntry In StatementCollector
                    BPropArray(i) = CType(de.Key, BusinessProperty)
                    StatementArray(i) = ReplaceSQL(CStr(de.Value), False, Nothing, False)
                    i += 1
                Next
                Dim l() As Object = GetSQLValues(StatementArray)
                For i = 0 To BPropArray.GetUpperBound(0)
                    SetPropValue(BPropArray(i), l(i), DoRaise)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Empty hook that derived classes can override.
        ''' </summary>
        Public Overridable Sub OnBeforeSaveImport()

        End Sub
        ''' <summary>
        ''' The value is converted to a string, and a failed conversion gives "". Values starting
        ''' with "select " are deferred into the collector keyed by property; Hashtable.Add throws
        ''' if the same property is deferred twice, and m_DefaultSet is not set for them here. Other
        ''' values pass through ReplaceSQL and are stored at once.
        ''' </summary>
        Friend Sub SetDefaultValue(ByVal p As BusinessProperty,
            ByVal Val As Object,
            ByVal SQLStatementCollector As Hashtable,
            Optional ByVal DoRaise As Boolean = False)
            Dim s As String
            Try
                s = CStr(Val)
            Catch
                s = ""
            End Try
            If s IsNot Nothing AndAlso s.StartsWith("select ", StringComparison.InvariantCultureIgnoreCase) Then
                SQLStatementCollector.Add(p, s)
            Else
                s = ReplaceSQL(s, False, Nothing, False)
                SetPropValue(p, s, DoRaise)
                p.m_DefaultSet = True
            End If
        End Sub

        ''' <summary>
        ''' Coerces Val to the property's data type, and failed conversions fall back to False, an
        ''' empty Date, 0.0, 0L or "". Boolean strings count as True only for "true" in any case or
        ''' "1". Binary, bytes and color are always cleared. Decimal values are stored as Double.
        ''' </summary>
        Friend Sub SetPropValue(ByVal p As BusinessProperty,
            ByVal Val As Object,
            Optional ByVal DoRaise As Boolean = False)

            Select Case p.DataType
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                    If TypeOf (Val) Is String Then
                        If String.Equals(CStr(Val), "true", StringComparison.InvariantCultureIgnoreCase) OrElse _
                        CStr(Val) = "1" Then
                            Val = True
                        Else
                            Val = False
                        End If
                    Else
                        Try
                            Val = CBool(Val)
                        Catch
                        End Try
                    End If


                Case BusinessProperty.BusinessPropertyDataTypeEnum.tBinary, BusinessProperty.BusinessPropertyDataTypeEnum.tBytes, BusinessProperty.BusinessPropertyDataTypeEnum.tColor
                    Val = Nothing
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                    Try
                        Val = CDate(Val)
                    Catch ex As Exception
                        Val = New Date
                    End Try
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                    Try
                        Val = CDbl(Val)
                    Catch ex As Exception
                        Val = 0.0
                    End Try
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tID
                    ' Empty or bare line-break strings become ID 0 without reaching CLng, so ""
                    ' and vbCrLf give 0 while "42" gives 42.
                    If TypeOf (Val) Is String AndAlso (CStr(Val) = "" OrElse CStr(Val) = vbCrLf OrElse CStr(Val) = vbLf OrElse CStr(Val) = vbCr) Then
                        Val = 0L
                    Else
                        Try
                            Val = CLng(Val)
                        Catch ex As Exception
                            Val = 0L
                        End Try
                    End If

                Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger
                    Try
                        Val = CLng(Val)
                    Catch ex As Exception
                        Val = 0L
                    End Try
                Case BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
                    Try
                        Val = CStr(Val)
                    Catch ex As Exception
                        Val = ""
                    End Try
                Case Else
                    Try
                        Val = CStr(Val)
                    Catch ex As Exception
                        Val = ""
                    End Try
            End Select
            ' m_OnFill stays set across the list selection and the OverrideReadOnly write, and is
            ' cleared afterwards.
            If DoRaise = False Then p.m_OnFill = True

            ' Clears any selection, then selects the first list item whose key equals the value
            ' under the same type conversion. No match leaves nothing selected. Keys must convert
            ' to the property's type, because these conversions are not guarded.
            If p.ListItems IsNot Nothing Then
                p.ListItems.ClearSelection()
                For i As Integer = 0 To p.ListItems.Count - 1
                    Select Case p.DataType
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                            If CDate(p.ListItems(i).Key) = CDate(Val) Then
                                p.ListItems(i).Selected = True
                                Exit For
                            End If
                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                            If CDbl(p.ListItems(i).Key) = CDbl(Val) Then
                                p.ListItems(i).Selected = True
                                Exit For
                            End If

                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tID
                            If CLng(p.ListItems(i).Key) = CLng(Val) Then
                                p.ListItems(i).Selected = True
                                Exit For
                            End If

                        Case Else
                            If CStr(p.ListItems(i).Key) = CStr(Val) Then
                                p.ListItems(i).Selected = True
                                Exit For
                            End If
                    End Select

                Next

            End If

            ' With DoRaise the normal Value setter is used. Otherwise OverrideReadOnly writes even
            ' to read-only properties, and the property is marked changed.
            If DoRaise Then
                p.Value = Val
            Else
                p.OverrideReadOnly(Val)

                p.m_OnFill = False
                p.m_Changed = True
            End If
        End Sub


        ''' <summary>
        ''' Adds one property per PropertyInfo. For Field "CalculatedProperties", the SQL
        ''' calculation becomes the default and the property becomes read-only and unsaved.
        ''' SetDefaults is also cleared, and because it is the parameter itself this affects every
        ''' later iteration. Any "select" defaults land in HTSQLs, which the caller later passes to
        ''' ExecuteDefaultSQLStatements.
        ''' </summary>
        Friend Sub LoadProperties(ByVal PInfos As PropertyInfos, ByVal SetDefaults As Boolean, ByVal HTSQLs As Hashtable, Optional ByVal Field As String = "")
            For i As Integer = 0 To PInfos.Count - 1
                Dim pi As PropertyInfo = PInfos(i)
                Dim p As BusinessProperty = m_Properties.Add(pi)
                p.m_AddedByCode = False
                p.MustNotSave = False
                Dim FieldVal As String
                If Field = "CalculatedProperties" Then
                    SetDefaultValue(p, p.m_Info.m_SQLCalculation, HTSQLs, False)
                    p.ReadOnly = True
                    p.m_MustNotSave = True
                    p.m_Changed = False
                    SetDefaults = False
                Else
                    ' An explicit Field overrides each property's own field name.
                    If Field = "" Then FieldVal = p.m_Info.m_Field _
                    Else FieldVal = Field

                    If FieldVal <> "" Then

                        FieldVal = FieldVal.ToLower(System.Globalization.CultureInfo.InvariantCulture)

                        ' The alias is the last "_" segment of the field plus the property name.
                        ' Field "orders_customer" with property "Name" gives "customer_name". The
                        ' alias is registered only when no explicit Field was given, and Add
                        ' throws on a duplicate alias.
                        Dim TableField As String() = Split(FieldVal, "_")
                        Dim FieldVal2 As String = TableField(TableField.GetUpperBound(0)) & "_" & p.m_Info.m_Name
                        If Field = "" Then
                            m_Properties.m_PropertiesByAlias.Add(FieldVal2.ToLower(System.Globalization.CultureInfo.InvariantCulture), p)
                        End If
                        ' Properties are grouped into one BusinessStreamProperties per lowercase
                        ' field name, created the first time that field appears.
                        Dim sp As BusinessStreamProperties
                        If Not m_StreamProps.ContainsKey(FieldVal) Then
                            sp = New BusinessStreamProperties(FieldVal)
                            m_StreamProps.Add(FieldVal, sp)
                        Else
                            sp = CType(m_StreamProps(FieldVal), BusinessStreamProperties)
                        End If
                        sp.Add(p)
                    End If
                End If
                ' Only non-empty defaults are applied; deferred select defaults go into HTSQLs.
                If SetDefaults AndAlso p.m_Info.m_Default <> "" Then SetDefaultValue(p, p.m_Info.m_Default, HTSQLs, False)
            Next

        End Sub


#End Region

    End Class

End Namespace
