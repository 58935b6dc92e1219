' Picks, once per process, the IRefreshAmountsExtension used when document amounts are refreshed,
' and caches it in shared fields. The type name comes from a portal registry entry. GetInstance
' builds the extension under a lock. If the named type cannot be found, the nested
' RollbackTransactionExtension is used instead, and its after-totals hook adds a check that can
' never pass.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.Documents

Namespace SalesPurchaseBase.Documents

    Public Class RefreshAmountsExtensionFactory

#Region " Instance management "

        ''' <summary>
        ''' InstanceLoaded is set after the first lookup whatever the outcome, so later calls return
        ''' the cached Instance, which may be Nothing, without reading the registry again.
        ''' </summary>
        Private Shared InstanceLoaded As Boolean, Instance As IRefreshAmountsExtension

        Public Shared Function GetInstance(p As Portal) As IRefreshAmountsExtension
            If Not InstanceLoaded Then
                SyncLock GetType(RefreshAmountsExtensionFactory)
                    ' Checked again inside the lock so that threads that waited on the first check
                    ' do not build a second instance.
                    If Not InstanceLoaded Then
                        Dim t As Type, eName As String = p.RegistryEntry("96c8af00-4952-4946-935c-a2e982bd1572")
                        ' An empty entry leaves Instance as Nothing, and that Nothing is cached
                        ' for every later caller.
                        If Not String.IsNullOrEmpty(eName) Then
                            t = p.Application.BusinessItems.GetType(eName)
                            If t IsNot Nothing Then
                                Instance = Activator.CreateInstance(t)
                                If Instance Is Nothing Then Instance = New RollbackTransactionExtension
                            Else
                                Instance = New RollbackTransactionExtension
                            End If
                        End If
                        InstanceLoaded = True
                    End If
                End SyncLock
            End If
            Return Instance
        End Function

#End Region

#Region " RollbackTransactionExtension class "

        ''' <summary>
        ''' Fallback extension whose before-hooks do nothing.
        ''' </summary>
        Private Class RollbackTransactionExtension
            Implements IRefreshAmountsExtension

            Sub AfterDocumentTotalAmounts(dbs As DBScript, Prefix As String, DocumentIDSubquery As String) Implements IRefreshAmountsExtension.AfterDocumentTotalAmounts
                dbs.AddMark("Failed to create refresh amount extension")
                ' SELECT 1 always yields one row, so this emptiness check is never met.
                dbs.AddCheck(CheckType.Empty, "SELECT 1")
            End Sub

            Sub BeforeDiscountLines(dbs As DBScript, Prefix As String, DocumentIDSubquery As String) Implements IRefreshAmountsExtension.BeforeDiscountLines
            End Sub

            Sub BeforeDocumentTotalAmounts(dbs As DBScript, Prefix As String, DocumentIDSubquery As String) Implements IRefreshAmountsExtension.BeforeDocumentTotalAmounts
            End Sub

        End Class

#End Region

    End Class

End Namespace
