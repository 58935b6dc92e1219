' Checks whether a pending change to an owner item's company security settings (a removed setting,
' an added company, or a changed active flag) would conflict with related items, and throws when
' it would. BuildQuery chains SQL common table expressions: the owner's existing settings, the
' company set after the change, the owner's active flag, then subclass-supplied tables of less and
' more restrictive items. Each of these becomes a violations set tagged 1, -1 or 2. Callers set
' DeletedSecurityId or AddedCompanyId and then call Assert. Assert consults SkipValidation, builds
' and runs the query, and reports the first violating row. The subclass Append hooks write
' straight into m_Query, so they only produce valid SQL when called from inside BuildQuery.
Imports System.Text
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools

Public MustInherit Class CompanySecurityValidation

    ''' <summary>
    ''' Rebuilt from scratch on every BuildQuery call, and shared with subclasses, whose Append
    ''' hooks add their SQL fragments to it.
    ''' </summary>
    Protected m_Query As StringBuilder
    ''' <summary>
    ''' Stays Nothing when the instance is created from an ID alone; SkipValidation and the
    ''' GetOwnerProperty helpers then fall back to their no-owner results.
    ''' </summary>
    Protected m_biOwner As BusinessItem
    Private m_OwnerId As Int64
    ''' <summary>
    ''' Zero means no setting is being removed; otherwise that setting row is excluded from
    ''' tNewSettings.
    ''' </summary>
    Private m_DeletedSecurityId As Int64
    ''' <summary>
    ''' Zero means no company is being added; otherwise the ID is unioned into tNewSettings.
    ''' </summary>
    Private m_AddedCompanyId As Int64

    ''' <summary>
    ''' A value is written into tSettingsActive as a constant 1 or 0; Nothing makes the query
    ''' compute the flag through AppendOwnerSecurityActive.
    ''' </summary>
    Protected MustOverride ReadOnly Property SecurityActive As Boolean?

    ''' <summary>
    ''' Output follows the closing parenthesis of tSettingsActive, so each emitted table must begin
    ''' with a comma to keep the WITH list valid.
    ''' </summary>
    Protected MustOverride Sub AppendDependentTables()
    Protected MustOverride Sub AppendOwnerSecurityActive()
    ''' <summary>
    ''' Must emit a SELECT body exposing Item_ID and ItemSecurityActive, because
    ''' tLessRestrictiveViolations reads both columns from it.
    ''' </summary>
    Protected MustOverride Sub AppendLessRestrictive()
    Protected MustOverride Sub AppendMoreRestrictive()

    Public Sub New(ownerId As Long)
        Me.m_OwnerId = ownerId
    End Sub

    Public Sub New(biOwner As BusinessItem)
        Me.m_OwnerId = biOwner.ID
        Me.m_biOwner = biOwner
    End Sub

    Public ReadOnly Property OwnerId As Long
        Get
            Return Me.m_OwnerId
        End Get
    End Property

    Public Property DeletedSecurityId As Int64
        Get
            Return Me.m_DeletedSecurityId
        End Get
        Set(value As Int64)
            Me.m_DeletedSecurityId = value
        End Set
    End Property

    Public Property DeletedCompanyId As Long
        Get
            Return 0
        End Get
        Set(value As Long)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property AddedCompanyId As Int64
        Get
            Return Me.m_AddedCompanyId
        End Get
        Set(value As Int64)
            Me.m_AddedCompanyId = value
        End Set
    End Property

    ''' <summary>
    ''' Table order matters: each CTE may only reference tables defined above it, and the violation
    ''' tables read tNewSettings and tSettingsActive.
    ''' </summary>
    Private Sub BuildQuery()
        m_Query = New StringBuilder
        m_Query.AppendLine("WITH tExistingSettings AS (")
        ' OwnerId is a Long appended as a number, so no quoting is needed.
        m_Query.Append("SELECT ItemSecuritySetting_ID, ItemSecuritySetting_Related_Item_ID FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = ").Append(Me.OwnerId).AppendLine()
        m_Query.AppendLine(")")
        AppendNewSettingsTable()
        AppendSettingsActiveTable()
        AppendDependentTables()
        m_Query.AppendLine(", tLessRestrictive AS (")
        AppendLessRestrictive()
        m_Query.AppendLine(")")
        m_Query.AppendLine(", tMoreRestrictive AS (")
        AppendMoreRestrictive()
        m_Query.AppendLine(")")
        m_Query.AppendLine(", tWithCompanyAssignment AS (")
        AppendWithCompanyAssignment()
        m_Query.AppendLine(")")
        'More Restrictive (New true instead of false)
        m_Query.AppendLine(", tMoreRestrictiveViolations AS (")
        ' When the new owner state is active, an item is flagged if the left join finds no active
        ' setting for it (NULLs make the NOT EXISTS true) or if one of its related companies is
        ' absent from tNewSettings; GROUP BY reduces the joined rows to one per item.
        m_Query.AppendLine("SELECT Item_ID FROM tMoreRestrictive")
        m_Query.AppendLine("LEFT JOIN terpItemsSecuritySettings ON ItemSecuritySetting_Item_ID = Item_ID AND ItemSecurityActive = 1")
        m_Query.AppendLine("WHERE EXISTS (SELECT 1 FROM tSettingsActive WHERE ItemSecurityActive = 1) AND ")
        m_Query.Append("(ItemSecurityActive = 0 OR NOT EXISTS (")
        m_Query.AppendLine("SELECT 1 FROM tNewSettings WHERE tNewSettings.ItemSecuritySetting_Related_Item_ID = terpItemsSecuritySettings.ItemSecuritySetting_Related_Item_ID")
        m_Query.AppendLine(")) GROUP BY Item_ID)")
        'Less Restrictive (Missing or false instead of true)
        m_Query.AppendLine(", tLessRestrictiveViolations AS (")
        ' Pairs each item with every new company (ON 1 = 1). An active item is flagged if the
        ' owner becomes inactive or if it lacks a setting for any new company; e.g. new companies
        ' {A, B} and an item holding only A fails on the B row.
        m_Query.AppendLine("SELECT Item_ID FROM tLessRestrictive")
        m_Query.AppendLine("LEFT JOIN tNewSettings ON 1 = 1")
        m_Query.AppendLine("WHERE ItemSecurityActive = 1 AND (")
        m_Query.AppendLine("EXISTS (SELECT 1 FROM tSettingsActive WHERE ItemSecurityActive = 0) ")
        m_Query.AppendLine("OR NOT EXISTS (SELECT 1 FROM terpItemsSecuritySettings ")
        m_Query.AppendLine("WHERE terpItemsSecuritySettings.ItemSecuritySetting_Item_ID = Item_ID AND ")
        m_Query.AppendLine("terpItemsSecuritySettings.ItemSecuritySetting_Related_Item_ID = tNewSettings.ItemSecuritySetting_Related_Item_ID")
        m_Query.AppendLine(")) GROUP BY Item_ID)")
        'With Company Assignment
        m_Query.AppendLine(", tWithCompanyAssignmentViolations AS (")
        ' Flags assigned items only while the owner stays active and their company is no longer in
        ' tNewSettings; the base AppendWithCompanyAssignment yields no rows.
        m_Query.AppendLine("SELECT Item_ID FROM tWithCompanyAssignment WHERE EXISTS (SELECT 1 FROM tSettingsActive WHERE ItemSecurityActive = 1) AND NOT EXISTS (SELECT 1 FROM tNewSettings WHERE ItemSecuritySetting_Related_Item_ID = Company_ID)")
        m_Query.AppendLine(")")
        m_Query.AppendLine(", tViolations AS (")
        ' UNION removes exact duplicates only, so one item can still appear once per violation
        ' type.
        m_Query.AppendLine("SELECT Item_ID, 1 AS ViolationType FROM tMoreRestrictiveViolations")
        m_Query.AppendLine("UNION")
        m_Query.AppendLine("SELECT Item_ID, -1 AS ViolationType FROM tLessRestrictiveViolations")
        m_Query.AppendLine("UNION")
        m_Query.AppendLine("SELECT Item_ID, 2 AS ViolationType FROM tWithCompanyAssignmentViolations")
        m_Query.AppendLine(")")
        ' The join supplies Item_BOID, which Assert uses to caption the item's business object
        ' type.
        m_Query.AppendLine("SELECT tViolations.Item_ID, Item_BOID, ViolationType FROM tViolations")
        m_Query.AppendLine("JOIN tbw2Items ON tbw2Items.Item_ID = tViolations.Item_ID")
    End Sub

    ''' <summary>
    ''' Yields the related-company set as it will be after the change. Example: settings 10→A and
    ''' 11→B, DeletedSecurityId = 11 and AddedCompanyId = C give {A, C}.
    ''' </summary>
    Private Sub AppendNewSettingsTable()
        m_Query.AppendLine(", tNewSettings AS (")
        m_Query.Append("SELECT ItemSecuritySetting_Related_Item_ID FROM tExistingSettings ")
        If DeletedSecurityId <> 0 Then
            m_Query.Append("WHERE ItemSecuritySetting_ID <> ").Append(Me.DeletedSecurityId)
        ElseIf DeletedCompanyId <> 0 Then
            m_Query.Append("WHERE ItemSecuritySetting_Related_Item_ID <> ").Append(Me.DeletedCompanyId)
        End If
        If AddedCompanyId <> 0 Then
            ' Ends the FROM/WHERE line so that UNION starts on its own line.
            m_Query.AppendLine()
            m_Query.AppendLine("UNION")
            m_Query.Append("SELECT ").Append(AddedCompanyId).AppendLine(" AS ItemSecuritySetting_Related_Item_ID")
        End If
        m_Query.AppendLine(")")
    End Sub

    Private Sub AppendSettingsActiveTable()
        m_Query.AppendLine(", tSettingsActive AS (")
        If SecurityActive.HasValue Then
            m_Query.Append("SELECT ").Append(If(SecurityActive.GetValueOrDefault, "1", "0")).Append(" AS ItemSecurityActive").AppendLine()
        Else
            m_Query.Append("SELECT CASE WHEN ")
            ' Must write a SQL condition, since it is placed between CASE WHEN and THEN.
            AppendOwnerSecurityActive()
            m_Query.Append(" THEN 1 ELSE 0 END AS ItemSecurityActive")
            m_Query.AppendLine()
        End If
        m_Query.AppendLine(")")
    End Sub

    Protected Overridable Sub AppendWithCompanyAssignment()
        ' Returns no rows but has the column shape that tWithCompanyAssignmentViolations expects,
        ' so the query stays valid unless a subclass overrides this.
        m_Query.AppendLine("SELECT 0 AS Item_ID, 0 AS Company_ID FROM tbw2Items WHERE 1 = 0")
    End Sub

    Protected Overridable Function SkipValidation() As Boolean
        ' Skips when the cached ID list under this fixed key has at most one entry.
        If Portal.CurrentInstance.Cache.GetCachedIDs("73282322-ad0b-4ad0-a08c-4af49deee133").Count <= 1 Then
            Return True
        End If
        ' For a loaded, open and already saved owner with a field list, the query runs only if one
        ' of the listed fields has changed. Without an owner, for a new item or with no list,
        ' validation always runs.
        If Not m_biOwner Is Nothing AndAlso Not m_biOwner.IsClosed AndAlso m_biOwner.ID <> 0 AndAlso Not ValidationRelevantFieldNames Is Nothing Then
            'only invoke when something has changed
            For Each fieldName In ValidationRelevantFieldNames
                If m_biOwner.Properties.Exists(fieldName) AndAlso m_biOwner.Properties(fieldName).HasChanged Then
                    Return False
                End If
            Next
            Return True
        End If
        Return False
    End Function

    Protected Overridable ReadOnly Property ValidationRelevantFieldNames As IEnumerable(Of String)
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Throws an ApplicationException for the first violation; returns quietly when skipped or when
    ''' no rows come back.
    ''' </summary>
    Public Sub Assert()
        If SkipValidation() Then
            Return
        End If
        BuildQuery()
        Dim tableViolations As Table = Portal.CurrentInstance.GetTable(m_Query.ToString)
        If tableViolations.RowCount > 0 Then
            ' Only row 0 is named; the number of remaining rows becomes the last format argument,
            ' e.g. 3 rows pass 2.
            Dim itemId = CType(tableViolations.GetValue(0, "Item_ID"), Int64)
            Dim itemBOID = CType(tableViolations.GetValue(0, "Item_BOID"), Int64)
            Dim violationType = CType(tableViolations.GetValue(0, "ViolationType"), Integer)

            Throw New ApplicationException(String.Format(
                                           Portal.CurrentInstance.Translation.GetFieldCurrentCaption("CompanySecurity.RuleViolated", Nothing),
                                           Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos(itemBOID).CurrentCaption,
                                           Portal.CurrentInstance.Cache.GetItemTextMedium(itemId),
                                           tableViolations.RowCount - 1))
        End If
    End Sub

    Protected Function GetOwnerPropertyBooleanValue(ByVal propertyName As String) As Boolean?
        ' Returns Nothing when there is no owner, the owner is closed or the property does not
        ' exist.
        If Not m_biOwner Is Nothing AndAlso Not m_biOwner.IsClosed AndAlso m_biOwner.Properties.Exists(propertyName) Then
            Return CType(m_biOwner.Properties(propertyName).Value, Boolean)
        Else
            Return Nothing
        End If
    End Function

    Protected Function GetOwnerPropertyInt64Value(ByVal propertyName As String) As Int64?
        ' A property whose value is a ResolveID is treated like a missing one and yields Nothing.
        If Not m_biOwner Is Nothing AndAlso Not m_biOwner.IsClosed AndAlso m_biOwner.Properties.Exists(propertyName) AndAlso Not TypeOf m_biOwner.Properties(propertyName).Value Is ResolveID Then
            Return CType(m_biOwner.Properties(propertyName).Value, Int64)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' All or nothing: if any named property is missing or holds a ResolveID, the result is
    ''' Nothing; otherwise the IDs come back in argument order.
    ''' </summary>
    Protected Function GetOwnerPropertyInt64Values(ParamArray propertyNames As String()) As IEnumerable(Of Int64)
        If Not m_biOwner Is Nothing AndAlso Not m_biOwner.IsClosed Then
            Dim ids As New List(Of Int64)
            For Each propertyName In propertyNames
                If m_biOwner.Properties.Exists(propertyName) AndAlso Not TypeOf m_biOwner.Properties(propertyName).Value Is ResolveID Then
                    ids.Add(CType(m_biOwner.Properties(propertyName).Value, Int64))
                Else
                    Return Nothing
                End If
            Next
            Return ids
        Else
            Return Nothing
        End If
    End Function

End Class
