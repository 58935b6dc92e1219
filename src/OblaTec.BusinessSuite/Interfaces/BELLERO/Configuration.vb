' Shared settings for the BELLERO migration: a hint text listing manual preparation steps, default
' paths, GUIDs, codes and prefixes, and an enum of Baublatt account types. Two shared functions
' normalize language codes. ValidateLanguageCode turns digit codes into letter codes, and
' GetSystemLanguageCode turns those letters into two-digit system codes, falling back to
' DEFAULT_LANGUAGE_CODE. Values declared Const are fixed at compile time. The Public Shared fields
' can be reassigned at run time, which changes every later read of them, including the language
' fallback.
Imports OblaTec.BW2Browser.Client.Controls
Imports OblaTec.BW2Browser.Client.Forms
Imports OblaTec.BW2Browser.Client.Commands
Imports OblaTec.BW2Browser.Client.UI
Imports OblaTec.BW2Browser.Client.Reports.ReportViewer
Imports OblaTec.BW2Browser.Client.MainMenu
Imports OblaTec.BW2Browser.Client
Imports OblaTec.BW2Browser.Client.Controls.AdvSplitter
Imports OblaTec.BW2Browser.Client.Controls.Callendar
Imports OblaTec.BW2Browser.Client.Messages.ItemMessages
Imports OblaTec.BW2Browser.Client.Infos
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Client.Itemscript
Imports OblaTec.BW2Browser.Forms
Imports Nortavex.Connectivity.Ebics.PostFinanceCH.PFCustom
Imports OblaTec.BW2Browser.Client.Controls.TreeGridControl
Imports OblaTec.BW2Browser.Client.Windows
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Integration
Imports OblaTec.BW2Browser.Common
Imports System.Web.Security
Imports Microsoft.VisualBasic.FileIO
Imports System.DirectoryServices.AccountManagement

Namespace Interfaces.BELLERO
Public Class Configuration

