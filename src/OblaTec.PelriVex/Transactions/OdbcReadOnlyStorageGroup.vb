' Restricts the transactional ODBC storage group to reading. The constructor passes its arguments
' straight to the base class. The Begin, Commit and Rollback overrides and every Execute override
' throw a BW2Exception through NotAvailable, and WillExecute reports False. GetDataReader,
' CreateDBCommand, Open and Close are inherited unchanged. Because Begin can never run, m_inTrx
' stays False, so each command runs without a transaction.
Imports System.Data.Odbc

Imports OblaTec.BW2Global

Namespace Transactions

    '''
    ''' <summary>
    ''' Read only odbc storage group.
    ''' No support for begin trx, commit, rollback, Execute , since storage group is always in auto-commit mode
    '''
    ''' </summary>
    ''' <remarks></remarks>
    Public Class OdbcReadOnlyStorageGroup
        Inherits OdbcTrxStorageGroup

        ' ------------------------------------------------------------------------------------------
        Public Sub New(ByVal connstr As String, ByVal sgi As StorageGroupInfo)
            ' The connect string may still carry a second, failover line after a CR LF; the base
            ' constructor does the splitting.
            MyBase.New(connstr, sgi)
        End Sub

        ' ------------------------------------------------------------------------------------------
        Public Overrides Sub Begin()
            NotAvailable()
        End Sub

        ' ------------------------------------------------------------------------------------------
        Public Overrides Sub Rollback()
            NotAvailable()
        End Sub

        ' ------------------------------------------------------------------------------------------
        Public Overrides Sub Commit()
            NotAvailable()
        End Sub

        ' ------------------------------------------------------------------------------------------
        Public Overrides Function WillExecute(ByVal rest As StorageRestriction) As Boolean
            ' Returns False for every restriction, so a caller that checks WillExecute can skip
            ' this group before an Execute call would throw.
            Return False
        End Function

        ' ------------------------------------------------------------------------------------------
        Public Overrides Sub Execute(ByVal Statement As String)
            NotAvailable()
        End Sub

        ' ------------------------------------------------------------------------------------------
        Public Overrides Sub Execute(ByVal Statement As String, ByVal rest As StorageRestriction)
            NotAvailable()
        End Sub

        ' ------------------------------------------------------------------------------------------
        Public Overrides Sub Execute(ByVal procedureName As String, ByVal params As List(Of KeyValuePair(Of String, Object)), ByVal rest As StorageRestriction)
            NotAvailable()
        End Sub

        ' ------------------------------------------------------------------------------------------
        Public Overrides Sub Execute(ByVal sp As IDbCommand)
            NotAvailable()
        End Sub

        ' ------------------------------------------------------------------------------------------
        Public Overrides Sub Execute(ByVal Statement As String, ByVal rest As StorageRestriction, ByVal ParamArray params() As Object)
            NotAvailable()
        End Sub

        ' ------------------------------------------------------------------------------------------
        Private Sub NotAvailable()
            ' Every blocked member ends here; the exception leaves the connection and any open
            ' data reader as they were.
            Throw New BW2Exception("Not available in non-transactional operation!")
        End Sub

    End Class

End Namespace
