' Supplies a base for database upgrade steps, with helpers that either queue SQL into a caller's
' DBScript or build their own script and run it at once (the "Immediately" variants). The lookup
' helpers read the SQL Server catalog views and INFORMATION_SCHEMA to find tables, columns,
' indexes, key constraints and default constraints. The drop and assert helpers use those lookups
' to clear anything that depends on a column before they drop or alter it. TableDefinition
' collects column clauses that AssertTableExists or ForceCreateTable turn into a CREATE TABLE.
' Version guards compare m_CurrentSolutionVersion with a target through CompareVersions, and the
' IDBImport phase methods are empty so that subclasses override only the phases they need.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.DB
Imports OblaTec.BW2Global.Data

Imports OblaTec.BW2Browser.General
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos

Namespace Database
    Public Class DBImport
        Implements IDBImport

#Region "Object Model"
        ''' <summary>
        ''' Collects the column and constraint clauses of one table in the order they are added;
        ''' GetCreateSQL turns them into a single CREATE TABLE statement in the dbo schema. The
        ''' constructor is Friend, so outside code gets instances through CreateTable.
        ''' </summary>
        Public Class TableDefinition
            ''' <summary>
            ''' Each entry is one finished clause of the column list, either a column definition or
            ''' a raw constraint text.
            ''' </summary>
            Private m_columns As New ArrayList
            Private m_table As String

            Friend Sub New(ByVal tablename As String)
                MyBase.New()
                m_table = tablename
            End Sub

            ''' <summary>
            ''' Builds "[name] [type] (size)  constraint" and adds a named default when one is
            ''' given. Example: on table T, AddColumn("Code","nvarchar","NOT NULL","50","''") stores
            ''' "[Code] [nvarchar] (50)  NOT NULL CONSTRAINT [BW2_DF_T_Code] DEFAULT ('') ".
            ''' </summary>
            Public Sub AddColumn(ByVal columnname As String, ByVal datatype As String, ByVal constraint As String, Optional ByVal size As String = "", Optional ByVal defaultconstraint As String = "")
                If size <> "" Then
                    size = "(" & size & ") "
                End If
                If defaultconstraint <> "" Then
                    ' The default is named BW2_DF_<table>_<column>, the same pattern that
                    ' AssertColumnExists and SetColumnDefault use.
                    defaultconstraint = " CONSTRAINT [BW2_DF_" & m_table & "_" & columnname & "] DEFAULT (" & defaultconstraint & ") "
                Else
                    defaultconstraint = ""
                End If
                'Create the adding of a column for this table
                m_columns.Add("[" & columnname & "] [" & datatype & "] " & size & " " & constraint & defaultconstraint)
            End Sub

            ''' <summary>
            ''' Appends the text unchanged, so a table-level clause such as a key can sit among the
            ''' columns; the caller supplies the whole clause.
            ''' </summary>
            Public Sub AddConstraint(ByVal constraint As String)
                m_columns.Add(constraint)
            End Sub

            Public ReadOnly Property Name() As String
                Get
                    Return m_table
                End Get
            End Property

            ''' <summary>
            ''' Clauses are joined in insertion order, so the order of the AddColumn and
            ''' AddConstraint calls becomes the column order of the created table.
            ''' </summary>
            Friend Function GetCreateSQL() As String
                Return "CREATE TABLE [dbo].[" & m_table & "] ( " & Join(m_columns.ToArray(), ", ") & ")"
            End Function
        End Class
