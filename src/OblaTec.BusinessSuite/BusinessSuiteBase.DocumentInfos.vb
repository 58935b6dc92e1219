' Builds the merge fields of a document info from the current item and its table, replaces
' [{Column}] placeholders in text, repoints foreign-key references from one item to another, and
' adds comment, flag and translation entries to the form. FillDocumentInfos is the entry point for
' fields: it passes the parsed XML definition to FillTable, then runs FillDocumentProperties and
' FillSpecialProperties, and finally fills properties from related items opened in one batch.
' FillSpecialProperties and ReplacePlaceHolders both read only row 0 of di.Table. MoveRelationsTo
' reads the database schema, updates every matching column in one transactional script, then
' writes cache mutations for the rows it changed.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Business.Common

Partial Public Class BusinessSuiteBase
    Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

#Region "Variables"
#End Region

#Region "FillDocumentInfos"

    ''' <summary>
    ''' Computes the derived Function_* fields (salutations, mailing address, signature, phone, fax)
    ''' from the ID columns of row 0 of di.Table. It does nothing unless the document's item is a
    ''' BusinessSuiteBase and the table is set. Any exception is logged and stops the remaining
    ''' steps, but fields added before it stay in di.
    ''' </summary>
    Private Shared Sub FillSpecialProperties(ByVal di As DocumentInfo, Optional ByVal ExtractionLanguageID As Long = 0)
        If TypeOf di.BItem Is BusinessSuiteBase Then
            Dim bi As BusinessSuiteBase = CType(di.BItem, BusinessSuiteBase)
            If di.Table IsNot Nothing Then
                Try
                    ' Column presence and ID value are tracked separately because the rules below
                    ' differ: some fields are written as empty when the column exists with a zero
                    ' ID, and are not written at all when the column is absent.
                    Dim PersonnelContactExists As Boolean = di.Table.Columns.Exists("PersonnelContact_ID")
                    Dim PersonnelExists As Boolean = di.Table.Columns.Exists("Personnel_ID")
                    Dim TargetPersonnelExists As Boolean = di.Table.Columns.Exists("Target_Personnel_ID")
                    Dim AccountExists As Boolean = di.Table.Columns.Exists("Account_ID")
                    Dim AccountContactExists As Boolean = di.Table.Columns.Exists("AccountContact_ID")
                    Dim CompanySiteExists As Boolean = di.Table.Columns.Exists("CompanySite_ID")

                    Dim lPersonnelContactID As Long = 0
                    Dim lPersonnelID As Long = 0
                    Dim lTargetPersonnelID As Long = 0
                    Dim lAccountID As Long = 0
                    Dim lAccountContactID As Long = 0
                    Dim lCompanySiteID As Long = 0

                    ' Only row 0 is read; an absent column leaves its ID at 0. A value that CLng
                    ' cannot convert raises into the outer Catch, so no special field is filled.
                    If PersonnelContactExists Then lPersonnelContactID = CLng(di.Table.GetValue(0, "PersonnelContact_ID"))
                    If PersonnelExists Then lPersonnelID = CLng(di.Table.GetValue(0, "Personnel_ID"))
                    If TargetPersonnelExists Then lTargetPersonnelID = CLng(di.Table.GetValue(0, "Target_Personnel_ID"))
                    If AccountExists Then lAccountID = CLng(di.Table.GetValue(0, "Account_ID"))
                    If AccountContactExists Then lAccountContactID = CLng(di.Table.GetValue(0, "AccountContact_ID"))
                    If CompanySiteExists Then lCompanySiteID = CLng(di.Table.GetValue(0, "CompanySite_ID"))

                    ' Used with TrimEnd on every output, so trailing line feeds, carriage returns
                    ' and vertical tabs are removed from each field value.
                    Dim lStringTrimSeparators() As Char = New Char() {vbLf, vbCr, vbVerticalTab, Chr(13)}

                    Dim lExtractionLanguageID As Long = ExtractionLanguageID

                    ' Language precedence: the item's Document_Language_Dimension_ID property
                    ' wins, then ActivityTemplate_Language_Dimension_ID, and the
                    ' ExtractionLanguageID argument is used only when neither property exists.
                    If bi.Properties.Exists("Document_Language_Dimension_ID") Then
                        lExtractionLanguageID = CLng(bi.Properties("Document_Language_Dimension_ID").Value)
                    ElseIf bi.Properties.Exists("ActivityTemplate_Language_Dimension_ID") Then
                        lExtractionLanguageID = CLng(bi.Properties("ActivityTemplate_Language_Dimension_ID").Value)
                    End If

                    ' With no account, personnel contact or personnel ID there is no recipient.
                    ' The four salutation fields are written empty only if at least one of those
                    ' columns exists; otherwise they are not added.
                    If lAccountID = 0 AndAlso lPersonnelContactID = 0 AndAlso lPersonnelID = 0 Then
                        If AccountExists OrElse PersonnelExists OrElse PersonnelContactExists Then
                            ' Pas d adresse de courrier disponible : alimenter tous les champs avec des vides
                            FillDocumentInfoFieldsWithEmptyValues(di)
                        End If
                    Else

                        ' Account branch: taken when the Account_ID column exists and either the
                        ' account or the account contact ID is set. A contact without an account
                        ' gives empty salutations; otherwise the account-and-contact overload
                        ' produces all four.
                        If AccountExists AndAlso (lAccountID <> 0 OrElse lAccountContactID <> 0) Then
                            If lAccountID <> 0 OrElse lAccountContactID <> 0 Then
                                If lAccountID = 0 Then
                                    ' Pas d'adresse disponible : alimenter tous les champs avec des vides
                                    FillDocumentInfoFieldsWithEmptyValues(di)
                                Else
                                    ' lAccountContactID peut etre 0, alors si un champ Declination est rempli, la salutation n'est pas negative
                                    Dim lout As String = bi.GetLetterSalutation(lAccountID, lAccountContactID, False, SalutationType.Letter, lExtractionLanguageID)
                                    lout = If(lout, "")
                                    AddDocumentInfoField(di, "Function_GetLetterSalutation", lout.TrimEnd(lStringTrimSeparators))
                                    lout = bi.GetLetterSalutation(lAccountID, lAccountContactID, True, SalutationType.Letter, lExtractionLanguageID)
                                    lout = If(lout, "")
                                    AddDocumentInfoField(di, "Function_GetLetterSalutationPersonnel", lout.TrimEnd(lStringTrimSeparators))
                                    lout = bi.GetLetterSalutation(lAccountID, lAccountContactID, False, SalutationType.Email, lExtractionLanguageID)
                                    lout = If(lout, "")
                                    AddDocumentInfoField(di, "Function_GetEmailSalutation", lout.TrimEnd(lStringTrimSeparators))
                                    lout = bi.GetLetterSalutation(lAccountID, lAccountContactID, True, SalutationType.Email, lExtractionLanguageID)
                                    lout = If(lout, "")
                                    AddDocumentInfoField(di, "Function_GetEmailSalutationPersonnel", lout.TrimEnd(lStringTrimSeparators))
                                End If
                            End If
                        Else
                            ' Non-account branch: an account contact without a usable account
                            ' gives empty salutations. Otherwise a set personnel contact ID is
                            ' used, and if it is zero, Target_Personnel_ID is used. Example:
                            ' Account_ID 0, PersonnelContact_ID 0, Personnel_ID 12,
                            ' Target_Personnel_ID 0 reaches this point and ends with empty
                            ' salutations.
                            If lAccountContactID = 0 Then
                                If lPersonnelContactID = 0 Then
                                    ' priorite Personne physique
                                    If PersonnelExists AndAlso lTargetPersonnelID <> 0 Then
                                        ' Document comportant le champ Personnel_ID
                                        Dim lout As String = bi.GetLetterSalutation(lTargetPersonnelID, False, SalutationType.Letter, lExtractionLanguageID)
                                        lout = If(lout, "")
                                        AddDocumentInfoField(di, "Function_GetLetterSalutation", lout.TrimEnd(lStringTrimSeparators))
                                        lout = bi.GetLetterSalutation(lTargetPersonnelID, True, SalutationType.Letter, lExtractionLanguageID)
                                        lout = If(lout, "")
                                        AddDocumentInfoField(di, "Function_GetLetterSalutationPersonnel", lout.TrimEnd(lStringTrimSeparators))
                                        lout = bi.GetLetterSalutation(lTargetPersonnelID, False, SalutationType.Email, lExtractionLanguageID)
                                        lout = If(lout, "")
                                        AddDocumentInfoField(di, "Function_GetEmailSalutation", lout.TrimEnd(lStringTrimSeparators))
                                        lout = bi.GetLetterSalutation(lTargetPersonnelID, True, SalutationType.Email, lExtractionLanguageID)
                                        lout = If(lout, "")
                                        AddDocumentInfoField(di, "Function_GetEmailSalutationPersonnel", lout.TrimEnd(lStringTrimSeparators))
                                    Else
                                        ' Pas d'adresse disponible : alimenter tous les champs avec des vides
                                        FillDocumentInfoFieldsWithEmptyValues(di)
                                    End If
                                Else
                                    ' Cas utilisation des revendeurs : Le contact revendeur ne doit pas etre gere par contact revendeur mais directement par la Personne physique
                                    If PersonnelContactExists Then
                                        ' Uses the personnel contact ID with the same single-ID
                                        ' overload and the same four variants as the target
                                        ' personnel case.
                                        Dim lout As String = bi.GetLetterSalutation(lPersonnelContactID, False, SalutationType.Letter, lExtractionLanguageID)
                                        lout = If(lout, "")
                                        AddDocumentInfoField(di, "Function_GetLetterSalutation", lout.TrimEnd(lStringTrimSeparators))
                                        lout = bi.GetLetterSalutation(lPersonnelContactID, True, SalutationType.Letter, lExtractionLanguageID)
                                        lout = If(lout, "")
                                        AddDocumentInfoField(di, "Function_GetLetterSalutationPersonnel", lout.TrimEnd(lStringTrimSeparators))
                                        lout = bi.GetLetterSalutation(lPersonnelContactID, False, SalutationType.Email, lExtractionLanguageID)
                                        lout = If(lout, "")
                                        AddDocumentInfoField(di, "Function_GetEmailSalutation", lout.TrimEnd(lStringTrimSeparators))
                                        lout = bi.GetLetterSalutation(lPersonnelContactID, True, SalutationType.Email, lExtractionLanguageID)
                                        lout = If(lout, "")
                                        AddDocumentInfoField(di, "Function_GetEmailSalutationPersonnel", lout.TrimEnd(lStringTrimSeparators))
                                    Else
                                        ' Pas d'adresse disponible : alimenter tous les champs avec des vides
                                        FillDocumentInfoFieldsWithEmptyValues(di)
                                    End If
                                End If
                            Else
                                ' Pas d'adresse disponible : alimenter tous les champs avec des vides
                                FillDocumentInfoFieldsWithEmptyValues(di)
                            End If
                        End If
                    End If


                    ' The mailing address field is written only when an Account_ID column exists:
                    ' empty for account 0, otherwise built from the account, its contact and the
                    ' company site (each may be 0).
                    If AccountExists Then
                        If lAccountID = 0 Then
                            AddDocumentInfoField(di, "Function_GetMailingAddress", "")
                        Else
                            ' Recuperer l'adresse postale
                            Dim lout As String = bi.GetMailingAddress(lAccountID, lAccountContactID, lCompanySiteID)
                            ' CrLf line breaks become vertical tabs, so a multi-line address is
                            ' stored as one field value; trailing separators are then trimmed.
                            lout = Replace(lout, vbCrLf, vbVerticalTab) ' Replace CrLf by VerticalTab
                            lout = If(lout, "")
                            AddDocumentInfoField(di, "Function_GetMailingAddress", lout.TrimEnd(lStringTrimSeparators))
                        End If
                    End If

                    ' Cas du telemarketing ou l'adresse est a aller chercher dans la campagne
                    If lAccountID = 0 AndAlso di.Table.Columns.Exists("Document_ProjectAccount_ID") AndAlso
                        Not String.IsNullOrEmpty(CStr(di.Table.GetValue(0, "Document_ProjectAccount_ID"))) Then

                        ' Telemarketing case: with no account, the address comes from the
                        ' campaign's target person. The project account is opened, its
                        ' CampaignTarget_Personnel_ID read, and that item's own GetMailingAddress
                        ' overwrites Function_GetMailingAddress when it is a BusinessSuiteBase.
                        Dim lDocument_ProjectAccountID As Long = CLng(di.Table.GetValue(0, "Document_ProjectAccount_ID"))
                        Dim lDocument_ProjectAccount As BusinessItem = Nothing
                        Dim lCampaignTargetPersonnel As BusinessItem = Nothing
                        Try
                            lDocument_ProjectAccount = OblaTec.BW2Browser.Portal.CurrentInstance.OpenItem(lDocument_ProjectAccountID, BusinessItem.OpenStyle.Normal)
                            If lDocument_ProjectAccount IsNot Nothing Then
                                Dim lCampaignTargetPersonnelID As Long = CLng(lDocument_ProjectAccount.Properties("CampaignTarget_Personnel_ID").Value)
                                If lCampaignTargetPersonnelID <> 0 Then
                                    lCampaignTargetPersonnel = OblaTec.BW2Browser.Portal.CurrentInstance.OpenItem(lCampaignTargetPersonnelID, BusinessItem.OpenStyle.Normal)
                                    If TypeOf lCampaignTargetPersonnel Is BusinessSuiteBase Then
                                        Dim lout As String = CType(lCampaignTargetPersonnel, BusinessSuiteBase).GetMailingAddress()
                                        lout = Replace(lout, vbCrLf, vbVerticalTab) ' Replace CrLf by VerticalTab
                                        lout = If(lout, "")
                                        AddDocumentInfoField(di, "Function_GetMailingAddress", lout.TrimEnd(lStringTrimSeparators))
                                    End If
                                End If
                            End If
                        Finally
                            ' Both opened items are closed in Finally, if still open, so they are
                            ' released even when reading a property or building the address
                            ' throws.
                            If lDocument_ProjectAccount IsNot Nothing Then
                                If Not lDocument_ProjectAccount.IsClosed Then lDocument_ProjectAccount.Close()
                            End If
                            If lCampaignTargetPersonnel IsNot Nothing Then
                                If Not lCampaignTargetPersonnel.IsClosed Then lCampaignTargetPersonnel.Close()
                            End If
                        End Try
                    End If

                    ' Alimenter les informations de signature basees uniquement sur la Personne physique
                    If PersonnelExists Then
                        ' Signature fields depend only on Personnel_ID. With the column present,
                        ' ID 0 gives two empty fields; otherwise the full and short signatures are
                        ' produced, with CrLf converted to vertical tabs as for the address.
                        If lPersonnelID = 0 Then
                            AddDocumentInfoField(di, "Function_GetLetterSignature", "")
                            AddDocumentInfoField(di, "Function_GetLetterSignature_Short", "")
                        Else
                            ' Signature deroulante
                            Dim lout As String = bi.GetLetterSignature(lPersonnelID)
                            lout = Replace(lout, vbCrLf, vbVerticalTab) ' Replace CrLf by VerticalTab
                            lout = If(lout, "")
                            AddDocumentInfoField(di, "Function_GetLetterSignature", lout.TrimEnd(lStringTrimSeparators))

                            ' Signature deroulante - version courte
                            lout = bi.GetLetterSignature(lPersonnelID, True)
                            lout = Replace(lout, vbCrLf, vbVerticalTab) ' Replace CrLf by VerticalTab
                            lout = If(lout, "")
                            AddDocumentInfoField(di, "Function_GetLetterSignature_Short", lout.TrimEnd(lStringTrimSeparators))
                        End If
                    End If

                    ' Alimenter les informations de telephone et de fax
                    If PersonnelExists Then
                        ' The "assigned to" phone and fax come from Personnel_ID when that column
                        ' exists, otherwise from CompanySite_ID. The choice depends on which
                        ' column exists, not on the value, so a zero ID is still passed with its
                        ' column prefix.
                        Dim lout As String = bi.GetPhoneNumber(lPersonnelID, "Personnel_")
                        lout = Replace(lout, vbCrLf, vbVerticalTab) ' Replace CrLf by VerticalTab
                        lout = If(lout, "")
                        AddDocumentInfoField(di, "Function_GetPhoneNumberAssignedTo", lout.TrimEnd(lStringTrimSeparators))
                        lout = bi.GetFaxNumber(lPersonnelID, "Personnel_")
                        lout = Replace(lout, vbCrLf, vbVerticalTab) ' Replace CrLf by VerticalTab
                        lout = If(lout, "")
                        AddDocumentInfoField(di, "Function_GetFaxNumberAssignedTo", lout.TrimEnd(lStringTrimSeparators))
                    ElseIf CompanySiteExists Then
                        Dim lout As String = bi.GetPhoneNumber(lCompanySiteID, "CompanySite_")
                        lout = Replace(lout, vbCrLf, vbVerticalTab) ' Replace CrLf by VerticalTab
                        lout = If(lout, "")
                        AddDocumentInfoField(di, "Function_GetPhoneNumberAssignedTo", lout.TrimEnd(lStringTrimSeparators))
                        lout = bi.GetFaxNumber(lCompanySiteID, "CompanySite_")
                        lout = Replace(lout, vbCrLf, vbVerticalTab) ' Replace CrLf by VerticalTab
                        lout = If(lout, "")
                        AddDocumentInfoField(di, "Function_GetFaxNumberAssignedTo", lout.TrimEnd(lStringTrimSeparators))
                    End If
                    ' The account phone and fax likewise prefer the AccountContact_ID column over
                    ' Account_ID, by column presence only.
                    If AccountContactExists Then
                        Dim lout As String = bi.GetPhoneNumber(lAccountContactID, "AccountContact_")
                        lout = Replace(lout, vbCrLf, vbVerticalTab) ' Replace CrLf by VerticalTab
                        lout = If(lout, "")
                        AddDocumentInfoField(di, "Function_GetPhoneNumberAccount", lout.TrimEnd(lStringTrimSeparators))
                        lout = bi.GetFaxNumber(lAccountContactID, "AccountContact_")
                        lout = Replace(lout, vbCrLf, vbVerticalTab) ' Replace CrLf by VerticalTab
                        lout = If(lout, "")
                        AddDocumentInfoField(di, "Function_GetFaxNumberAccount", lout.TrimEnd(lStringTrimSeparators))
                    ElseIf AccountExists Then
                        Dim lout As String = bi.GetPhoneNumber(lAccountID, "Account_")
                        lout = Replace(lout, vbCrLf, vbVerticalTab) ' Replace CrLf by VerticalTab
                        lout = If(lout, "")
                        AddDocumentInfoField(di, "Function_GetPhoneNumberAccount", lout.TrimEnd(lStringTrimSeparators))
                        lout = bi.GetFaxNumber(lAccountID, "Account_")
                        lout = Replace(lout, vbCrLf, vbVerticalTab) ' Replace CrLf by VerticalTab
                        lout = If(lout, "")
                        AddDocumentInfoField(di, "Function_GetFaxNumberAccount", lout.TrimEnd(lStringTrimSeparators))
                    End If

                Catch ex As Exception
                    di.BItem.Portal.Trace.Log(ex, di.BItem)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the four salutation fields as empty strings, so every branch that finds no recipient
    ''' still leaves the same salutation keys in di.
    ''' </summary>
    Private Shared Sub FillDocumentInfoFieldsWithEmptyValues(ByVal di As DocumentInfo)
        AddDocumentInfoField(di, "Function_GetLetterSalutation", "")
        AddDocumentInfoField(di, "Function_GetLetterSalutationPersonnel", "")
        AddDocumentInfoField(di, "Function_GetEmailSalutation", "")
        AddDocumentInfoField(di, "Function_GetEmailSalutationPersonnel", "")
    End Sub

    ''' <summary>
    ''' Order matters: the XML table definition is applied only when XMLDef is non-empty, then
    ''' document properties, then special properties, which read row 0 of di.Table. Any exception is
    ''' logged and ends the fill.
    ''' </summary>
    Public Shared Sub FillDocumentInfos(ByVal di As DocumentInfo, ByVal XMLDef As String, Optional ByVal ExtractionLanguageID As Long = 0)
        Try
            ' Remplir la table d info du document
            Dim ld As BusinessSuite.BusinessSuiteBase.LinkMode = LinkMode.None
            If XMLDef <> "" Then
                Dim lx As New OblaTec.BW2Browser.Tools.XMLFile(XMLDef)
                FillTable(di, lx, ExtractionLanguageID)
            End If
            ' ld starts as None and is passed to FillDocumentProperties; related items are
            ' processed below only if ld is no longer None after this call and the item is a
            ' DocumentBase.
            FillDocumentProperties(di, ld)
            FillSpecialProperties(di, ExtractionLanguageID)

            ' Remplir les autres objets contextuels du document
            If ld <> LinkMode.None AndAlso TypeOf di.BItem Is OblaTec.BusinessSuite.Documents.DocumentBase Then
                ' Creer une liste de toutes les Business Suite Base a ouvrir et ouvrir toutes les Business suite base en une seule fois
                Dim ldids_TableNames() As Long
                ' Collects the related item IDs together with their table names, so all items open
                ' in one OpenItems call instead of one call per item.
                Dim lids() As Long = GetDocumentRelatedItemIDs(di, ldids_TableNames)
                Dim lbis() As BusinessItem = di.BItem.Portal.OpenItems(lids, ldids_TableNames, BusinessItem.OpenStyle.Normal, Nothing, Nothing)
                Try
                    ' Entries that could not be opened come back as Nothing and are skipped; the
                    ' others add their properties to di according to ld.
                    For i As Int32 = 0 To lbis.GetUpperBound(0)
                        Dim lbi As BusinessItem = lbis(i)
                        If lbi IsNot Nothing Then
                            FillProperties(di, lbi, ld)
                        End If
                    Next
                Finally
                    ' Closing in Finally releases every item from the batch, even if
                    ' FillProperties throws for one of them.
                    di.BItem.Portal.CloseItems(lbis, pi:=Nothing)
                End Try
            End If

        Catch ex As Exception
            di.BItem.Portal.Trace.Log(ex, di.BItem)
        End Try
    End Sub

#End Region

#Region "ReplacePlaceHolders"

    ''' <summary>
    ''' Permet de remplacer les descripteurs de type [{Nom_DE_LA_COLONNE}] par leur valeur correspondante dans le texte
    ''' </summary>
    Public Function ReplacePlaceHolders(ByVal di As DocumentInfo, ByVal txt As String) As String
        ' lout keeps the original text, so any exception during replacement returns the input
        ' unchanged.
        Dim lout As String = ""
        Try
            ' Text without an opening "[{" marker is returned as is, without reading the table.
            If txt = "" OrElse txt.IndexOf("[{") = -1 Then Return txt

            ' Construire un Hashtable avec toutes les colonnes du premier enregistrement
            lout = txt
            ' Maps each column name to its value in row 0 of di.Table; placeholders are matched
            ' against these names exactly.
            Dim lhtValues As New Hashtable
            For lCount As Int32 = 0 To di.Table.Columns.Count - 1
                lhtValues(di.Table.Columns.Column(lCount).Name) = di.Table.GetValue(0, lCount)
            Next

            If lhtValues.Count = 0 Then Return txt

            Dim posDeb As Int32 = 1
            Dim posFin As Int32 = 1
            Dim pos As Int32 = 1
            ' Each pass finds the next "}]" after pos, then the nearest "[{" before it, so the
            ' innermost pair is taken. Positions are 1-based (InStr), so the name starts at
            ' 0-based posDeb+1. Example: "Hi [{Name}]!" gives posDeb 4 and posFin 10, and
            ' Substring(5, 4) is "Name".
            Do
                posFin = InStr(pos, txt, "}]")
                If posFin = 0 Then
                    Exit Do
                Else
                    posDeb = InStrRev(txt, "[{", posFin)
                    If posDeb > 0 AndAlso posFin > posDeb Then
                        pos = posFin + 2
                        Dim lColumnName As String = txt.Substring(posDeb + 1, posFin - posDeb - 2)
                        Dim lValue As String = ""
                        ' An unknown name replaces the placeholder with the bare name, so
                        ' "[{Foo}]" becomes "Foo"; a Nothing value becomes empty.
                        If lhtValues.ContainsKey(lColumnName) Then
                            lValue = CStr(lhtValues(lColumnName))
                            If lValue Is Nothing Then lValue = ""
                        Else
                            lValue = lColumnName
                        End If
                        ' Replace changes every occurrence of that placeholder at once. pos is
                        ' then set to just after the inserted value: with "Ann" at posDeb 4, pos
                        ' is 7, the "!" of "Hi Ann!", so the search resumes there.
                        txt = Replace(txt, "[{" & lColumnName & "}]", lValue)
                        pos = posDeb + lValue.Length
                    Else
                        ' A "}]" with no earlier "[{" ends the loop, and the rest of the text is
                        ' left as it is.
                        Exit Do
                    End If
                End If
            Loop

            Return txt
        Catch ex As Exception
            Return lout
        End Try
    End Function

