Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global
Imports Nortavex.ObjectModel

Namespace BusinessObjects

    ''' <summary>
    ''' Describes one foreign-key column to write after the save: Field in Table of the item
    ''' ItemGuid receives the ID of the item RefGuid.
    ''' </summary>
    Public Class ResolveStruct
        Public RefGuid As String
        Public ItemGuid As String
        Public Field As String
        Public Table As String

        Public Sub New(ByVal RefGuid As String, ByVal ItemGuid As String, ByVal field As String, ByVal table As String)
            Me.RefGuid = RefGuid
            Me.ItemGuid = ItemGuid
            Me.Field = field
            Me.Table = table
        End Sub

        ''' <summary>
        ''' Only appends one UPDATE per entry to dbs; nothing runs here. Every entry in ToResolve
        ''' must be a ResolveStruct, or the loop throws InvalidCastException.
        ''' </summary>
        Public Shared Sub Resolve(ByVal portal As Portal, ByVal dbs As DBScript, ByVal ToResolve As ArrayList)
            Dim rs As ResolveStruct
            For Each rs In ToResolve
                Dim itemId As String = rs.ItemGuid
                Dim refId As String = rs.RefGuid
                ' Entries with an empty RefGuid are skipped and leave the column unchanged.
                If refId <> "" Then
                    ' Values starting with "[{" are already result-set placeholders and numeric
                    ' values are already IDs, so both go into the SQL as they are; anything else
                    ' is treated as a guid.
                    If Not refId.StartsWith("[{") AndAlso Not IsNumeric(refId) Then
                        refId = ResolveID.FromGuid(dbs, refId)
                    End If
                    If Not itemId.StartsWith("[{") AndAlso Not IsNumeric(itemId) Then
                        itemId = ResolveID.FromGuid(dbs, itemId)
                    End If
                    ' The key column is the table prefix followed by "ID", so a prefix "Ab" gives
                    ' the column "AbID".
                    Dim tabprefix As String = portal.ConfigurationInfo.GetTableInfo(rs.Table).Prefix
                    dbs.AddSQL("UPDATE " & rs.Table & " SET " & rs.Field & "=" & refId & " WHERE " & tabprefix & "ID=" & itemId)
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Resolves an item guid to its server-side Item_ID during a save. SaveToDBScript must run
    ''' before ToResolverString or GetResolvedData, since both use the result-set name it stores.
    ''' </summary>
    Public Class ResolveID
        Implements IResolveID

        Friend m_AutoLookup As Boolean = False
        Friend m_guid As String
        Private m_isg As String = ""
        Private ReadOnly m_BOId As Long = 0

        ''' <summary>
        ''' Instanciate a resolver for guid
        ''' </summary>
        ''' <param name="uniqueId">ItemUniqueId initialy containing guid. It will be updated during the save process.</param>
        ''' <param name="autoLookup">set to true if the resolver should lookup the item table, false if the xxx_guid table is available only</param>
        <CLSCompliant(False)>
        Public Sub New(uniqueId As ItemUniqueId, autoLookup As Boolean)
            ' A guid is required; null or empty fails here, when the resolver is built, rather
            ' than later during the save.
            If String.IsNullOrEmpty(uniqueId.Guid) Then
                Throw New ArgumentException("ResolveID requires a valid guid")
            End If

            m_guid = uniqueId.Guid
            m_BOId = uniqueId.Boid
            m_AutoLookup = autoLookup
        End Sub

        ''' <summary>
        ''' Instanciate a resolver for guid without auto-lookup mode
        ''' </summary>
        ''' <param name="uniqueId">ItemUniqueId initialy containing guid. It will be updated during the save process.</param>
        <CLSCompliant(False)>
        Public Sub New(uniqueId As ItemUniqueId)
            Me.New(uniqueId, False)
        End Sub

        Public Sub New(ByVal Guid As String)
            Me.New(New ItemUniqueId(Guid))
        End Sub


        Public Sub New(ByVal Guid As String, ByVal AutoLookup As Boolean)
            Me.New(New ItemUniqueId(Guid), AutoLookup)
        End Sub

        ''' <summary>
        ''' returns a resolver string for a guid if this guid was inserted in the transaction.
        ''' </summary>
        ''' <param name="dbs">The DBScript if the transaction is in progress</param>
        ''' <param name="ItemGuid">The guid of the entity to be resolved</param>
        ''' <returns>return a resolver string for a guid if this guid was inserted in the transaction, otherwise throw an exception</returns>
        Public Shared Function GetResolverString(ByVal dbs As DBScript, ByVal ItemGuid As String) As String
            ' A non-empty entry under "BW2ItemSaveGuid.<guid>" means the item was inserted in this
            ' script, and it names the table whose result set holds the new ID.
            Dim tablename As String = dbs.StringItem("BW2ItemSaveGuid." & ItemGuid)
            If tablename <> "" Then
                Return "[{ResultSet." & tablename & "_Items.Item_ID}]"
            Else
                Throw New BW2Global.BW2Exception("Item has not been saved. No resolve guid available.")
            End If
        End Function

        ''' <summary>
        ''' returns a resolver string for a guid based on a dbscript. If the guid was not inserted in the current transaction,
        ''' an sql subselect is constructed to resolve the guid.
        ''' </summary>
        ''' <param name="dbs">The dbscript to be checked.</param>
        ''' <param name="ItemGuid">The guid to resolve</param>
        ''' <returns>A resolve string for the guid</returns>
        Public Shared Function FromGuid(ByVal dbs As DBScript, ByVal ItemGuid As String) As String
            Dim tablename As String = dbs.StringItem("BW2ItemSaveGuid." & ItemGuid)
            If tablename <> "" Then
                Return "[{ResultSet." & tablename & "_Items.Item_ID}]"
            Else
                ' Fallback for items already in the database. Single quotes are doubled so the
                ' guid stays inside the literal, so a'b becomes 'a''b'.
                Return "(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & Replace(ItemGuid, "'", "''") & "')"
            End If
        End Function

        Public Function ResolverString(ByVal dbs As DBScript) As String
            Dim tablename As String = dbs.StringItem("BW2ItemSaveGuid." & m_guid)
            If tablename <> "" Then
                Return "[{ResultSet." & tablename & "_Items.Item_ID}]"
            Else
                Throw New BW2Global.BW2Exception("Item has not been saved. No resolve guid available.")
            End If
        End Function

        Public ReadOnly Property InValue() As String Implements IResolveID.InValue
            Get
                Return m_guid
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return ""
        End Function
        Public Function GetResolvedData(ByVal rs As OblaTec.BW2Browser.Database.ResultSet) As Object Implements IResolveID.GetResolvedData
            Return rs.GetValue(m_isg & "_Items", "Item_ID")
        End Function

        ''' <summary>
        ''' Retrieve the resolve string requested to gather the serverside id.
        ''' </summary>
        ''' <returns>the serverside id resolver string</returns>
        Public Function ToResolverString() As String Implements IResolveID.ToResolverString
            If m_isg <> "" Then
                Return "[{ResultSet." & m_isg & "_Items.Item_ID}]"
            Else
                Throw New BW2Global.BW2Exception("Item has not been saved. No resolve guid available.")
            End If
        End Function

        ''' <summary>
        ''' Inserts into the DBScript the code to gather the serversideid
        ''' </summary>
        ''' <param name="dbs">The dbscript to modify</param>
        ''' <param name="tranScript">The transaction main dbscript to modify</param>
        ''' <param name="bp">the businessPropertyid</param>
        Public Overloads Sub SaveToDBScript(ByVal dbs As DBScript, ByVal tranScript As DBScript, ByVal bp As BusinessProperty) Implements IResolveID.SaveToDBScript
            ' An item inserted in this script already has a result set, so its name is reused and
            ' no extra select is added.
            Dim tablename As String = dbs.StringItem("BW2ItemSaveGuid." & m_guid)
            If tablename <> "" Then
                m_isg = tablename
                Return
            End If

            If m_AutoLookup Then
                ' Naming the select "<guid>_Items" gives it the same placeholder shape as a saved
                ' item, so ToResolverString and GetResolvedData need no separate case.
                m_isg = m_guid
                dbs.Addselect(m_isg & "_Items", "SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & Replace(m_guid, "'", "''") & "'")
            Else
                ' Without auto-lookup, only items inserted in the same script can be resolved.
                Throw New BW2Global.BW2Exception("Item has not been saved. No resolve guid available.")

            End If
        End Sub

        Public ReadOnly Property BOId() As Long Implements IResolveID.BOId
            Get
                Return m_BOId
            End Get
        End Property
    End Class

    Public Class ResolveConstant
        Friend m_value As Object
        Public Sub New(ByVal value As Object)
            m_value = value
        End Sub

        Public ReadOnly Property Value() As Object
            Get
                Return m_value
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return ""
        End Function
    End Class

    ''' <summary>
    ''' Takes the next number from a counter row while a new item is saved. m_key is a new guid per
    ''' instance, so several counters in one script get distinct result-set names.
    ''' </summary>
    Public Class ResolveAutoNumber
        Implements IResolver
        Private m_tabname As String
        Private m_numfield As String
        Private m_where As String
        Private m_key As String

        Public Sub New(ByVal tabname As String, ByVal numfield As String, ByVal where As String)
            m_tabname = tabname
            m_numfield = numfield
            m_where = where
            m_key = System.Guid.NewGuid.ToString
        End Sub

        Public Sub SaveToDBScript(ByVal dbs As Database.DBScript, ByVal tranScript As Database.DBScript, ByVal bp As BusinessProperty) Implements BusinessObjects.IResolver.SaveToDBScript
            ' Only new items (ID 0) take a number. Saving an existing item throws, so an existing
            ' number is never replaced.
            If bp.BusinessItem.ID = 0 Then
                Dim wherestring As String = bp.BusinessItem.ReplaceSQL(m_where, True, Nothing, False)
                ' OUTPUT deleted returns the value before the increment, read and raised in the
                ' same statement, so a counter at 41 gives the item 41 and leaves 42. If the WHERE
                ' matches no row the select returns no rows; if it matches several, each is
                ' incremented and returns a number.
                Dim sql As String = vbCrLf & "DECLARE @numbers TABLE(Number INT)" & vbCrLf & "UPDATE " & m_tabname & vbCrLf & "SET " & m_numfield & " = " & m_numfield & " + 1" & vbCrLf & "OUTPUT deleted." & m_numfield & " INTO @numbers(Number)" & vbCrLf & "WHERE " & wherestring & vbCrLf & "SELECT Number FROM @numbers"
                ' Added to the transaction script, not to dbs as the other resolvers do.
                tranScript.AddSelect(m_key, sql)
            Else
                Throw New BW2Global.BW2Exception("Can't update this kind of property")
            End If
        End Sub

        Public Function GetResolvedData(ByVal rs As Database.ResultSet) As Object Implements BusinessObjects.IResolver.GetResolvedData
            Return rs.GetValue(m_key)
        End Function

        Public Function ToResolverString() As String Implements BusinessObjects.IResolver.ToResolverString
            Return "[{ResultSet." & m_key & ".Number}]"
        End Function

        Public Overrides Function ToString() As String
            Return ""
        End Function
    End Class

    ''' <summary>
    ''' The query in Sql must return a column named field; ToResolverString and GetResolvedData both
    ''' read that column.
    ''' </summary>
    Public Class ResolveSQLSubselect
        Implements IResolver

        Protected m_sql As String
        Protected m_key As String
        Protected m_field As String

        Public Sub New(ByVal [field] As String, ByVal Sql As String)
            m_key = System.Guid.NewGuid.ToString
            m_sql = Sql
            m_field = [field]
        End Sub

        Public Function GetResolvedData(ByVal rs As Database.ResultSet) As Object Implements BusinessObjects.IResolver.GetResolvedData
            Return rs.GetValue(m_key, m_field)
        End Function

        Public Sub SaveToDBScript(ByVal dbs As Database.DBScript, ByVal tranScript As Database.DBScript, ByVal bp As BusinessProperty) Implements BusinessObjects.IResolver.SaveToDBScript
            dbs.AddSelect(m_key, m_sql)
        End Sub

        Public Function ToResolverString() As String Implements BusinessObjects.IResolver.ToResolverString
            Return "[{ResultSet." & m_key & "." & m_field & "}]"
        End Function
    End Class


    ''' <summary>
    ''' REturns the Server DAte and DAteTIme
    ''' </summary>
    Public Class ResolveServerDateTime
        Implements IResolver

        Protected m_offset As TimeSpan
        Protected m_key As String
        Protected m_datefield As String

        ''' <summary>
        ''' Called when a resolver instance is created. Useful for ResolverServerDate
        ''' </summary>
        Public Overridable Sub OnInit()
            ' Runs from the base constructor, so an override runs before any derived constructor
            ' body. ResolveServerDate relies on this order to replace m_datefield.
            m_key = System.Guid.NewGuid.ToString
            m_datefield = "getdate()"
        End Sub

        ''' <summary>
        ''' Instanciate the default server date time
        ''' </summary>
        Public Sub New()
            ' Leaves the offset at zero, so the plain server time is returned.
            OnInit()
        End Sub


        ''' <summary>
        ''' Instanciate a date with a TimeSpan offset
        ''' </summary>
        ''' <param name="offset">The timespan offset</param>
        Public Sub New(ByVal offset As TimeSpan)
            OnInit()
            m_offset = offset
        End Sub

        ''' <summary>
        ''' Retrieve or set the Offset
        ''' </summary>
        Public Property Offset() As TimeSpan
            Get
                Return m_offset
            End Get
            Set(ByVal value As TimeSpan)
                m_offset = value
            End Set
        End Property


        ''' <summary>
        ''' Add to the dbscript the sql to obtain the server date
        ''' </summary>
        ''' <param name="dbs">The main dbscript</param>
        ''' <param name="tranScript">The transaction current script (which is the same as teh main dbscript in case there is no transaction in progress</param>
        ''' <param name="bp">The business property to set to the Server Date</param>
        Public Overridable Sub SaveToDBScript(ByVal dbs As Database.DBScript, ByVal tranScript As Database.DBScript, ByVal bp As BusinessProperty) Implements BusinessObjects.IResolver.SaveToDBScript
            ' The offset is sent in seconds, so an offset of 1.5 hours becomes 5400.
            dbs.AddSelect(m_key, "SELECT dateadd(s," & CDBStr(m_offset.TotalSeconds) & "," & m_datefield & ") AS ServerDate")
        End Sub

        ''' <summary>
        ''' Get the resolve data
        ''' </summary>
        ''' <param name="rs">A ResultSet to use to get the resolve data</param>
        ''' <returns>The Resolve Data</returns>
        Public Function GetResolvedData(ByVal rs As Database.ResultSet) As Object Implements BusinessObjects.IResolver.GetResolvedData
            Return rs.GetValue(m_key)
        End Function

        ''' <summary>
        ''' Retrieve the resolve string requesting the server Date
        ''' </summary>
        ''' <returns>Retrieve the resolve string requesting the server Date</returns>
        Public Function ToResolverString() As String Implements BusinessObjects.IResolver.ToResolverString
            Return "[{ResultSet." & m_key & ".ServerDate}]"
        End Function

        Public Overrides Function ToString() As String
            Return ""
        End Function
    End Class

    ''' <summary>
    ''' Get the Server Date Only
    ''' </summary>
    Public Class ResolveServerDate
        Inherits ResolveServerDateTime

        ''' <summary>
        ''' Build a ResolveServerDate instance.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Called when a resolver is inited to reset the sql
        ''' </summary>
        Public Overrides Sub OnInit()
            MyBase.OnInit()
            ' Style 112 formats as yyyymmdd, and converting that back to datetime drops the time,
            ' giving midnight of the server's current day. The Offset is added afterwards, so one
            ' hour gives 01:00 of that day.
            m_datefield = "CONVERT(datetime,CONVERT(char(8),getdate(),112))"
        End Sub

        ''' <summary>
        ''' Return the SQL to obtain a DateOnly
        ''' </summary>
        ''' <returns>The SQL to obtain a DateOnly</returns>
        Public Shared Function GetServerDateSQL() As String
            ' Must stay identical to the expression set in OnInit.
            Return "CONVERT(datetime,CONVERT(char(8),getdate(),112))"
        End Function

        ''' <summary>
        ''' Return the SQL to obtain a DateTime
        ''' </summary>
        ''' <returns>The SQL to obtain a DateTime</returns>
        Public Shared Function GetServerDateTimeSQL() As String
            Return "getdate()"
        End Function

    End Class

End Namespace