#End Region

        ''' <summary>
        ''' Runs the query now and returns the distinct names of indexes on the table that include a
        ''' column matching columnpattern; an empty pattern matches every column. Names that start
        ''' with a literal underscore ("[_]" escapes the LIKE wildcard) and indexes named like key
        ''' constraints are left out, because GetKeyConstraints finds those and they are dropped as
        ''' constraints.
        ''' </summary>
        Protected Function GetIndexes(ByVal portal As Portal, ByVal tablename As String, ByVal columnpattern As String) As String()
            If columnpattern = "" Then
                columnpattern = "%"
            End If
            Dim sql As String = "select distinct I.name from dbo.sysindexes I" & _
            " inner join dbo.sysobjects T on I.id = T.id" & _
            " inner join dbo.sysindexkeys K on K.id = I.id and K.indid=I.indid" & _
            " inner join dbo.syscolumns C on C.id=I.id and C.colid=K.colid" & _
            " WHERE T.name LIKE '" & tablename & "' AND C.name LIKE '" & columnpattern & "' AND NOT i.name LIKE '[_]%' AND I.name NOT IN (SELECT constraint_name from information_schema.key_column_usage)"
            Dim dbs As DBScript = portal.Application.CreateDBScript
            dbs.AddSelect("Indexes", sql)
            Dim res As ResultSet = dbs.Execute
            Dim amount As Integer = res.GetRowCount("Indexes")
            ' When amount is 0 this declares index(-1), which is a zero-length array, so callers
            ' can loop over the result without a null check.
            Dim index(amount - 1) As String
            If amount > 0 Then
                Dim table As Table = res.GetTable("Indexes")
                For i As Integer = 0 To amount - 1
                    index(i) = CStr(table.GetValue(i, 0))
                Next
            End If
            Return index
        End Function

        ''' <summary>
        ''' Finds, right away, the names of the default-constraint objects bound to matching columns
        ''' of the table through syscolumns.cdefault; it returns an empty array when there are none.
        ''' </summary>
        Protected Function GetDefaultConstraints(ByVal portal As Portal, ByVal tablename As String, ByVal columnpattern As String) As String()
            If columnpattern = "" Then
                columnpattern = "%"
            End If
            Dim sql As String = "select o2.name " & _
            " from syscolumns o1" & _
            " inner join sysobjects o2 on o2.id = o1.cdefault" & _
            " inner join sysobjects o3 on o3.id = o1.id" & _
            " where o3.name like '" & tablename & "' and o1.name like '" & columnpattern & "'"
            Dim dbs As DBScript = portal.Application.CreateDBScript
            dbs.AddSelect("Constraints", sql)
            Dim res As ResultSet = dbs.Execute
            Dim amount As Integer = res.GetRowCount("Constraints")
            Dim index(amount - 1) As String
            If amount > 0 Then
                Dim table As Table = res.GetTable("Constraints")
                For i As Integer = 0 To amount - 1
                    index(i) = CStr(table.GetValue(i, 0))
                Next
            End If
            Return index
        End Function

        ''' <summary>
        ''' Returns, right away, the distinct names of the key constraints (primary, unique,
        ''' foreign) that use a matching column, taken from INFORMATION_SCHEMA.KEY_COLUMN_USAGE.
        ''' </summary>
        Protected Function GetKeyConstraints(ByVal portal As Portal, ByVal tablename As String, ByVal columnpattern As String) As String()
            If columnpattern = "" Then
                columnpattern = "%"
            End If
            Dim sql As String = "select distinct constraint_name from information_schema.key_column_usage where table_name like '" & tablename & "' and column_name like '" & columnpattern & "'"
            Dim dbs As DBScript = portal.Application.CreateDBScript
            dbs.AddSelect("Constraints", sql)
            Dim res As ResultSet = dbs.Execute
            Dim amount As Integer = res.GetRowCount("Constraints")
            Dim index(amount - 1) As String
            If amount > 0 Then
                Dim table As Table = res.GetTable("Constraints")
                For i As Integer = 0 To amount - 1
                    index(i) = CStr(table.GetValue(i, 0))
                Next
            End If
            Return index
        End Function

        ''' <summary>
        ''' Checks now, outside any script the caller is building, and is True when at least one
        ''' table name matches.
        ''' </summary>
        Protected Function TableExists(ByVal portal As Portal, ByVal tablename As String) As Boolean
            Dim sql As String = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME LIKE '" & tablename & "'"
            Dim dbs As DBScript = portal.Application.CreateDBScript
            dbs.AddSelect("ExistsTable", sql)
            Dim res As ResultSet = dbs.Execute
            Return res.HasData("ExistsTable")
        End Function

        ''' <summary>
        ''' Checks now, like TableExists, so a column added in a script that has not yet run is not
        ''' seen.
        ''' </summary>
        Protected Function ColumnExists(ByVal portal As Portal, ByVal tablename As String, ByVal columnname As String) As Boolean
            Dim sql As String = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME LIKE '" & tablename & "' AND COLUMN_NAME like '" & columnname & "'"
            Dim dbs As DBScript = portal.Application.CreateDBScript
            dbs.AddSelect("ExistsColumn", sql)
            Dim res As ResultSet = dbs.Execute
            Return res.HasData("ExistsColumn")
        End Function

        ''' <summary>
        ''' Queues a guarded drop, and the existence check runs only when the script executes, so it
        ''' also sees tables created earlier in the same script. The result name includes the table
        ''' so that each drop tests its own select.
        ''' </summary>
        Protected Sub DropTable(ByVal dbs As DBScript, ByVal tablename As String)
            Dim sql As String = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME LIKE '" & tablename & "'"
            dbs.AddSelect("ExistsTable." & tablename, sql)
            dbs.AddIf(DBCondition.NonEmpty, "ExistsTable." & tablename)
            dbs.AddSQL("DROP TABLE [dbo].[" & tablename & "]")
            dbs.AddEndIf()
        End Sub

        ''' <summary>
        ''' Puts DropTable into a fresh script and executes it at once.
        ''' </summary>
        Protected Sub DropTableImmediately(ByVal portal As Portal, ByVal tablename As String)
            Dim dbs As DBScript = portal.Application.CreateDBScript
            DropTable(dbs, tablename)
            dbs.Execute()
        End Sub

        ''' <summary>
        ''' The existence check and the index and constraint lookups run now, while the drops are
        ''' only queued into dbs. Indexes and constraints are queued before the column drop because
        ''' SQL Server refuses to drop a column that they still reference. If the column does not
        ''' exist, nothing is queued.
        ''' </summary>
        Protected Sub DropColumn(ByVal portal As Portal, ByVal dbs As DBScript, ByVal tablename As String, ByVal columnname As String)
            If ColumnExists(portal, tablename, columnname) Then
                DropIndex(dbs, tablename, GetIndexes(portal, tablename, columnname))
                DropAllConstraints(portal, dbs, tablename, columnname)
                dbs.AddSQL("ALTER TABLE [dbo].[" & tablename & "] DROP COLUMN [" & columnname & "]")
            End If
        End Sub

        ''' <summary>
        ''' Runs DropColumn in its own script and executes it at once.
        ''' </summary>
        Protected Sub DropColumnImmediately(ByVal portal As Portal, ByVal tablename As String, ByVal columnname As String)
            Dim dbs As DBScript = portal.Application.CreateDBScript
            DropColumn(portal, dbs, tablename, columnname)
            dbs.Execute()
        End Sub

        ''' <summary>
        ''' Queues one ALTER TABLE ... DROP CONSTRAINT for each name; an empty array queues nothing.
        ''' </summary>
        Protected Sub DropConstraints(ByVal dbs As DBScript, ByVal tablename As String, ByVal constraintnames As String())
            For Each s As String In constraintnames
                dbs.AddSQL("ALTER TABLE dbo.[" & tablename & "] DROP CONSTRAINT [" & s & "]")
            Next
        End Sub

        ''' <summary>
        ''' Queues a DROP INDEX in the table.index form for each name given.
        ''' </summary>
        Protected Sub DropIndex(ByVal dbs As DBScript, ByVal tablename As String, ByVal indexnames As String())
            For Each s As String In indexnames
                dbs.AddSQL("DROP INDEX dbo.[" & tablename & "].[" & s & "]")
            Next
        End Sub

        ''' <summary>
        ''' Looks up the column's defaults now and queues a drop for each of them.
        ''' </summary>
        Protected Sub DropDefaultConstraints(ByVal portal As Portal, ByVal dbs As DBScript, ByVal tablename As String, ByVal columnname As String)
            For Each s As String In GetDefaultConstraints(portal, tablename, columnname)
                dbs.AddSQL("ALTER TABLE dbo.[" & tablename & "] DROP CONSTRAINT [" & s & "]")
            Next
        End Sub

        Protected Sub DropConstraintsImmediately(ByVal portal As Portal, ByVal tablename As String, ByVal constraintnames As String())
            Dim dbs As DBScript = portal.Application.CreateDBScript
            DropConstraints(dbs, tablename, constraintnames)
            dbs.Execute()
        End Sub

        ''' <summary>
        ''' Key constraints are queued before the defaults. Both lists are read now, before any of
        ''' the queued drops has run.
        ''' </summary>
        Protected Sub DropAllConstraints(ByVal portal As Portal, ByVal dbs As DBScript, ByVal tablename As String, ByVal fieldname As String)
            DropConstraints(dbs, tablename, GetKeyConstraints(portal, tablename, fieldname))
            DropConstraints(dbs, tablename, GetDefaultConstraints(portal, tablename, fieldname))
        End Sub

        ''' <summary>
        ''' Runs DropAllConstraints in its own script and executes it at once.
        ''' </summary>
        Protected Sub DropAllConstraintsImmediately(ByVal portal As Portal, ByVal tablename As String, ByVal fieldname As String)
            Dim dbs As DBScript = portal.Application.CreateDBScript
            DropAllConstraints(portal, dbs, tablename, fieldname)
            dbs.Execute()
        End Sub

        ''' <summary>
        ''' Queues a conditional block. If the column is missing when the script runs, it is added
        ''' with its definition and optional named default. Otherwise, for types other than text and
        ''' ntext, the current default is dropped, the column is altered to the given definition,
        ''' and the named default is added again. An existing text or ntext column is left
        ''' untouched.
        ''' </summary>
        Protected Sub AssertColumnExists(ByVal dbs As DBScript, ByVal tablename As String, ByVal columnname As String, ByVal datatype As String, ByVal constraint As String, Optional ByVal size As String = "", Optional ByVal defaultconstraint As String = "")
            If size <> "" Then
                size = "(" & size & ") "
            End If
            If defaultconstraint <> "" Then
                defaultconstraint = " CONSTRAINT [BW2_DF_" & tablename & "_" & columnname & "] DEFAULT (" & defaultconstraint & ") "
            End If
            Dim sql As String = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME LIKE '" & tablename & "' AND COLUMN_NAME like '" & columnname & "'"
            ' The result name includes both table and column, so the If that follows tests this
            ' column's own check.
            dbs.AddSelect("Exists." & tablename & "." & columnname, sql)
            dbs.AddIf(DBCondition.Empty, "Exists." & tablename & "." & columnname)
            dbs.AddSQL("ALTER TABLE [" & tablename & "] ADD [" & columnname & "] [" & datatype & "] " & size & " " & constraint & defaultconstraint)
            If datatype <> "text" AndAlso datatype <> "ntext" Then
                dbs.AddElse()
                dbs.AddSelect("DefConstraints", "select o2.name as Constraint_Name from syscolumns o1 inner join sysobjects o2 on o2.id = o1.cdefault inner join sysobjects o3 on o3.id = o1.id where o3.name like '" & tablename & "' and o1.name like '" & columnname & "'")
                ' The default is taken from the DefConstraints result when the script runs, not
                ' now. It is removed before ALTER COLUMN because SQL Server will not alter a
                ' column that a default constraint depends on.
                dbs.AddSQL("ALTER TABLE dbo.[" & tablename & "] DROP CONSTRAINT [[{ForEach.ResultSet.DefConstraints.Constraint_Name}]]")
                ' ALTER COLUMN leaves out the default clause; the default is added back afterwards
                ' as a separate ADD ... FOR statement.
                dbs.AddSQL("ALTER TABLE [" & tablename & "] ALTER COLUMN [" & columnname & "] [" & datatype & "] " & size & " " & constraint)
                If defaultconstraint <> "" Then
                    dbs.AddSQL("ALTER TABLE [" & tablename & "] ADD " & defaultconstraint & " FOR [" & columnname & "]")
                End If
            End If
            dbs.AddEndIf()
        End Sub

        ''' <summary>
        ''' Queues removal of the column's current default and, when defaultconstraint is not empty,
        ''' adds a new one named BW2_DF_&lt;table&gt;_&lt;column&gt;; an empty value only removes
        ''' the default. Unlike AssertColumnExists, it does not check that the column exists.
        ''' </summary>
        Protected Sub SetColumnDefault(ByVal dbs As DBScript, ByVal tablename As String, ByVal columnname As String, ByVal defaultconstraint As String)
            If defaultconstraint <> "" Then
                defaultconstraint = " CONSTRAINT [BW2_DF_" & tablename & "_" & columnname & "] DEFAULT (" & defaultconstraint & ") "
            End If
            Dim sql As String = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME LIKE '" & tablename & "' AND COLUMN_NAME like '" & columnname & "'"
            dbs.AddSelect("DefConstraints", "select o2.name as Constraint_Name from syscolumns o1 inner join sysobjects o2 on o2.id = o1.cdefault inner join sysobjects o3 on o3.id = o1.id where o3.name like '" & tablename & "' and o1.name like '" & columnname & "'")
            dbs.AddSQL("ALTER TABLE dbo.[" & tablename & "] DROP CONSTRAINT [[{ForEach.ResultSet.DefConstraints.Constraint_Name}]]")
            If defaultconstraint <> "" Then
                dbs.AddSQL("ALTER TABLE [" & tablename & "] ADD " & defaultconstraint & " FOR [" & columnname & "]")
            End If

        End Sub

        ''' <summary>
        ''' Compares dotted versions part by part and returns the sign of the first difference,
        ''' negative when SolutionVersion is lower. A pair of parts is compared as integers when
        ''' both convert and as strings otherwise. Example: "1.10" against "1.9" gives 1 because 10
        ''' &gt; 9, although "10" &lt; "9" as text.
        ''' </summary>
        Public Shared Function CompareVersions(ByVal SolutionVersion As String, ByVal CompareToVersion As String) As Integer
            Dim s1() As String = Split(SolutionVersion, ".")
            Dim s2() As String = Split(CompareToVersion, ".")
            For i As Integer = 0 To Math.Min(s1.Length - 1, s2.Length - 1)
                Try
                    'Test both as numbers
                    Dim x As Integer = CInt(s1(i))
                    Dim k As Integer = x.CompareTo(CInt(s2(i)))
                    If k <> 0 Then
                        Return k
                    End If
                Catch ex As InvalidCastException
                    'One could not be converted to a number
                    'Test as strings
                    Dim k As Integer = s1(i).CompareTo(s2(i))
                    If k <> 0 Then
                        Return k
                    End If
                End Try
            Next
            ' When all shared parts are equal, the longer version's extra parts decide, each
            ' counted against zero: "1.2" equals "1.2.0" and "1.2" against "1.2.1" gives -1. An
            ' extra part that is not a number ends the comparison as equal, so "2.0" against
            ' "2.0.beta" returns 0.
            If s1.Length < s2.Length Then
                For i As Integer = s1.Length To s2.Length - 1
                    Try
                        'Test both as numbers
                        Dim x As Integer = 0
                        Dim k As Integer = x.CompareTo(CInt(s2(i)))
                        If k <> 0 Then
                            Return k
                        End If
                    Catch ex As InvalidCastException
                        Return 0
                    End Try
                Next
            ElseIf s2.Length < s1.Length Then
                For i As Integer = s2.Length To s1.Length - 1
                    Try
                        'Test both as numbers
                        Dim x As Integer = CInt(s1(i))
                        Dim k As Integer = x.CompareTo(0)
                        If k <> 0 Then
                            Return k
                        End If
                    Catch ex As InvalidCastException
                        Return 0
                    End Try
                Next
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Gives subclasses a way to create a TableDefinition, whose constructor is Friend.
        ''' </summary>
        Protected Function CreateTable(ByVal tablename As String) As TableDefinition
            Return New TableDefinition(tablename)
        End Function

        ''' <summary>
        ''' Queues CREATE TABLE behind an existence check that runs when the script executes; a
        ''' table that already exists is kept as it is, even if its columns differ from the
        ''' definition.
        ''' </summary>
        Protected Sub AssertTableExists(ByVal dbs As DBScript, ByVal table As TableDefinition)
            Dim sql As String = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME LIKE '" & table.Name & "'"
            dbs.AddSelect("ExistsTable." & table.Name, sql)
            dbs.AddIf(DBCondition.Empty, "ExistsTable." & table.Name)
            dbs.AddSQL(table.GetCreateSQL)
            dbs.AddEndIf()
        End Sub

        ''' <summary>
        ''' Queues CREATE TABLE with no check, so running the script fails if the table already
        ''' exists.
        ''' </summary>
        Protected Sub ForceCreateTable(ByVal dbs As DBScript, ByVal table As TableDefinition)
            dbs.AddSQL(table.GetCreateSQL)
        End Sub

        ''' <summary>
        ''' Returns a scalar subquery to embed in other statements; the item id is found when that
        ''' statement runs, not now.
        ''' </summary>
        Protected Function GetItemIDSQL(ByVal guid As String) As String
            Return "(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & guid & "')"
        End Function

        ''' <summary>
        ''' True only when the business object is configured and its semicolon-separated Tables list
        ''' contains tablename, ignoring case. Wrapping both in ";" makes whole names match: Tables
        ''' "A;OldItems" gives ";a;olditems;", which does not contain ";items;".
        ''' </summary>
        Protected Function IsBusinessObjectUsingTable(ByVal portal As Portal, ByVal BusinessObjectGuid As String, ByVal tablename As String) As Boolean
            If portal.ConfigurationInfo.BusinessObjectInfos.Exists(BusinessObjectGuid) Then
                Dim boi As BusinessObjectInfo = portal.ConfigurationInfo.BusinessObjectInfos(BusinessObjectGuid)
                If boi.Tables <> "" AndAlso (";" & boi.Tables.ToLower(System.Globalization.CultureInfo.InvariantCulture) & ";").IndexOf(";" & tablename.ToLower(System.Globalization.CultureInfo.InvariantCulture) & ";") >= 0 Then
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' This is not simply the negation of IsBusinessObjectUsingTable. It is False when the
        ''' object is missing or its Tables list is empty, and True only when a non-empty list lacks
        ''' the table.
        ''' </summary>
        Protected Function IsBusinessObjectNotUsingTable(ByVal portal As Portal, ByVal BusinessObjectGuid As String, ByVal tablename As String) As Boolean
            If portal.ConfigurationInfo.BusinessObjectInfos.Exists(BusinessObjectGuid) Then
                Dim boi As BusinessObjectInfo = portal.ConfigurationInfo.BusinessObjectInfos(BusinessObjectGuid)
                If boi.Tables <> "" AndAlso (";" & boi.Tables.ToLower(System.Globalization.CultureInfo.InvariantCulture) & ";").IndexOf(";" & tablename.ToLower(System.Globalization.CultureInfo.InvariantCulture) & ";") < 0 Then
                    Return True
                End If
            End If
            Return False
        End Function

        Protected Function ExistsBusinessObject(ByVal portal As Portal, ByVal BusinessObjectGuid As String) As Boolean
            Return portal.ConfigurationInfo.BusinessObjectInfos.Exists(BusinessObjectGuid)
        End Function


        Protected ReadOnly Property CurrentVersion() As String
            Get
                Return m_CurrentSolutionVersion
            End Get
        End Property
        ''' <summary>
        ''' Starts at "0", so until it is assigned, CurrentVersionLessThan("1.0") is True.
        ''' </summary>
        Friend m_CurrentSolutionVersion As String = "0"

        ''' <summary>
        ''' True when CurrentVersion is strictly lower by CompareVersions; for example, "1.2"
        ''' against "1.10" is True.
        ''' </summary>
        Protected Function CurrentVersionLessThan(ByVal version As String) As Boolean
            Return CompareVersions(CurrentVersion, version) < 0
        End Function
        Protected Function CurrentVersionLessOrEqualTo(ByVal version As String) As Boolean
            Return CompareVersions(CurrentVersion, version) <= 0
        End Function


        ''' <summary>
        ''' The IDBImport phases do nothing here, and each is overridable so that a subclass
        ''' supplies only the phases it needs. The script phases receive the dbs to queue statements
        ''' into; BeforeRestart receives none.
        ''' </summary>
        Public Overridable Sub Check(ByVal dbs As DBScript, ByVal version As String, ByVal portal As Portal) Implements IDBImport.Check

        End Sub

        Public Overridable Sub BeforeMerge(ByVal dbs As DBScript, ByVal version As String, ByVal portal As Portal) Implements IDBImport.BeforeMerge

        End Sub

        Public Overridable Sub AfterMerge(ByVal dbs As DBScript, ByVal version As String, ByVal portal As Portal) Implements IDBImport.AfterMerge

        End Sub

        Public Overridable Sub Complete(ByVal dbs As DBScript, ByVal version As String, ByVal portal As Portal) Implements IDBImport.Complete

        End Sub

        Public Overridable Sub BeforeRestart(ByVal version As String, ByVal portal As Portal) Implements IDBImport.BeforeRestart

        End Sub

        ''' <summary>
        ''' Defaults to the runtime class name, so each subclass gets its own name without
        ''' overriding this.
        ''' </summary>
        Public Overridable ReadOnly Property Name() As String Implements IDBImport.Name
            Get
                Return Me.GetType.Name
            End Get
        End Property
    End Class
End Namespace