#End Region

#Region "Move"

    ''' <summary>
    ''' Repoints every reference to this item's ID to NewItemID in the terp/tcust tables. Nothing
    ''' happens for an unsaved item (ID 0).
    ''' </summary>
    Public Sub MoveRelationsTo(ByVal NewItemID As Long)
        If ID = 0 Then Return
        Dim lOldItemID As Long = ID
        Dim ldsql(1) As String
        ' First query: primary-key columns of terp%/tcust% tables. Second query: every column of
        ' those tables ending in _ID, except those ending in _Dimension_ID. The [_] escapes the
        ' LIKE wildcard so the underscore is matched literally.
        ldsql(0) = "SELECT Column_Name, kcu.TABLE_NAME FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE kcu"
        ldsql(0) &= " INNER JOIN INFORMATION_SCHEMA.TABLE_CONSTRAINTS tc ON (tc.TABLE_CATALOG = kcu.TABLE_CATALOG AND tc.TABLE_SCHEMA = kcu.TABLE_SCHEMA AND tc.TABLE_NAME = kcu.TABLE_NAME AND tc.CONSTRAINT_NAME = kcu.CONSTRAINT_NAME)"
        ldsql(0) &= " WHERE tc.CONSTRAINT_TYPE = 'PRIMARY KEY'"
        ldsql(0) &= " AND (tc.TABLE_NAME LIKE 'terp%' OR tc.TABLE_NAME LIKE 'tcust%') AND tc.TABLE_NAME != 'dtproperties'"
        ldsql(1) = "SELECT Table_Name, Column_Name FROM INFORMATION_SCHEMA.[COLUMNS] "
        ldsql(1) &= " WHERE (Table_Name LIKE 'terp%' OR Table_Name LIKE 'tcust%') AND(Column_Name LIKE '%[_]ID' AND (NOT COLUMN_Name LIKE '%[_]Dimension_ID'))"
        ldsql(1) &= " ORDER BY Column_Name"

        Dim ltbls() As OblaTec.BW2Browser.Tools.Table
        ltbls = GetTables(ldsql)

        Dim ltblColumns As OblaTec.BW2Browser.Tools.Table = ltbls(0)
        Dim ltblRelationTables As OblaTec.BW2Browser.Tools.Table = ltbls(1)

        ' The target item's business object GUID, passed to the move handlers to decide which ones
        ' apply.
        Dim lNewGuid As String = Portal.GetItemBOGUID(NewItemID)

        Using lDBScript As OblaTec.BW2Browser.Database.DBScript = Portal.CreateDBScript()
            ' One transaction holds all updates, and the handler commands are added to the same
            ' script, so they are committed together on Execute.
            lDBScript.AddBeginTransaction()
            lDBScript.AddCommitAllTransactionsOnExecute()
            lDBScript.AddCommandTimeout(60000)
            lDBScript.Timeout = 180000
            For I As Int32 = 0 To ltblRelationTables.RowCount - 1
                Dim lTableName As String = CStr(ltblRelationTables.GetValue(I, 0))
                Dim lColumnName As String = CStr(ltblRelationTables.GetValue(I, 1))

                Dim listHandlers As List(Of IMoveRelationHandler) = (
                    From handler In Nortavex.ContainerFactory.GetItem(Of IEnumerable(Of IMoveRelationHandler))()
                    Where handler.IsApplicable(lNewGuid, lTableName, lColumnName)).ToList()

                ' A column is updated only when its name has no row in the primary-key result, so
                ' key columns are never rewritten. The applicable handlers add their commands
                ' before the UPDATE for the same column.
                If ltblColumns.GetRowIndex(lColumnName) < 0 Then
                    If listHandlers.Count > 0 Then
                        For Each handler As IMoveRelationHandler In listHandlers
                            handler.TryExecute(lDBScript, lNewGuid, lTableName, lColumnName, NewItemID, lOldItemID)
                        Next
                    End If
                    Dim lcmd As String = ""
                    lcmd &= "UPDATE " & lTableName & " SET "
                    lcmd &= lColumnName & "=" & CStr(NewItemID)
                    Dim ltblIDColumn As String = Nothing
                    If Portal.ConfigurationInfo.TableExists(lTableName) Then
                        ltblIDColumn = Portal.ConfigurationInfo.GetTableInfo(lTableName).IDColumn
                    End If
                    ' When the table's ID column is known, OUTPUT Deleted returns the IDs of the
                    ' changed rows as result "Res" plus the loop index, which the mutation pass
                    ' below reads. Otherwise the UPDATE is added as plain SQL and returns nothing.
                    If Not String.IsNullOrEmpty(ltblIDColumn) Then
                        lcmd &= " OUTPUT Deleted." & ltblIDColumn
                        lcmd &= " WHERE " & lColumnName & "=" & CStr(lOldItemID)
                        lDBScript.AddSelect("Res" & CStr(I), lcmd)
                    Else
                        lcmd &= " WHERE " & lColumnName & "=" & CStr(lOldItemID)
                        lDBScript.AddSQL(lcmd)
                    End If
                End If
            Next

            Dim lRS As ResultSet = lDBScript.Execute()

            ' Second script: for each changed row whose item is in the portal cache, a write
            ' mutation is added, so cached copies see the new reference. It is executed only if at
            ' least one mutation was created.
            Using lMutationDBScript As DBScript = Portal.CreateDBScript()
                lMutationDBScript.AddBeginTransaction()
                lMutationDBScript.AddCommitAllTransactionsOnExecute()
                lMutationDBScript.Timeout = 180000
                Dim lCreatedMutations As Integer = 0
                For I As Int32 = 0 To ltblRelationTables.RowCount - 1
                    ' Tables without a Res entry (plain SQL updates or skipped columns) yield
                    ' Nothing and are passed over.
                    Dim lTbl As Table = lRS.GetTable("Res" & CStr(I))
                    If lTbl IsNot Nothing AndAlso lTbl.RowCount > 0 Then
                        For lRow As Integer = 0 To lTbl.RowCount - 1
                            Dim lItemID As Long = CLng(lTbl.GetValue(lRow, 0))
                            If Portal.Cache.IsCached(lItemID) Then
                                lMutationDBScript.AddWriteMutation(lItemID.ToString, Portal.Cache.GetItemBOID(lItemID))
                                lCreatedMutations += 1
                            End If
                        Next
                    End If
                Next
                If lCreatedMutations > 0 Then
                    Portal.Trace.Log(String.Format("Moving relations resulted in {0} cache related changes. Mutations will been created to the corresponding items.", lCreatedMutations), Me)
                    lMutationDBScript.Execute()
                End If
            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Lets the user pick the target item through Browse with the given restriction; a result of 0
    ''' (nothing chosen) leaves all relations unchanged.
    ''' </summary>
    Public Overridable Sub MoveRelationsTo(ByVal BrowseGUID As String, ByVal InValue As Long, ByVal RestrictionSQL As String, ByVal RestrictionTable As String)
        ' fonction permettant de deplacer les liens d une entite vers une autre
        ' utiliser la DQE automatique et appeler Move qui fera le changement de tous les liens
        Dim lid As Long = Browse(BrowseGUID, InValue, RestrictionSQL, RestrictionTable)
        If lid <> 0 Then
            MoveRelationsTo(lid)
        End If
    End Sub

    ''' <summary>
    ''' Exposed as a callable action that browses items of this item's own business object with no
    ''' restriction.
    ''' </summary>
    <OblaTec.BW2Browser.BusinessObjects.CallableAction(OblaTec.BW2Browser.BusinessObjects.CallableActionMode.None)> _
    Public Overridable Sub MoveRelationsTo()
        MoveRelationsTo(Me.BusinessObject.GUID, 0, "", "")
    End Sub

