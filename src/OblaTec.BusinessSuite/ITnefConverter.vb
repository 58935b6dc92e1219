' Extracts the attachments embedded in raw TNEF bytes into a list of attachment data.
Imports System.Collections.Generic

Public Interface ITnefConverter
    Function ExctractAttachmentsFromTnef(ByVal tnefData As Byte()) As List(Of AttachmentData)

End Interface
