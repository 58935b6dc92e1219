' Business item for a link that gives web access to one document, holding the link text, an
' optional password, an optional expiration date and the document ID. On creation it adds a
' runtime password property and fills a default link text from the parent document. It also makes
' already saved links read-only. Before the first save, a non-empty password is turned into a
' salted PBKDF2 hash. The single toolbar action saves the link, builds an email containing its URL
' and closes the item. Backing fields keep values readable when Properties is Nothing.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BusinessSuite.Activities
Imports Nortavex.Business.Common
Imports Nortavex.Controls
Imports System.Security.Cryptography
Imports System.Text
Imports Nortavex.Utils
Imports Nortavex.Business.Constants
Namespace Documents

    Public Class DocumentWebAccessLink
        Inherits BusinessItem

        ''' <summary>
        ''' Runtime property holding the clear-text password typed for a new link; only its hash and
        ''' salt are written to the stored properties.
        ''' </summary>
        Private Const PasswordPropertyName As String = "Runtime_Password"

        ''' <summary>
        ''' PBKDF2 iteration count. A hash can only be reproduced with the same count, so changing
        ''' it stops matching against hashes already saved.
        ''' </summary>
        Private Const DerivationIterations As Integer = 10000

        ''' <summary>
        ''' Snapshots taken by OpenvNextLinkEmailAndClose and returned by the getters whenever
        ''' Properties is Nothing.
        ''' </summary>
        Private linkTextValue As String
        Private passwordValue As String
        Private expirationDateValue As Date?

        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Returns the snapshot if Properties is Nothing. Otherwise it returns the stored text,
        ''' falling back to the caption for key document when that text is empty.
        ''' </summary>
        Public Property LinkText() As String
            Get
                If Properties Is Nothing Then Return linkTextValue
                If Not Properties("DocumentWebAccess_Text").IsEmpty Then
                    Return Properties("DocumentWebAccess_Text").ValueAsString
                End If
                Return GetCaptionByKey("document")
            End Get
            Set(ByVal value As String)
                Properties("DocumentWebAccess_Text").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Readable only for unsaved links. Once ID is set, the runtime property holds just the
        ''' mask written in OnCreate, so reading it throws InvalidOperationException instead.
        ''' </summary>
        Public ReadOnly Property Password() As String
            Get
                If ID <> 0 Then Throw New InvalidOperationException()
                If Properties Is Nothing Then
                    Return passwordValue
                End If

                Return Properties(PasswordPropertyName).ValueAsString
            End Get
        End Property

        Public ReadOnly Property ExpirationDate As Date?
            Get
                If Properties Is Nothing Then
                    Return expirationDateValue
                End If

                Return Properties("DocumentWebAccess_ExpirationDate").ValueAsNullableDateTime
            End Get
        End Property

        ''' <summary>
        ''' Has no snapshot, so Properties must be present. The value is part of the hashed input in
        ''' CreatePasswordHash.
        ''' </summary>
        Public Property DocumentId() As Long
            Get
                Return Properties("DocumentWebAccess_Document_ID").ValueAsInt64
            End Get
            Set(value As Long)
                Properties("DocumentWebAccess_Document_ID").Value = value
            End Set
        End Property

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' Added on every create, so the password field exists for both new and loaded links.
            Dim passwordProperty As BusinessProperty = Properties.Add(PasswordPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
            ' A loaded link that has a hash shows a fixed mask; the clear password is never
            ' stored, so it cannot be shown.
            If ID <> 0 AndAlso Not Properties("DocumentWebAccess_PasswordHash").IsEmpty Then
                passwordProperty.Value = "**********"
            End If

            ' For a new link, the default text is the parent's Document_Name with Document_Type
            ' appended without a separator, e.g. name Offer and type .pdf give Offer.pdf. A
            ' missing, closed or non-document parent, or an empty result, falls back to the
            ' caption.
            If ID = 0 Then
                Dim documentName As String = Nothing
                If Parent IsNot Nothing AndAlso Not Parent.IsClosed AndAlso Parent.Properties.Exists("Document_Name") Then
                    documentName = Parent.Properties("Document_Name").ValueAsString
                    If documentName Is Nothing Then documentName = String.Empty
                    If Not Parent.Properties("Document_Type").IsEmpty Then
                        documentName &= Parent.Properties("Document_Type").ValueAsString
                    End If
                End If
                If String.IsNullOrEmpty(documentName) Then
                    documentName = GetCaptionByKey("document")
                End If
                Properties("DocumentWebAccess_Text").Value = documentName
            End If

            ' Saved links cannot be edited, which also keeps the expiration date and document ID
            ' unchanged, both of them inputs of the stored hash.
            If ID <> 0 Then [ReadOnly] = True
        End Sub

        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()
            ' Only records a history entry; GetvNextUrl returns Nothing while the base address is
            ' empty.
            If String.IsNullOrEmpty(Nortavex.Business.Constants.VNextIntegration.Registry.ServerBaseAddress.Value) Then
                AddActionHistoryEntry(ID, "vNext base url is not defined in the registry", True)
            End If
        End Sub

        ''' <summary>
        ''' The standard save commands are disabled and the toolbar is reduced to one action, so the
        ''' link is saved only through OpenvNextLinkEmailAndClose.
        ''' </summary>
        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()
            Menus("SaveAndClose").Enabled = False
            Menus("Save").Enabled = False
            Host.ToolBar.Clear(False)
            Host.ToolBar.Add(Menus.FindMenuItem("OpenvNextLinkEmailAndClose"), True, 0)
        End Sub

        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)
            ' Hashing happens only for a new link with a non-empty password. Without one the hash
            ' stays empty, and GetvNextUrl builds the unprotected route.
            If ID = 0 AndAlso Not Cancel AndAlso Not String.IsNullOrEmpty(Password) Then
                Using rngCsp As New RNGCryptoServiceProvider()
                    ' An upper bound of 16 allocates 17 random bytes, which encode to a
                    ' 24-character Base64 salt.
                    Dim saltBytes() As Byte = New Byte(16) {}
                    rngCsp.GetBytes(saltBytes)
                    Dim saltValue As String = Convert.ToBase64String(saltBytes)
                    Properties("DocumentWebAccess_PasswordHash").Value = CreatePasswordHash(Password, saltBytes, saltValue)
                    Properties("DocumentWebAccess_PasswordSalt").Value = saltValue
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Concatenates the expiration ticks when set, the document ID, the Base64 salt and the
        ''' password with no separators. For example, no expiration, document ID 42, salt S and
        ''' password p give 42Sp. It then derives 20 bytes with PBKDF2 over the salt bytes and
        ''' returns them as 28 Base64 characters. Checking a password needs the same string built in
        ''' the same order.
        ''' </summary>
        Private Function CreatePasswordHash(ByVal password As String, ByVal saltBytes As Byte(), ByVal salt As String) As String
            Dim combinedPassword As New StringBuilder()
            If ExpirationDate.HasValue Then
                combinedPassword.Append(ExpirationDate.Value.Ticks)
            End If
            combinedPassword.Append(Properties("DocumentWebAccess_Document_ID").ValueAsInt64)
            combinedPassword.Append(salt)
            combinedPassword.Append(password)

            Dim hash = New Rfc2898DeriveBytes(combinedPassword.ToString(), saltBytes, DerivationIterations).GetBytes(20)
            Return Convert.ToBase64String(hash)
        End Function

        ''' <summary>
        ''' Returns Nothing for an unsaved link or an empty base address. Otherwise it joins the
        ''' base address with the Index route when no hash is stored, or the Protected route when
        ''' one is, each ending in the item's GUID.
        ''' </summary>
        Private Function GetvNextUrl() As String
            If ID = 0 Then Return Nothing
            If String.IsNullOrEmpty(Nortavex.Business.Constants.VNextIntegration.Registry.ServerBaseAddress.Value) Then Return Nothing
            If Properties("DocumentWebAccess_PasswordHash").IsEmpty Then
                Return UrlHelper.Combine(Nortavex.Business.Constants.VNextIntegration.Registry.ServerBaseAddress.Value, $"DocumentWebAccess/Index/{GUID}")
            End If

            Return UrlHelper.Combine(Nortavex.Business.Constants.VNextIntegration.Registry.ServerBaseAddress.Value, $"DocumentWebAccess/Protected/{GUID}")
        End Function

        ''' <summary>
        ''' Requires a non-empty URL, otherwise it throws ArgumentException. Builds a new email item
        ''' whose subject is the link text and whose remarks get the link appended as an HTML
        ''' anchor, and returns it for the caller to show.
        ''' </summary>
        Public Function CreatevNextLinkEmail(ByVal url As String, ByVal text As String) As BusinessItem
            If String.IsNullOrEmpty(url) Then Throw New ArgumentException("url")
            Dim urlForContent As String = $"<br/><a href=""{url}"">{text}</a><br/>"

            Dim email As EmailBase = CreateItem(Nortavex.Business.Constants.Activities.Objects.Email.Guid, False)
            email.Properties("Activity_Subject").Value = text
            Dim remarks As String = CStr(email.Properties("Activity_Remarks").ManagedValue)
            Dim salutationMergeOptions As Nortavex.Controls.FormattedTextConverter.MergeOptions = Nortavex.Controls.FormattedTextConverter.MergeOptions.None
            Dim salutationPlaceholder As String = Nortavex.Business.Constants.Activities.Registry.SalutationPlaceholder.Value
            ' When a salutation placeholder is configured, the letter salutation is merged in as
            ' well, and the placeholder is replaced by it if the salutation is non-empty.
            ' Otherwise only the link is merged.
            If Not String.IsNullOrEmpty(salutationPlaceholder) Then
                Dim salutation As String = email.GetLetterSalutation(True, SalutationType.Email, 0)
                remarks = Nortavex.Controls.FormattedTextConverter.MergeHtmlContentAfterText({remarks, urlForContent}, {salutation, salutationPlaceholder}, salutationMergeOptions, Nothing)
                If Not String.IsNullOrEmpty(salutation) Then
                    remarks = remarks.Replace(salutationPlaceholder, salutation)
                End If
            Else
                remarks = Nortavex.Controls.FormattedTextConverter.MergeHtmlContentAfterText({remarks, urlForContent}, New String() {}, salutationMergeOptions, Nothing)
            End If
            email.Properties("Activity_Remarks").ManagedValue = remarks
            email.Properties("Activity3_DeliverAsPrivate").Value = True
            Return email
        End Function

        ''' <summary>
        ''' Values are snapshotted before Save and Close so the getters still answer once Properties
        ''' is Nothing. Under a FileDocument parent the link is saved, the email opened and the item
        ''' closed; nothing more happens if Save fails. Under any other parent the item only sets
        ''' its dialog result to OK and is not saved here.
        ''' </summary>
        <BusinessObjects.CallableAction(BusinessObjects.CallableActionMode.Interactive)>
        Public Sub OpenvNextLinkEmailAndClose()
            linkTextValue = LinkText
            passwordValue = Password
            expirationDateValue = ExpirationDate
            If TypeOf Parent Is FileDocument Then
                If Save() Then
                    ' The URL is built after Save, so ID and, when a password was given, the hash
                    ' are already set.
                    CreatevNextLinkEmail(GetvNextUrl(), LinkText).Show()
                    Close()
                End If
            Else
                DialogResult = BW2DialogResult.OK
            End If
        End Sub

    End Class
End Namespace
