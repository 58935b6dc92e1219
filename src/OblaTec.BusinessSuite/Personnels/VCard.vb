' Builds a vCard item from an account or from an account contact and writes it to a .vcf file.
' FillFromAccount and FillFromContact copy fields into VCard_* properties; the save methods pick a
' path by dialog or argument and all end in SaveAsVcfFileAtPath, which serializes the item through
' a converter obtained from VisitCardConverterFactory. The file name comes from VCard_Name with
' invalid characters replaced, so a fill method should run before saving. The factory resolves the
' converter type by name once and reuses the instance.
Imports System.IO
Imports Nortavex.BW2Client.Extensions.Email

Namespace Personnels
Public Class VCard
    Inherits AccountRelatedBase


    Public Sub FillFromAccount(account As BusinessSuite.Accounts.Account)

        ' The name is the account number and last name joined by an underscore, for example 1001
        ' and Nord give 1001_Nord. The business company name also comes from the account's last
        ' name.
        Dim name As String = account.Properties("Account_Number").Value & "_" & account.Properties("Account_LastName").Value
        Me.Properties("VCard_Name").Value = name
        Me.Properties("VCard_Salutation").Value = account.Properties("Account_Salutation").Value
        Me.Properties("VCard_Title").Value = account.Properties("Account_Title").Value

        Me.Properties("VCard_Business_Email").Value = account.Properties("Account_Email1").Value

        Me.Properties("VCard_Business").Value = account.Properties("Account_LastName").Value

        Me.Properties("VCard_Function").Value = account.Properties("Account_Function").Value
        Me.Properties("VCard_Street").Value = account.Properties("Account_Street").Value

        Me.Properties("VCard_City").Value = account.Properties("Account_City").Value
        Me.Properties("VCard_Postalcode").Value = account.Properties("Account_PostalCode").Value
        Me.Properties("VCard_Country_Dimension_ID").Value = account.Properties("Account_Country_Dimension_ID").Value

        Me.Properties("VCard_Business_Phone1").Value = account.Properties("Account_Phone1").Value
        Me.Properties("VCard_Business_Phone2").Value = account.Properties("Account_Phone2").Value
        Me.Properties("VCard_Business_Fax").Value = account.Properties("Account_Fax1").Value
        Me.Properties("VCard_Business_Mobile").Value = account.Properties("Account_Mobile1").Value

        Me.Properties("VCard_Business_Website").Value = account.Properties("Account_Website1").Value
    End Sub

    Public Sub FillFromContact(contact As Accounts.AccountContact)

        ' Business fields come from the owning account, opened read-only by the contact's
        ' AccountContact_Account_ID and closed in Finally even if a copy step throws.
        Dim account As Accounts.Account = Me.OpenItem(contact.Properties("AccountContact_Account_ID").Value, BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly, Nothing)

        Try


            Dim name As String = account.Properties("Account_Number").Value & "_" & account.Properties("Account_LastName").Value
            Dim firstname As String = contact.Properties("AccountContact_FirstName").Value

            ' With account 1001 Nord, first name F and last name L the name is 1001_Nord_F_L; an
            ' empty first name gives 1001_Nord_L.
            If Not String.IsNullOrEmpty(firstname) Then
                name &= "_" & firstname
            End If

            name &= "_" & contact.Properties("AccountContact_LastName").Value

            Me.Properties("VCard_Name").Value = name
            Me.Properties("VCard_LastName").Value = contact.Properties("AccountContact_LastName").Value
            Me.Properties("VCard_FirstName").Value = contact.Properties("AccountContact_FirstName").Value
            Me.Properties("VCard_Salutation").Value = contact.Properties("AccountContact_Salutation").Value
            Me.Properties("VCard_Title").Value = contact.Properties("AccountContact_Title").Value

            ' Private fields take the contact's data and business fields take the account's,
            ' except business phone1 and fax, which come from the contact.
            Me.Properties("VCard_Private_Email").Value = contact.Properties("AccountContact_Email1").Value
            Me.Properties("VCard_Business_Email").Value = account.Properties("Account_Email1").Value

            Me.Properties("VCard_Business").Value = account.Properties("Account_LastName").Value

            Me.Properties("VCard_Department").Value = contact.Properties("AccountContact_Department").Value
            Me.Properties("VCard_Function").Value = contact.Properties("AccountContact_Function").Value
            Me.Properties("VCard_Private_Street").Value = contact.Properties("AccountContact_Street").Value

            Me.Properties("VCard_Private_City").Value = contact.Properties("AccountContact_City").Value
            Me.Properties("VCard_Private_Postalcode").Value = contact.Properties("AccountContact_PostalCode").Value
            Me.Properties("VCard_Private_Country_Dimension_ID").Value = contact.Properties("AccountContact_Country_Dimension_ID").Value

            Me.Properties("VCard_Private_Mobile").Value = contact.Properties("AccountContact_Mobile1").Value
            ' The contact's second website is the private one; its first website is the business
            ' one.
            Me.Properties("VCard_Private_Website").Value = contact.Properties("AccountContact_Website2").Value

            Me.Properties("VCard_Business_Phone1").Value = contact.Properties("AccountContact_Phone1").Value
            Me.Properties("VCard_Business_Fax").Value = contact.Properties("AccountContact_Fax1").Value

            Me.Properties("VCard_Street").Value = account.Properties("Account_Street").Value

            Me.Properties("VCard_City").Value = account.Properties("Account_City").Value
            Me.Properties("VCard_Postalcode").Value = account.Properties("Account_PostalCode").Value
            Me.Properties("VCard_Country_Dimension_ID").Value = account.Properties("Account_Country_Dimension_ID").Value

            Me.Properties("VCard_Business_Phone2").Value = account.Properties("Account_Phone2").Value
            Me.Properties("VCard_Business_Mobile").Value = account.Properties("Account_Mobile1").Value

            ' Falls back to the account's website when the contact has none.
            Dim website As String = contact.Properties("AccountContact_Website1").Value
            If String.IsNullOrEmpty(website) Then
                website = account.Properties("Account_Website1").Value
            End If
            Me.Properties("VCard_Business_Website").Value = website
        Finally
            If account IsNot Nothing Then
                account.Close()
            End If
        End Try

    End Sub

    Public Sub SaveAsVcfFile()
        Dim vcardfileName As String = Me.GetValidVcfFileName
        ' The dialog proposes the sanitized name and adds .vcf when the user omits it; nothing is
        ' written if it is cancelled.
        Dim sfd As New SaveFileDialog()
        sfd.DefaultExt = ".vcf"
        sfd.AddExtension = True
        sfd.Filter = "VCard (*.vcf)|*.vcf"
        sfd.FileName = vcardfileName
        sfd.Title = Me.Properties("VCard_Name").Value

        If sfd.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Dim sfname As String = sfd.FileName
            Me.SaveAsVcfFileAtPath(sfname)
        End If

    End Sub

    ''' <summary>
    ''' Returns the written path, or Nothing when the folder dialog is cancelled. An empty or
    ''' missing folderPath opens the dialog.
    ''' </summary>
    Public Function SaveAsVcfFileInFoder(Optional folderPath As String = "") As String

        If String.IsNullOrEmpty(folderPath) Then
            Dim fbd As New FolderBrowserDialog
            fbd.ShowNewFolderButton = True

            If fbd.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Exit Function
            folderPath = fbd.SelectedPath
        End If

        Dim vcardfileName As String = Me.GetValidVcfFileName
        Dim vcardfilePath As String = Path.Combine(folderPath, vcardfileName)
        ' Creates the folder and any missing parents so the write below does not fail on a new
        ' path.
        Directory.CreateDirectory(folderPath)

        SaveAsVcfFileAtPath(vcardfilePath)
        Return vcardfilePath
    End Function

    Public Sub SaveAsVcfFileAtPath(vCardFilePath As String)
        ' The converter turns the whole item into bytes; WriteAllBytes then creates or overwrites
        ' the file.
        Dim vcfData() As Byte = VisitCardConverterFactory.GetInstance().ConvertToBytes(Me)

        File.WriteAllBytes(vCardFilePath, vcfData)
    End Sub

    Protected Overrides Sub SetUserValidationRulesSQL()
        MyBase.SetUserValidationRulesSQL()
        ' Runs after the base call, so this assignment replaces any rule the base set for
        ' VCard_Personnel_ID.
        Me.Properties("VCard_Personnel_ID").UserValidationRuleSQL = ""
    End Sub

    Private Function GetValidVcfFileName() As String
        Dim vcardName As String = Me.Properties("VCard_Name").Value
        ' Each character the file system rejects becomes an underscore, for example 1001_Nord/Sud
        ' becomes 1001_Nord_Sud.vcf.
        For Each invalidChar In System.IO.Path.GetInvalidFileNameChars
            vcardName = vcardName.Replace(invalidChar, "_"c)
        Next

        vcardName &= ".vcf"
        Return vcardName
    End Function


End Class

Public Class VisitCardConverterFactory
    ''' <summary>
    ''' Set to true after the first lookup even if the type was not found, so a missing converter is
    ''' not searched again and GetInstance keeps returning Nothing.
    ''' </summary>
    Private Shared InstanceLoaded As Boolean
    Private Shared Instance As IVisitCardConverter

    Public Shared Function GetInstance() As IVisitCardConverter
        ' Double-checked lock: the outer test skips locking after the first load, and the inner
        ' test stops a second thread from repeating the lookup.
        If Not InstanceLoaded Then
            SyncLock GetType(VisitCardConverterFactory)
                If Not InstanceLoaded Then

                    Dim converterType As Type = OblaTec.BW2Browser.Portal.CurrentInstance.Application.BusinessItems.GetType("Nortavex.Connectivity.Mime.Vcf.VisitCardConverter")
                    If converterType IsNot Nothing Then
                        Instance = Activator.CreateInstance(converterType)
                    End If

                    InstanceLoaded = True
                End If
            End SyncLock
        End If

        Return Instance
    End Function
End Class
End Namespace
