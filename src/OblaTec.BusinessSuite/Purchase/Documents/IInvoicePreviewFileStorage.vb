' Disposable store that collects invoice preview files by name and writes them into a DBScript for
' a given invoice.
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BusinessSuite.Accounting

Namespace Purchase.Documents

    Public Interface IInvoicePreviewFileStorage
        Inherits IDisposable
        Sub SaveToDBScript(ByVal dbs As DBScript, ByVal invoice As Invoice)
        Sub AddFile(ByVal fileName As String)
    End Interface

End Namespace
