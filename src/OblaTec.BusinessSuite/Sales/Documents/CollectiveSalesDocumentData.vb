' Holds one group of sales documents that will become a single collective document: the target
' account plus the source documents, keyed by ID. SourceDocuments and Count both read from the
' same dictionary.
Namespace Sales.Documents
    Public Class CollectiveSalesDocumentData
        ''' <summary>
        ''' Keyed by document ID, so each source appears once per group.
        ''' </summary>
        Private sources As Dictionary(Of Long, Source)
        Public ReadOnly Property TargetDocument As Target
        Public ReadOnly Property SourceDocuments As IEnumerable(Of Source)
            Get
                Return sources.Values
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return sources.Count
            End Get
        End Property
        Public Class Target
            Public ReadOnly Property AccountId As Long
            Public Sub New(accountId As Long)
                _AccountId = accountId
            End Sub
        End Class
        Public Class Source
            Public ReadOnly Property Id As Long
            Public ReadOnly Property Number As Integer
            Public ReadOnly Property LineCount As Integer
            ''' <summary>
            ''' Always returns Nothing in this code.
            ''' </summary>
            Public ReadOnly Property LineRestrictions As List(Of Long)
                Get
                    Return Nothing
                End Get
            End Property
            ''' <summary>
            ''' Always returns Nothing in this code.
            ''' </summary>
            Public ReadOnly Property QuantityCorrections As Dictionary(Of Long, Decimal)
                Get
                    Return Nothing
                End Get
            End Property
            Public Sub New(id As Long, number As Integer, lineCount As Integer)
                _Id = id
                _LineCount = lineCount
                _Number = number
            End Sub
        End Class

        Public Sub New(accountId As Long)
            TargetDocument = New Target(accountId)
            sources = New Dictionary(Of Long, Source)
        End Sub

        Public Function AddSalesDocument(id As Long, number As Integer, lineCount As Integer) As Boolean
            ' ID 0 is rejected with ArgumentException.
            If id = 0 Then Throw New ArgumentException()
            ' A duplicate ID is skipped and returns False, leaving the first entry unchanged; a
            ' new ID returns True.
            If sources.ContainsKey(id) Then
                Return False
            Else
                sources.Add(id, New Source(id, number, lineCount))
                Return True
            End If
        End Function
    End Class
End Namespace
