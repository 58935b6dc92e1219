' Holds the recipients of one mail as TagInput items and turns them into text or database rows.
' Every change, including the constructor that takes a sequence, sets IsDirty, and nothing here
' clears it. ToString joins entries in "Name" <address> form. SaveToDBScript queues, into the
' given script, a delete of the owner's existing rows of that recipient type, then one insert per
' tag.
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global
Imports System.Text

Namespace Activities
    Public Class RecipientTagInputCollection

        Private m_Tags As List(Of TagInput) = New List(Of TagInput)
        Private m_IsDirty As Boolean

        Public Sub New()
        End Sub

        Public Sub New(ByVal tagInputs As IEnumerable(Of TagInput))
            AddRange(tagInputs)
        End Sub

        Public Sub Add(ti As TagInput)
            m_Tags.Add(ti)
            m_IsDirty = True
        End Sub

        Public Sub AddRange(tagInputs As IEnumerable(Of TagInput))
            m_Tags.AddRange(tagInputs)
            m_IsDirty = True
        End Sub

        Public Function Remove(address As String) As TagInput
            ' Find returns the first match or Nothing, so only one duplicate is removed, and a
            ' miss changes nothing and returns Nothing.
            Dim ti = m_Tags.Find(Function(x) x.CustomString("Email") = address)
            Return Remove(ti)
        End Function

        Public Function Remove(itemId As Long) As TagInput
            Dim ti = m_Tags.Find(Function(x) x.ItemID = itemId)
            Return Remove(ti)
        End Function

        Private Function Remove(ti As TagInput) As TagInput
            If ti IsNot Nothing Then
                m_Tags.Remove(ti)
                m_IsDirty = True
            End If

            Return ti
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_Tags.Count
            End Get
        End Property

        Public ReadOnly Property IsDirty As Boolean
            Get
                Return m_IsDirty
            End Get
        End Property

        Public Sub Clear()
            m_IsDirty = True
            m_Tags.Clear()
        End Sub

        Public ReadOnly Property TagInputs As IEnumerable(Of TagInput)
            Get
                ' Returns the internal list itself, not a copy.
                Return m_Tags
            End Get
        End Property

        Public Overrides Function ToString() As String
            Dim sb As StringBuilder = New StringBuilder

            For Each ti In m_Tags
                If sb.Length > 0 Then
                    sb.Append("; ")
                End If
                ' An entry with Text Ann and Email a@b gives "Ann" <a@b>; later entries are
                ' separated by "; ".
                sb.Append(""""c).Append(ti.Text).Append(""" <").Append(ti.CustomString("Email")).Append(">")
            Next
            Return sb.ToString
        End Function

        Public Sub SaveToDBScript(biOwner As BusinessItem, dbs As DBScript, type As RecipientType)
            ' Passing the GUID as well lets an owner with no ID yet be resolved inside the script.
            SaveToDBScript(biOwner.ID, biOwner.GUID, dbs, type)
        End Sub

        Public Sub SaveToDBScript(ownerId As Long, dbs As DBScript, type As RecipientType)
            SaveToDBScript(ownerId, Nothing, dbs, type)
        End Sub

        Private Sub SaveToDBScript(ownerId As Long, ownerGuid As String, dbs As DBScript, type As RecipientType)
            ' With a zero owner id, no old rows are deleted and the GUID is required, otherwise
            ' ArgumentException.
            If ownerId <> 0 Then
                dbs.AddSQL("DELETE FROM terpEmailsRecipients " &
                           "WHERE EmailRecipient_Type = " & CStr(type) & " AND " &
                           "EmailRecipient_Item_ID = " & CStr(ownerId))
            ElseIf String.IsNullOrEmpty(ownerGuid) Then
                Throw New ArgumentException("Either owner id, or owner guid should be defined")
            End If

            For Each ti In m_Tags
                Dim strEmail As String = ti.CustomString("Email")
                If Not String.IsNullOrEmpty(strEmail) Then
                    ' Addresses over 250 characters are logged by their first 80 characters and
                    ' cut to 250.
                    If strEmail.Length > 250 Then
                        dbs.Portal.Trace.Log("Email address of the recipient is longer than 250 characters and will be truncated: " _
                            & strEmail.Substring(0, 80) & "...", Nothing)
                        strEmail = strEmail.Substring(0, 250)
                    End If
                End If
                ' Because ownerId and ItemID are compared with Nothing, a value of 0 counts as
                ' missing: the owner falls back to the GUID resolver and the related item becomes
                ' NULL. Empty addresses are still inserted.
                dbs.AddSQL("INSERT INTO terpEmailsRecipients " &
                           "(EmailRecipient_Type, EmailRecipient_Item_ID, " &
                           "EmailRecipient_Related_Item_ID, EmailRecipient_Email) " &
                           "VALUES (" & CStr(type) & ", " &
                           If(ownerId <> Nothing, ownerId.ToString(), ResolveID.GetResolverString(dbs, ownerGuid)) & "," &
                           If(ti.ItemID <> Nothing, ti.ItemID.ToString(), "NULL") & ", " &
                           CDBStr(strEmail) & ")")
            Next
        End Sub

    End Class
End Namespace
