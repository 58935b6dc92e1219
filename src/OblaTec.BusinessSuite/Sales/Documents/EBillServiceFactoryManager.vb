' Lazily creates one shared e-billing service factory and caches it for the whole process. Its
' type is found by name through the current portal application's business items and is constructed
' with the current portal instance.
Imports Nortavex.Connectivity.eBilling

Namespace Sales.Documents
    <Obsolete("CR 41494")>
    Public Class EBillServiceFactoryManager
        Private Shared factoryInstance As IEBillServiceFactory = Nothing
        Private Shared factoryLock As New Object

        Public Shared Function GetEBillServiceFactory() As IEBillServiceFactory
            ' The lock makes the null check and the creation a single step, so concurrent callers
            ' receive the same instance. If the type is not found, nothing is cached, Nothing is
            ' returned and the lookup is retried on the next call.
            SyncLock factoryLock
                If factoryInstance Is Nothing Then
                    Dim fType As Type = Portal.CurrentInstance.Application.BusinessItems.GetType("Nortavex.Business.eBilling.PrimeEBillServiceFactory")
                    If fType IsNot Nothing Then
                        factoryInstance = CType(Activator.CreateInstance(fType, Portal.CurrentInstance), Nortavex.Connectivity.eBilling.IEBillServiceFactory)
                    End If
                End If
            End SyncLock
            Return factoryInstance
        End Function

    End Class
End Namespace
