' Business item whose only shared action, ArchiveDocuments, always throws NotImplementedException,
' so invoking that action surfaces the explanatory message to the caller.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Business

Namespace Documents
    ''' <summary>Verwaltet signierte Dokumente</summary>
    Public Class SignedDocument
        Inherits BusinessSuiteBase


        Sub New()
        End Sub

        <CallableAction(CallableActionMode.SharedAction)>
        Public Shared Sub ArchiveDocuments(ByVal aci As ActionCallerInfo)
            Throw New NotImplementedException("Functionality of this class has been replaced with accounting source documents. Data in table [terpSignedDocumentsData] is redundant and will be deleted in future Prime versions")
        End Sub
    End Class

End Namespace
