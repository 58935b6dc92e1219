''' <summary>
''' Keeps an ordered list of nodes in tbw2TreeStructuresNodes, each row tying this structure's ID to
''' an item with a level and an order. InsertAfter reads the level of the node at order Previous,
''' commits a shift of later orders, then saves a new node at Previous + 1. On any failure it
''' deletes the new node, reverses the shift if it was committed, and throws a wrapping exception.
''' </summary>
Public Class TreeStructure
    Inherits BusinessObjects.BusinessItem

    Public Sub New()
    End Sub

    Protected Sub New(ByVal BR As BusinessObjects.BusinessItemConstructor)
        MyBase.New(BR)
    End Sub

    ''' <summary>
    ''' Inserts Item right after the node with order Previous, at its level. Later orders shift up
    ''' first: orders 1,2,3 with Previous=2 become 1,2,4, and the new node takes 3.
    ''' </summary>
    Protected Sub InsertAfter(ByVal Previous As Integer, ByVal Item As BusinessObjects.BusinessItem)

        ' Node rows are keyed by this ID, so a structure with ID 0 has no rows to insert among.
        If Me.ID = 0 Then
            Throw New Exception("cannot insert because the structure has not been saved")
        End If

        If Item Is Nothing Then
            Throw New Exception("cannot insert no item")
        End If

        Dim bi As BusinessObjects.BusinessItem
        Dim tbl As Tools.Table

        Dim sql As String
        Dim shifted As Boolean = False
        Try
            sql = "SELECT TreeStructureNode_Level " & _
                           "FROM tbw2TreeStructuresNodes " & _
                           "WHERE TreeStructureNode_TreeStructure_ID = " & ID & " " & _
                             "AND TreeStructureNode_Order = " & Previous

            Try
                tbl = Me.GetTable(sql)
            Catch
                ' Rethrown into the outer Catch while shifted is still False, so no undo runs.
                Throw
            End Try

            Dim level As Integer

            ' Zero or several nodes with that order both count as not found.
            If Not tbl Is Nothing AndAlso tbl.RowCount = 1 Then
                level = tbl.GetValue(0, "TreeStructureNode_Level")
            Else
                Throw New Exception("previous node not found")
            End If

            Dim dbs As OblaTec.BW2Browser.Database.DBScript = Portal.CreateDBScript
            dbs.AddBeginTransaction()
            ' Only structure and order filter the shift, so nodes at every level past Previous
            ' move up; Previous itself stays.
            dbs.AddSQL("UPDATE tbw2TreeStructuresNodes " & _
                       "SET TreeStructureNode_Order = TreeStructureNode_Order + 1 " & _
                       "WHERE TreeStructureNode_TreeStructure_ID = " & Me.ID & " " & _
                         "AND TreeStructureNode_Order > " & Previous)
            dbs.AddCommitAllTransactionsOnExecute()

            ' The shift is committed by its own script before the new node is created.
            Dbs.Execute()
            ' Set only after Execute returns, so the undo runs only for a shift that was
            ' committed.
            shifted = True

            bi = Me.CreateItem("39a03d7a-7de3-407b-8651-3876b2e6e771", False)
            bi.Properties.Item("TreeStructureNode_TreeStructure_ID").Value = Me.ID
            bi.Properties.Item("TreeStructureNode_Item_ID").Value = Item.ID
            bi.Properties.Item("TreeStructureNode_Level").Value = level
            ' Previous + 1 is the slot the shift just emptied.
            bi.Properties.Item("TreeStructureNode_Order").Value = Previous + 1
            bi.Save()
            bi.Close()
        Catch ex As Exception
            ' bi is Nothing if the failure came before CreateItem, hence the guarded cleanup
            ' calls.
            Try
                bi.Delete()
            Catch
            End Try
            Try
                bi.Close()
            Catch
            End Try

            ' The undo lowers orders above Previous + 1: after 1,2,4 it gives back 1,2,3.
            If shifted Then
                Try
                    Dim rdbs As OblaTec.BW2Browser.Database.DBScript = Portal.CreateDBScript
                    rdbs.AddBeginTransaction()
                    rdbs.AddSQL("UPDATE tbw2TreeStructuresNodes " & _
                                "SET TreeStructureNode_Order = TreeStructureNode_Order - 1 " & _
                                "WHERE TreeStructureNode_TreeStructure_ID = @1 " & _
                                  "AND TreeStructureNode_Order > @2", Me.ID, Previous + 1)
                    rdbs.AddCommitAllTransactionsOnExecute()
                    rdbs.Execute()
                Catch
                End Try
            End If

            ' Callers get a plain Exception carrying only the original message text.
            Throw New Exception("unable to insert: " & ex.Message)
        End Try

    End Sub


End Class
