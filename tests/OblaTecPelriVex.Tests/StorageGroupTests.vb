Imports OblaTec.PelriVex.Transactions

''' <summary>
''' The ODBC storage groups: transactions, parameters in statements, and the read-only group.
''' </summary>
<Collection("database")>
Public Class StorageGroupTests
    Implements IDisposable

    ''' <summary>
    ''' running is left False, so this portal is added "Stopped".
    ''' </summary>
    Private ReadOnly m_app As Application = TestDatabase.NewApplication()

    Public Sub Dispose() Implements IDisposable.Dispose
        m_app.Dispose()
    End Sub

    Private Function NewTranslationID() As Long
        ' Next(1, 99999999) excludes its upper bound, so ids range from 900000001 to 999999998,
        ' apart from small ids.
        Return 900000000L + CLng(New Random().Next(1, 99999999))
    End Function

    Private Function TranslationCount(ByVal id As Long) As Long
        ' The count runs on TestDatabase's own connection, so it shows what the storage group has
        ' made visible to other connections.
        Return CLng(TestDatabase.Scalar("SELECT COUNT(*) FROM tbw2Translations WHERE Translation_ID = ?", id))
    End Function

    <Fact>
    Public Sub Create_GivesTheOdbcGroupsForMySql()
        ' "portals." plus the portal Guid selects the portal's StorageGroupInfo; Create(True)
        ' gives the transactional group and Create(False) the read-only one.
        Dim sgi As StorageGroupInfo = m_app("portals." & TestDatabase.PortalGuid)
        Assert.IsType(Of OdbcTrxStorageGroup)(sgi.Create(True))
        Assert.IsType(Of OdbcReadOnlyStorageGroup)(sgi.Create(False))
    End Sub

    <Fact>
    Public Sub Create_RefusesAnUnknownDatabaseType()
        ' The application's database type is "Access" here, which Create is expected to reject
        ' with BW2Exception.
        Using app As New Application("Access")
            app.AddPortal(TestDatabase.PortalGuid, TestDatabase.ConnectString, "Stopped")
            Assert.Throws(Of BW2Exception)(Function() app("portals." & TestDatabase.PortalGuid).Create(True))
        End Using
    End Sub

    <Fact>
    Public Sub Rollback_DropsAndCommit_KeepsTheTransactionsRows()
        Dim id As Long = NewTranslationID()
        Dim sg As StorageGroup = m_app("portals." & TestDatabase.PortalGuid).Create(True)
        Try
            sg.Begin()
            sg.Execute("INSERT INTO tbw2Translations (Translation_ID, Translation_Code) VALUES (@1, @2)", StorageRestriction.Unrestricted, id, "rolled back")
            ' AffectedRowCount reports the rows of the last Execute, here the one inserted row.
            Assert.Equal(1, sg.AffectedRowCount)
            sg.Rollback()
            Assert.Equal(0L, TranslationCount(id))

            ' The same group begins a second transaction after the rollback, so it is shown to be
            ' reusable.
            sg.Begin()
            sg.Execute("INSERT INTO tbw2Translations (Translation_ID, Translation_Code) VALUES (@1, @2)", StorageRestriction.Unrestricted, id, "kept")
            sg.Commit()
            Assert.Equal(1L, TranslationCount(id))
        Finally
            ' Closing and then deleting the row by id in Finally leaves the table clean even when
            ' an assertion failed.
            sg.Close()
            TestDatabase.Scalar("DELETE FROM tbw2Translations WHERE Translation_ID = ?", id)
        End Try
    End Sub

    <Fact>
    Public Sub Close_DiscardsAnOpenTransaction()
        Dim id As Long = NewTranslationID()
        Dim sg As StorageGroup = m_app("portals." & TestDatabase.PortalGuid).Create(True)
        sg.Begin()
        sg.Execute("INSERT INTO tbw2Translations (Translation_ID, Translation_Code) VALUES (@1, @2)", StorageRestriction.Unrestricted, id, "never committed")
        ' Close comes without Commit, and the insert is expected to be gone.
        sg.Close()
        Assert.Equal(0L, TranslationCount(id))
    End Sub

    <Fact>
    Public Sub Execute_BindsNumberedParametersInTheOrderTheyStand()
        Dim id As Long = NewTranslationID()
        TestDatabase.Scalar("INSERT INTO tbw2Translations (Translation_ID, Translation_Code) VALUES (?, 'old')", id)
        Dim sg As StorageGroup = m_app("portals." & TestDatabase.PortalGuid).Create(True)
        Try
            ' Values are bound by number: @1 takes id and both places of @2 take "new", even
            ' though @2 stands first in the text.
            sg.Execute("UPDATE tbw2Translations SET Translation_Code = @2 WHERE Translation_ID = @1 AND Translation_Code <> @2", StorageRestriction.Unrestricted, id, "new")
            Assert.Equal(1, sg.AffectedRowCount)
            Dim r As IDataReader = sg.GetDataReader("SELECT Translation_Code FROM tbw2Translations WHERE Translation_ID = @1", id)
            Assert.True(r.Read())
            Assert.Equal("new", r.GetString(0))
            ' The reader is released through the group's CloseDataReader, not on the reader
            ' itself.
            sg.CloseDataReader()
        Finally
            sg.Close()
            TestDatabase.Scalar("DELETE FROM tbw2Translations WHERE Translation_ID = ?", id)
        End Try
    End Sub

    <Fact>
    Public Sub Execute_RunsTheRowLockedFormOfAScriptsStatements()
        ' DBScript writes UPDATE/INSERT INTO/DELETE FROM with WITH (ROWLOCK) after the table name.
        Dim id As Long = NewTranslationID()
        Dim sg As StorageGroup = m_app("portals." & TestDatabase.PortalGuid).Create(True)
        Try
            ' The literal 'with (rowlock)' inside the value must stay as it is while the group
            ' runs the statements that carry WITH (ROWLOCK) after the table name.
            sg.Execute("INSERT INTO tbw2Translations WITH (ROWLOCK) (Translation_ID, Translation_Code) VALUES (@1, 'with (rowlock)')", StorageRestriction.Unrestricted, id)
            ' Assigning the column to itself changes nothing, so the check that follows sees the
            ' literal exactly as inserted.
            sg.Execute("UPDATE tbw2Translations WITH (ROWLOCK) SET Translation_Code = Translation_Code WHERE Translation_ID = @1", StorageRestriction.Unrestricted, id)
            Assert.Equal("with (rowlock)", CStr(TestDatabase.Scalar("SELECT Translation_Code FROM tbw2Translations WHERE Translation_ID = ?", id)))
            sg.Execute("DELETE FROM tbw2Translations WITH (ROWLOCK) WHERE Translation_ID = @1", StorageRestriction.Unrestricted, id)
            Assert.Equal(0L, TranslationCount(id))
        Finally
            sg.Close()
            TestDatabase.Scalar("DELETE FROM tbw2Translations WHERE Translation_ID = ?", id)
        End Try
    End Sub

    <Fact>
    Public Sub ReadOnlyGroup_ReadsButRefusesWritesAndTransactions()
        Dim sg As StorageGroup = m_app("portals." & TestDatabase.PortalGuid).Create(False)
        Try
            Dim r As IDataReader = sg.GetDataReader("SELECT COUNT(*) FROM tbw2PortalInfo")
            Assert.True(r.Read())
            sg.CloseDataReader()
            ' WillExecute reports False for Unrestricted on the read-only group.
            Assert.False(sg.WillExecute(StorageRestriction.Unrestricted))
            Assert.Throws(Of BW2Exception)(Sub() sg.Begin())
            Assert.Throws(Of BW2Exception)(Sub() sg.Commit())
            Assert.Throws(Of BW2Exception)(Sub() sg.Execute("DELETE FROM tbw2Translations"))
            ' Writes are refused both with and without parameters.
            Assert.Throws(Of BW2Exception)(Sub() sg.Execute("DELETE FROM tbw2Translations WHERE Translation_ID = @1", StorageRestriction.Unrestricted, 1))
        Finally
            sg.Close()
        End Try
    End Sub
End Class