#End Region

#Region "Comments"

    ''' <summary>
    ''' The comments preview is keyed by this item's ID, so an unsaved item is saved first. A data
    ''' exception goes to OnDataException, any other error is shown in a message box, and both stop
    ''' before the preview opens.
    ''' </summary>
    Private Sub ShowCommentsOnMenuItemClick(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal b As System.Windows.Forms.MouseButtons)
        If Me.ID = 0 Then
            Try
                Me.Save()
            Catch ex2 As OblaTec.BW2Browser.BusinessObjects.BW2DataException
                OnDataException(ex2, Me.Silent)
                Exit Sub
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Sub
            End Try
        End If

        Dim lCommentsPreview As BusinessItem = Me.CreateItem(Nortavex.Business.Constants.Common.Objects.CommentsPreview.Guid)
        lCommentsPreview.Properties("Runtime_Item_ID").Value = Me.ID
        lCommentsPreview.Show()
    End Sub

    ''' <summary>
    ''' Comments are offered only for databound objects, and never for the Comment object itself.
    ''' </summary>
    Private Shared Function AreCommentsAvailable(ByVal ID As Long, ByVal BOInfo As BusinessObjectInfo) As Boolean
        Return BOInfo.Type = BusinessObjectInfo.ObjectType.Databound AndAlso
               BOInfo.GUID <> Nortavex.Business.Constants.Common.Objects.Comment.Guid
    End Function

    ''' <summary>
    ''' The comment menu item and its count are added only when m_CommentsCount is not negative. The
    ''' separators and the flag and priority items are always added after the base items.
    ''' </summary>
    Protected Overrides Sub UpdateStatusBarItems(ByVal host As OblaTec.BW2Browser.Forms.FormHost)
        MyBase.UpdateStatusBarItems(host)
        host.AddStatusBarSeparator()
        If m_CommentsCount >= 0 Then
            host.AddCommentMenuItem()
            host.UpdateCountOfComments(m_CommentsCount)
        End If
        host.AddStatusBarSeparator()
        host.AddFlagPropertyMenuItem()
        host.AddPriorityPropertyMenuItem()
    End Sub

#End Region

#Region "Wizards"

    ''' <summary>
    ''' Adds the translation wizard to the toolbar only for a visible item that has at least one of
    ''' the four translatable ID properties. The menu is created once per key and reused, errors are
    ''' logged, and the base toolbar is always filled afterwards.
    ''' </summary>
    Protected Overrides Sub OnFillToolBar()
        If Visible Then
            '  Wizard Traductions (Caption_ID,Caption2_ID,Description_ID,Description2_ID)
            If Properties.Exists("Caption_ID") OrElse
                Properties.Exists("Caption2_ID") OrElse
                Properties.Exists("Description_ID") OrElse
                Properties.Exists("Description2_ID") Then
                Try
                    If Not Menus.KeyExists("TranslationWizard") Then
                        Menus.Add("TranslationWizard", "Translations", ".txt", "TranslationWizard")
                    End If
                    Host.ToolBar.Add(Me.Menus("TranslationWizard"), True)
                Catch ex As Exception
                    Portal.Trace.Log(ex, Me)
                End Try
            End If
        End If
        MyBase.OnFillToolBar()
    End Sub

#End Region

End Class
