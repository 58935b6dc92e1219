Namespace Purchase.Documents

    ''' <summary>
    ''' An invoice preview file storage registered by a customisation; where one is registered, it
    ''' is used in place of the standard storage.
    ''' </summary>
    Public Interface ICustomInvoicePreviewFileStorage
        Inherits IInvoicePreviewFileStorage
    End Interface

End Namespace
