' Converts between vCards and contacts: raw bytes fill a StandardContact as a private contact, and
' a VCard object is serialized back to bytes.
Imports Nortavex
Imports OblaTec.BusinessSuite.Personnels.Contacts

Namespace Personnels
    Public Interface IVisitCardConverter

        Sub ConvertToPrivateContact(contact As StandardContact, content As Byte())
        Function ConvertToBytes(vCard As VCard) As Byte()
    End Interface
End Namespace