#Region "BELLERO Migration"

    ''' <summary>
    ''' A German checklist of settings to make before import (a registry entry, default values,
    ''' CustomDimension objects to activate) and of layouts that need extra fields. ChrW(252)
    ''' supplies the character ü, while vbCrLf and vbTab give the line breaks and the indentation of
    ''' the nested items.
    ''' </summary>
    Public Const HINTSText = "Einstellungen vor Import:" & vbCrLf & vbCrLf & _
                                "- Registry setzen 'RTF f" & ChrW(252) & "r Bemerkungen'" & vbCrLf & vbCrLf & _
                                "- Standard-Werte setzen" & " " & vbCrLf & _
                                vbTab & "- 'OffertEntscheid': f" & ChrW(252) & "r SalesDocumentDenialReasons" & vbCrLf & vbCrLf & _
                                "- CustomDimension-Objekte aktivieren" & " " & vbCrLf & _
                                vbTab & "- 'Projects List01': f" & ChrW(252) & "r ofafob-code" & vbCrLf & _
                                vbTab & "- 'SalesDocument List01': f" & ChrW(252) & "r ofafob-code" & vbCrLf & _
                                vbTab & "- 'SalesDocumentItem List01': f" & ChrW(252) & "r ofafob-code" & vbCrLf & _
                                vbTab & "- 'SalesDocumentItem List02': f" & ChrW(252) & "r oao1-code" & vbCrLf & vbCrLf & _
                            "Layouts-Anpassungen (zus. Felder):" & vbCrLf & _
                                "- Adresse" & vbCrLf & _
                                "- Kontakt" & vbCrLf & _
                                "- Projekt" & vbCrLf & _
                                "- Offerte/Anfrage Positionen " & vbCrLf

    ''' <summary>
    ''' Shared rather than Const, so this path and the count below are only defaults that any code
    ''' can overwrite before they are read.
    ''' </summary>
    Public Shared DEFAULT_DATABASEPATH As String = "d:\projekte\BELLERO\sssmigration.mdb"
    Public Shared DEFAULT_ITEMCOUNTBEFOREEXECUTION As Integer = 200

    Public Const DEFAULT_USERLANGUAGECODE_GUID = "431b21c4-54d1-4269-9a28-f3df54dfdbda"
    ''' <summary>
    ''' Fallback used by GetSystemLanguageCode for unmapped codes; with "D" they resolve to "02",
    ''' and if this is set to empty they resolve to "02" directly.
    ''' </summary>
    Public Shared DEFAULT_LANGUAGE_CODE As String = "D"
    Public Shared DEFAULT_CURRENCY_GUID As String = "d0871842-cd39-4804-b3d3-17a7be506e77"
    Public Shared DEFAULT_TAXCODE_GUID As String = "88a423a9-d59a-42d9-bb7f-6d29a44a7527"
    Public Shared DEFAULT_UNIT_GUID As String = "83163cba-28db-453a-8487-9cc9147caa54"
    Public Shared DEFAULT_ITEMCREATEDFLAG_GUID As String = "f6416c41-1a88-41ca-9efc-fa4068fa9eef"
    Public Shared DEFAULT_ADDITIONALITEMCREATEDFLAG_GUID As String = "10799a49-5c9f-4b67-9af5-9c0840339d1a"
    Public Shared DEFAULT_FILLACCOUNTSTATEINDIMENSION As Boolean = True

    ''' <summary>
    ''' Single-letter codes for the incoming phone, fax, email and appointment kinds; as Const they
    ''' are fixed at compile time, unlike the shared fields around them.
    ''' </summary>
    Public Const DEFAULT_INCOMING_PHONE_CODE As String = "T"
    Public Const DEFAULT_INCOMING_FAX_CODE As String = "F"
    Public Const DEFAULT_INCOMING_EMAIL_CODE As String = "E"
    Public Const DEFAULT_INCOMING_APPOINTMENT_CODE As String = "B"

    Public Shared DEFAULT_ACCOUNTRELATIONTYPE_COMPETITOR_CODE As String = "Konkurrent"
    Public Shared DEFAULT_ACCOUNTRELATIONTYPE_PERSONNEL_CODE As String = "Mitarbeiter"
    Public Shared DEFAULT_ACCOUNTRELATIONTYPE_HIERARCHY_CODE As String = "Hierarchie"
    Public Shared DEFAULT_ACCOUNTRELATIONTYPE_WHOLESALETRADER_CODE As String = "Grossist"

    Public Shared DEFAULT_ACCOUNTARTICLERELATION_DISCOUNTTYPE_CODE As String = "Mengenrabatt"

    Public Shared DEFAULT_BAUBLATT_MAINGROUPCODE_CRB As String = "CRB"
    Public Shared DEFAULT_BAUBLATT_MAINGROUPCODE_BUILDINGEXTENSION As String = "GA"

    Public Shared DEFAULT_ACCOUNT_MAINGROUPCODE_CD_PREFIX As String = "ad-cd"
    Public Shared DEFAULT_ACCOUNT_MAINGROUPCODE_KC As String = "ad-kc"

    Public Shared DEFAULT_CONTACT_MAINGROUPCODE_CD_PREFIX As String = "kp-cd"
    Public Shared DEFAULT_CONTACT_MAINGROUPCODE_DEPARTMENT As String = "Abteilung"
    Public Shared DEFAULT_CONTACT_MAINGROUPCODE_FUNCTION As String = "Funktion"

    Public Shared DEFAULT_BAUBLATT_TEAMNAME As String = "Baublatt"
    Public Shared DEFAULT_BAUBLATT_CODE_PREFIX As String = "BB_"
    Public Shared DEFAULT_BAUBLATT_BUILDER_NUMBER_POSTFIX As String = " / B"
    Public Shared DEFAULT_BAUBLATT_PLANER_NUMBER_POSTFIX As String = " / P"
    Public Shared DEFAULT_BAUBLATT_ENGINEER_NUMBER_POSTFIX As String = " / I"

    ''' <summary>
    ''' One string of entries, each introduced by "|" and holding two codes separated by ";", e.g.
    ''' "|UK;GB" pairs UK with GB. The first code of "|C H;CH" contains a space, so the list cannot
    ''' be split on spaces.
    ''' </summary>
    Public Shared DEFAULT_VALIDATION_COUNTRY_CODES As String = "|B;BE" & _
                                                                "|BRD;DE" & _
                                                                "|D;DE" & _
                                                                "|C H;CH" & _
                                                                "|F;FR" & _
                                                                "|UK;GB" & _
                                                                "|I;IT" & _
                                                                "|P;PL"

    Public Const DEFAULT_INCOMINGAPPOINTMENT_ICON_GUID As String = ""
    Public Const DEFAULT_OUTGOINGPHONE_ICON_GUID As String = "d45912fe-a592-4614-8d9a-287ec4bb4f9a"
    Public Const DEFAULT_INCOMINGPHONE_ICON_GUID As String = "870d4e5b-22a4-4468-882b-060e7bf7d28a"
    Public Const DEFAULT_INCOMINGEMAIL_ICON_GUID As String = "e47fd727-44db-4a67-8178-af44fc32c7f3"
    Public Const DEFAULT_SENDEDEMAIL_ICON_GUID As String = ""

    ''' <summary>
    ''' Numbered from 1, so the default value 0 of an unassigned BaublattAccountType matches no
    ''' named member.
    ''' </summary>
    Public Enum BaublattAccountType
        Builder = 1 '= "Bauherrschaft"
        Planer = 2 '"Planer / Bauleitung"
        Engineer = 3 '"Unternehmer"
    End Enum

#End Region

    Public Shared Function ValidateLanguageCode(ByVal LanguageCode As String) As String
        Select Case LanguageCode
            Case "0"
                Return ""
            Case "1"
                Return "D"
            Case "2"
                Return "E"
            Case "3"
                Return "F"
            Case "4"
                Return "I"
            Case "5"
                Return "S"
            Case Else
                Return LanguageCode
        End Select
    End Function

    ''' <summary>
    ''' Normalizes the input first, so "1" and "D" both give "02", and "5" and "S" both give "04".
    ''' "N" is matched only when passed in as a letter, since ValidateLanguageCode never produces
    ''' it.
    ''' </summary>
    Public Shared Function GetSystemLanguageCode(ByVal LanguageCode As String) As String
        LanguageCode = ValidateLanguageCode(LanguageCode)
        Select Case LanguageCode
            Case "D"
                Return "02"
            Case "E"
                Return "01"
            Case "F"
                Return "03"
            Case "I"
                Return "05"
            Case "S"
                Return "04"
            Case "N"
                Return "06"
            Case Else
                ' Unknown codes, including "0", which normalizes to "", fall back to
                ' DEFAULT_LANGUAGE_CODE. This check returns "02" instead of recursing when the
                ' default is empty or equals the code being resolved. With default "D", input "7"
                ' recurses once and yields "02". With default "X", input "7" recurses with "X",
                ' which then equals the default and also returns "02".
                If DEFAULT_LANGUAGE_CODE = "" OrElse _
                        DEFAULT_LANGUAGE_CODE = LanguageCode Then
                    Return "02"
                End If
                Return GetSystemLanguageCode(DEFAULT_LANGUAGE_CODE)
        End Select
    End Function
End Class
End Namespace
