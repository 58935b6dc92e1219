' Holds a license's terms (validity window, grace days, MAC addresses, portal Guid, development
' flag, database quotas, state) and three lookup dictionaries, and moves them to and from a
' BinaryWriter/BinaryReader stream. Serialize writes an Int32 bit mask, then each selected section
' in a fixed order. Deserialize reads the mask and walks the same order, so the two must change
' together. Each section starts with its own name string, which the reader checks before reading
' fields, so a misaligned stream fails at once instead of loading wrong values. Sections missing
' from the mask keep the values the object already had.
Imports System
Imports System.Collections
Imports System.IO
Namespace Global.OblaTec.BW2Global

Public Class LicenseInfo
    Protected m_validFrom As DateTime
    Protected m_validTo As DateTime
    Protected m_gracePeriodDays As Integer
    ''' <summary>
    ''' Strings start empty rather than Nothing, because BinaryWriter.Write(String) throws on
    ''' Nothing.
    ''' </summary>
    Protected m_licenseMacAddress As String = String.Empty
    Protected m_serverMacAddress As String = String.Empty
    Protected m_licensePortalGuid As Guid = Guid.Empty
    Protected m_developmentAllowed As Boolean
    Protected m_state As LicenseState

    '
    ' New (25.07.13, 4.0.9.1)
    '
    Protected m_dbQuota As Integer
    Protected m_dbGraceQuota As Integer

    ''' <summary>
    ''' Key and value types fix their width on the wire: each Long key takes 8 bytes and each
    ''' Integer takes 4, and the readers below use matching ReadInt64/ReadInt32 calls.
    ''' </summary>
    Protected m_objectToModuleMapping As New Generic.Dictionary(Of Long, Integer)
    Protected m_roleToModuleMapping As New Generic.Dictionary(Of Long, Integer)
    Protected m_purchasedModuleCals As New Generic.Dictionary(Of Integer, Integer)

#Region "Properties"

    Public ReadOnly Property ValidFrom() As DateTime
        Get
            Return m_validFrom
        End Get
    End Property

    Public ReadOnly Property ValidTo() As DateTime
        Get
            Return m_validTo
        End Get
    End Property

    Public ReadOnly Property GracePeriodDays() As Integer
        Get
            Return m_gracePeriodDays
        End Get
    End Property

    Public ReadOnly Property LicenseMacAddress() As String
        Get
            Return m_licenseMacAddress
        End Get
    End Property

    Public ReadOnly Property ServerMacAddress() As String
        Get
            Return m_serverMacAddress
        End Get
    End Property

    Public ReadOnly Property LicensePortalGuid() As Guid
        Get
            Return m_licensePortalGuid
        End Get
    End Property

    Public ReadOnly Property DevelopmentAllowed() As Boolean
        Get
            Return m_developmentAllowed
        End Get
    End Property

    Public ReadOnly Property State() As LicenseState
        Get
            Return m_state
        End Get
    End Property

    Public ReadOnly Property DatabaseQuota() As Integer
        Get
            Return m_dbQuota
        End Get
    End Property

    Public ReadOnly Property DatabaseGraceQuota() As Integer
        Get
            Return m_dbGraceQuota
        End Get
    End Property

    ''' <summary>
    ''' This text and Version are constants and are never written to or read from the stream.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Return "Nortavex Prime License"
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return "3.6"
        End Get
    End Property

    ''' <summary>
    ''' Returns the live dictionary, so callers can change it. Deserialize swaps in a new instance,
    ''' so a reference taken earlier no longer reflects loaded data.
    ''' </summary>
    Public ReadOnly Property ObjectToModuleMapping() As Generic.Dictionary(Of Long, Integer)
        Get
            Return m_objectToModuleMapping
        End Get
    End Property

    Public ReadOnly Property RoleToModuleMapping() As Generic.Dictionary(Of Long, Integer)
        Get
            Return m_roleToModuleMapping
        End Get
    End Property

    Public ReadOnly Property PurchasedModuleCals() As Generic.Dictionary(Of Integer, Integer)
        Get
            Return m_purchasedModuleCals
        End Get
    End Property

#End Region

#Region "Serialization / Deserialization"

    ''' <summary>
    ''' Bits combine to pick sections. For example, Info Or PurchasedCals gives &amp;H9: Serialize
    ''' writes 9, then the Info section, then the cals section, and skips both mappings.
    ''' </summary>
    <Flags()>
    Public Enum SerializationTag As Integer
        Info = &H1
        ObjectMapping = &H2
        RoleMapping = &H4
        PurchasedCals = &H8
    End Enum
    Private Const SerializationTagInfo As String = "LicenseInfo.Info"
    Private Const SerializationTagObjectMapping As String = "LicenseInfo.ObjectMapping"
    Private Const SerializationTagRoleMapping As String = "LicenseInfo.RoleMapping"
    Private Const SerializationTagPurchasedCals As String = "LicenseInfo.PurchasedCals"
    Private Const SerializationDateTimeFormat As String = "yyyy-MM-dd"

    'this is used for serializing a license before it is signed
    Public Overridable Sub Serialize(ByVal bw As BinaryWriter, ByVal tag As SerializationTag)
        ' The mask is written even when it is 0. In that case the stream gets only these 4 bytes.
        bw.Write(CInt(tag))

        ' configuration
        If (tag And SerializationTag.Info) <> 0 Then SerializeInfo(bw)

        ' object to module mapping
        If (tag And SerializationTag.ObjectMapping) <> 0 Then SerializeObjectMapping(bw)

        ' role to module mapping
        If (tag And SerializationTag.RoleMapping) <> 0 Then SerializeRoleMapping(bw)

        ' pucharsed module cals
        If (tag And SerializationTag.PurchasedCals) <> 0 Then SerializePurchasedCals(bw)

    End Sub

    'this is used to load a license from storage or when reading a signed license
    Public Overridable Sub Deserialize(ByVal br As BinaryReader)
        ' Bits outside the four defined values are ignored. A section whose bit is clear is not
        ' read, and its fields are left untouched.
        Dim tag As SerializationTag = CType(br.ReadInt32(), SerializationTag)

        '
        ' note that the sequence NEEDS to be in the serialization code
        ' in order to flag saved old licenses correctly.
        '
        If (tag And SerializationTag.Info) <> 0 Then DeserializeInfo(br)

        ' object to module mapping
        If (tag And SerializationTag.ObjectMapping) <> 0 Then DeserializeObjectMapping(br)

        ' role to module mapping
        If (tag And SerializationTag.RoleMapping) <> 0 Then DeserializeRoleMapping(br)

        ' pucharsed module cals
        If (tag And SerializationTag.PurchasedCals) <> 0 Then DeserializePurchasedCals(br)

    End Sub

    Private Sub SerializeInfo(ByVal bw As BinaryWriter)
        bw.Write(SerializationTagInfo)
        'for db compatibility only write strings
        'for new licenses convert the binary reader stream
        bw.Write(m_validFrom.ToString(SerializationDateTimeFormat))
        bw.Write(m_validTo.ToString(SerializationDateTimeFormat))
        bw.Write(m_gracePeriodDays)
        bw.Write(m_licenseMacAddress)

        '
        ' new licensing 4.0.9.1: we've merged
        ' the server mac address and the license
        ' mac address since this is needed again
        '
        bw.Write(m_serverMacAddress)

        '
        ' new licensing: portal registration is transferred
        ' to the computer table. however, Guids can not be NULL,
        ' we keep a field in the license for now
        '
        bw.Write(m_licensePortalGuid.ToString())

        bw.Write(m_developmentAllowed)

        '
        ' new licensing 25.07.13 (4.0.9.1)
        '
        bw.Write(m_dbQuota)
        bw.Write(m_dbGraceQuota)

        ' The state is stored as its underlying Int32 value, so renumbering LicenseState members
        ' changes how stored licenses are read.
        bw.Write(CInt(m_state))

        '
        ' number of entries in the license (obsolete,
        ' needed to read out old licenses)
        '
        bw.Write(CInt(0))
    End Sub

    Private Sub DeserializeInfo(ByVal br As BinaryReader)
        Dim tmp As String

        ' configuration
        AssertSerializationTag(br, SerializationTagInfo)
        tmp = br.ReadString()
        ' With a Nothing provider, ParseExact uses the current culture. Text that does not match
        ' the format exactly throws FormatException.
        m_validFrom = DateTime.ParseExact(tmp, SerializationDateTimeFormat, Nothing)
        tmp = br.ReadString()
        m_validTo = DateTime.ParseExact(tmp, SerializationDateTimeFormat, Nothing)
        m_gracePeriodDays = br.ReadInt32()
        m_licenseMacAddress = br.ReadString()

        '
        ' new licensing 4.0.9.1: we've merged
        ' the server mac address and the license
        ' mac address since this is needed again
        '
        m_serverMacAddress = br.ReadString()

        '
        ' new licensing: portal registration is transferred
        ' to the computer table. however, Guids can not be NULL,
        ' we keep a field in the license for now
        '
        m_licensePortalGuid = New Guid(br.ReadString())

        m_developmentAllowed = br.ReadBoolean()

        '
        ' new licensing 25.07.13 (4.0.9.1)
        '
        m_dbQuota = br.ReadInt32()
        m_dbGraceQuota = br.ReadInt32()

        m_state = CType(br.ReadInt32(), LicenseState)

        ' this is an unused previously
        br.ReadInt32()
    End Sub

    Private Sub SerializeObjectMapping(ByVal bw As BinaryWriter)
        bw.Write(SerializationTagObjectMapping)

        ' When the dictionary is Nothing, a count of 0 keeps the section layout intact, and the
        ' reader then builds an empty dictionary.
        If ObjectToModuleMapping IsNot Nothing Then
            bw.Write(ObjectToModuleMapping.Count)
            ' Entries go out in enumeration order, 12 bytes each. Three entries add 4 + 36 bytes
            ' after the tag string.
            For Each kvp As Generic.KeyValuePair(Of Long, Integer) In ObjectToModuleMapping
                bw.Write(kvp.Key)
                bw.Write(kvp.Value)
            Next
        Else
            bw.Write(0)
        End If
    End Sub

    Private Sub DeserializeObjectMapping(ByVal br As BinaryReader)
        AssertSerializationTag(br, SerializationTagObjectMapping)
        ' The old dictionary is replaced before reading, so entries from an earlier load never mix
        ' with the stream's.
        m_objectToModuleMapping = New Generic.Dictionary(Of Long, Integer)

        Dim cnt As Integer = br.ReadInt32()
        Dim i As Integer
        ' A count of 0 or less skips the loop and leaves the mapping empty.
        For i = 1 To cnt
            Dim objTe As Long = br.ReadInt64()

            Dim [module] As Integer = br.ReadInt32()
            ' A key repeated in the stream makes Add throw ArgumentException, which leaves the
            ' dictionary partly filled and the reader positioned mid-section.
            ObjectToModuleMapping.Add(objTe, [module])
        Next
    End Sub

    Private Sub SerializeRoleMapping(ByVal bw As BinaryWriter)
        bw.Write(SerializationTagRoleMapping)

        If RoleToModuleMapping IsNot Nothing Then
            bw.Write(RoleToModuleMapping.Count)

            For Each kvp As Generic.KeyValuePair(Of Long, Integer) In RoleToModuleMapping
                bw.Write(kvp.Key)
                bw.Write(kvp.Value)
            Next
        Else
            bw.Write(0)
        End If
    End Sub

    Private Sub DeserializeRoleMapping(ByVal br As BinaryReader)
        AssertSerializationTag(br, SerializationTagRoleMapping)
        ' Same replace-then-fill pattern as the object mapping: a count followed by Int64 role /
        ' Int32 module pairs.
        m_roleToModuleMapping = New Generic.Dictionary(Of Long, Integer)

        Dim cnt As Integer = br.ReadInt32()
        Dim i As Integer
        For i = 1 To cnt
            Dim role As Long = br.ReadInt64()
            Dim [module] As Integer = br.ReadInt32()
            RoleToModuleMapping.Add(role, [module])
        Next
    End Sub

    Private Sub SerializePurchasedCals(ByVal bw As BinaryWriter)
        bw.Write(SerializationTagPurchasedCals)

        If PurchasedModuleCals IsNot Nothing Then
            bw.Write(PurchasedModuleCals.Count)

            ' Both key and value are Integer here, so each entry takes 8 bytes.
            ' DeserializePurchasedCals must read them as two Int32 values.
            For Each kvp As Generic.KeyValuePair(Of Integer, Integer) In PurchasedModuleCals
                bw.Write(kvp.Key)
                bw.Write(kvp.Value)
            Next
        Else
            bw.Write(0)
        End If
    End Sub

    Private Sub DeserializePurchasedCals(ByVal br As BinaryReader)
        AssertSerializationTag(br, SerializationTagPurchasedCals)

        ' Replaced before reading, as with the mappings. Repeated module keys make Add throw.
        m_purchasedModuleCals = New Generic.Dictionary(Of Integer, Integer)
        Dim cnt As Integer = br.ReadInt32()

        Dim i As Integer
        For i = 1 To cnt
            Dim [module] As Integer = br.ReadInt32()
            Dim quantity As Integer = br.ReadInt32()
            PurchasedModuleCals.Add([module], quantity)
        Next
    End Sub

    ''' <summary>
    ''' Reads one length-prefixed string and compares it with the expected section name. This
    ''' catches streams written with a different mask or field order.
    ''' </summary>
    Private Sub AssertSerializationTag(ByVal br As BinaryReader, ByVal expectedTag As String)
        Dim tmp As String = br.ReadString()
        If tmp <> expectedTag Then
            ' The message includes both names, which shows which section the stream was expected
            ' to hold at this point and what it held instead.
            Throw New InvalidOperationException(String.Format("Deserialization of license information failed. Expected serialization tag: {0}, received: {1}", expectedTag, tmp))
        End If
    End Sub

#End Region

End Class
End Namespace
