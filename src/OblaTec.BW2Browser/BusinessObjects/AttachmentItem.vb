Namespace BusinessObjects
    ''' <summary>
    ''' Document attached to a business item. Name and Extension are kept apart, with the extension
    ''' stored without its dot, e.g. "report" and "pdf". UnlockAttachment throws
    ''' ObjectNotLockedException unless LockAttachment ran first, and each lock is to be followed by
    ''' an unlock from the same session id. Locks expire after the configured minutes, so long
    ''' operations must lock again. The parent can be given as a plain Long id, a ResolveID, or an
    ''' IAttachmentParent.
    ''' </summary>
    Public Interface AttachmentItem
        ''' <summary>
        ''' gibt die Prüfsumme der Daten zurück
        ''' </summary>
        ''' <remarks></remarks>
        Property DocumentHash As String

        ''' <summary>
        ''' gibt die Extension zurück, z.B. txt, bmp, doc etc. ohne Punkt
        ''' </summary>
        ''' <remarks></remarks>
        Property Extension As String

        ''' <summary>
        ''' gibt den Namen (ohne Extension) zurück
        ''' </summary>
        ''' <remarks></remarks>
        Property Name As String

        ''' <summary>
        ''' gibt die Server-ID [usr_Company_employee_id] des Besitzers zurück
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Owner As Long

        ''' <summary>
        ''' Checked out this attachment item
        ''' </summary>
        ''' <remarks></remarks>
        Sub CheckOut()

        ''' <summary>
        ''' check-in this document after a changedocument or check-out
        ''' </summary>
        ''' <remarks></remarks>
        Sub CheckIn()

        ''' <summary>
        ''' Removes this version of the document from the version list as if this version never were a version 
        ''' </summary>
        ''' <remarks></remarks>
        Sub UndoCheckOut()

        ''' <summary>
        ''' CheckIn is documented as the step that follows a changed document or a check-out.
        ''' </summary>
        Sub EditDocument()

        ''' <summary>
        ''' Named as a check-in that keeps the document in use; no contract is stated here beyond
        ''' the signature.
        ''' </summary>
        Sub CheckInAndContinue()

        ''' <summary>
        ''' öffnet die lokale Kopie ohne neue Änderungen aus der Datenbank heraus (Nur Preview Modus)
        ''' </summary>
        ''' <remarks></remarks>
        Sub OpenDocumentCopy()

        ''' <summary>
        ''' druckt den Inhalt der Datei, solange es ein Dokument ist. 
        ''' </summary>
        ''' <remarks></remarks>
        Sub PrintDocument()

        ''' <summary>
        ''' Der Anwender entscheided, wo die Kopie landen soll.
        ''' </summary>
        ''' <remarks></remarks>
        Sub SaveCopyAs()

        ''' <summary>
        ''' Gibt die Inhalte als Byte()
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function GetBytes() As Byte()

        ''' <summary>
        '''Gibt die Kopie des Documents zurück. Immer Document. Kein Pic, etc., auf den Pfad 
        ''' hat der Entwickler keinen Einfluss. 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function GetDocumentCopy() As String

        ''' <summary>
        ''' Lädt einen Datenstrom in einen String hoch. In SaveData müssen diese Daten in die 
        ''' Datenbank
        ''' </summary>
        ''' <param name="b"></param>
        ''' <remarks></remarks>
        Sub SetBytes(ByVal b As Byte())

        ''' <summary>
        ''' Lädt das Dokument aus dem Dateisystem.
        ''' </summary>
        ''' <param name="filename"></param>
        ''' <remarks></remarks>
        Sub SetDocument(ByVal filename As String)

        ''' <summary>
        ''' gibt an, ob der Anhang zu Bearbeitung durch den anwender freigegeben ist
        ''' </summary>
        ''' <remarks></remarks>
        ReadOnly Property IsLinkedDocument As Boolean

        ''' <summary>
        ''' Sample Docx.pdf or manuell name vom kunden, reference and invoicenumber, filename in the parent
        ''' note property
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property DisplayFilename() As String

        ''' <summary>
        ''' Open/Locks this record and copies the information to the local file system
        ''' </summary>
        ''' <param name="Show"></param>
        ''' <remarks></remarks>
        Sub LockAttachment(ByVal Show As Boolean)

        ''' <summary>
        ''' Unlocks this record. Has to be locked before
        ''' </summary>
        ''' <param name="NoSave"></param>
        ''' <exception cref="ObjectNotLockedException">Indicates that the lock.Attachment routine
        ''' was not called before the unlock routine.</exception>
        ''' <remarks>
        '''     Denn jede lock... - Operation ist von einer unlock ... Operation (von der gleichen
        '''     sessionid) gefolgt. Ebenfalls werden locks nach x Minuten automatisch wieder gelöscht,
        '''     so dass die Anwendung vor sehr langen Operationen wieder locken muss. (siehe
        '''     sys_configuration|silockingtimeoutmin
        ''' </remarks>
        Sub UnlockAttachment(Optional ByVal NoSave As Boolean = False)

        ''' <summary>
        ''' Assings the file to an new parent item id
        ''' </summary>
        ''' <param name="id">ID of the parent item</param>
        ''' <remarks></remarks>
        Sub SetAttachedToID(ByVal id As Long)
        ''' <summary>
        ''' Assings the file to an new parent item id using a resolver
        ''' </summary>
        ''' <param name="id">ResolveID of the parent item.</param>
        ''' <remarks></remarks>
        Sub SetAttachedToID(ByVal id As ResolveID)

        ''' <summary>
        ''' Sets which item is the parent of this attachment. 
        ''' </summary>
        ''' <param name="sourceItem">Parent Item</param>
        ''' <remarks></remarks>
        Sub SetAttachmentParent(ByVal sourceItem As IAttachmentParent)

        ''' <summary>
        ''' The business item behind this attachment.
        ''' </summary>
        ReadOnly Property BusinessItem As BusinessItem
    End Interface

End Namespace
