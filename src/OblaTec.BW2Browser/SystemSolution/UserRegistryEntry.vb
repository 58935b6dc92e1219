' Edits a single user registry entry. Its value is stored as a string in UserRegistryEntry_Value
' but edited through a typed Runtime_ property picked by the linked registry entry's content type.
' OnCreate adds the runtime properties and caches the content type and business object GUID.
' OnLayout calls UpdateContentType, which shows the matching CT_ control and loads the stored
' string into the typed property. OnPropertyChanged writes edits back as a string, and before
' saving the PropertyNeedsData event asks listeners for Runtime_HTML data.
Imports System.Drawing
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Session
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools.DateFunctions
Imports OblaTec.BW2Browser.Tools.AutoItems
Imports Nortavex
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Import
Namespace SystemSolution

Public Class UserRegistryEntry
    Inherits BusinessItem
    Implements IRichContentItem

    ''' <summary>
    ''' Filled once in OnCreate; an empty ContentType is handled as "Text" wherever it is used.
    ''' </summary>
    Private ContentType As String = ""
    Private BOGUID As String = ""
    Private RegistryEntryID As Long = 0

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Properties.Add("Runtime_Caption", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("Runtime_Boolean", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
        Properties.Add("Runtime_Integer", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
        Properties.Add("Runtime_Decimal", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
        Properties.Add("Runtime_Date", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True)
        Properties.Add("Runtime_Color", BusinessProperty.BusinessPropertyDataTypeEnum.tColor, True)
        Properties.Add("Runtime_GUID", BusinessProperty.BusinessPropertyDataTypeEnum.tGUID, True)
        Properties.Add("Runtime_Text", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("Runtime_HTML", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

        RegistryEntryID = CLng(Properties("UserRegistryEntry_RegistryEntry_ID").Value)
        ' With no linked registry entry, ContentType and BOGUID stay empty, so the entry behaves
        ' as plain text.
        If RegistryEntryID <> 0 Then
            ContentType = Me.Portal.Cache.GetItemTextFormatted(RegistryEntryID, "[{RegistryEntry_ContentType}]")
            BOGUID = Me.Portal.Cache.GetItemTextFormatted(RegistryEntryID, "[{Translation_BusinessObject_Guid}]")
        End If

    End Sub
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        Host.CaptionKey = Me.Portal.Cache.GetItemTextMedium(RegistryEntryID)
        ' An entry with no user becomes read-only unless the current user has the given role.
        If Me.Properties("UserRegistryEntry_User_ID").IsEmpty Then
            If Not Me.Portal.User.IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a") Then
                Me.ReadOnly = True
            End If
        End If
        UpdateContentType()
    End Sub
    Private Sub UpdateContentType()
        Dim ct As String = ContentType
        
        ' For GUID entries, browsing is limited to BOGUID's business object and the control shows
        ' that object's caption; any lookup failure is swallowed and the caption stays unchanged.
        If ct = "GUID" Then
            Properties("Runtime_GUID").BrowseGUID = BOGUID
            If BOGUID <> "" Then
                Try
                    Dim BOI As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(BOGUID)
                    CType(Host("CT_GUID"), InputControl).CurrentCaption = BOI.CurrentCaption
                Catch
                End Try
            End If
        End If

        If Me.ID <> 0 Then
            If ct = "" Then ct = "Text"
            For Each c As Forms.Control In Host.GetControls
                If c.Name.StartsWith("CT_") Then
                    ' All CT_ controls share one position and only one is visible. For example, ct
                    ' "Color" shows only CT_Color.
                    c.Position = New Point(10, 43)
                    c.Visible = (c.Name = "CT_" & ct)
                End If
            Next
            Host.RefreshChildren()
            
            ' Loads the stored string into the typed property for the current content type.
            Properties("Runtime_" & ct).Value = Properties("UserRegistryEntry_Value").Value

        End If
    End Sub

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        ' Raised before the base save so listeners can supply Runtime_HTML while the save still
        ' follows.
        OnPropertyNeedsData("Runtime_HTML")
        MyBase.OnBeforeSave(Cancel)
    End Sub

    Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
        ' Changes to the stored value are ignored, so the write to it below does not start another
        ' conversion.
        If sender.Name = "UserRegistryEntry_Value" Then
            'do nothing
        Else
            Dim ct As String = ContentType
            If ct = "" Then ct = "Text"
            If sender.Name = "Runtime_" & ct Then
                Dim xVal As String = ""
                ' Colors are stored in HTML notation; for example Color.FromArgb(0, 128, 255)
                ' becomes "#0080FF".
                If ct = "Color" Then
                    Dim h As Color = DirectCast(sender.Value, Color)
                    xVal = System.Drawing.ColorTranslator.ToHtml(h)
                ElseIf ct = "Boolean" Then
                    'sql value booleans are always numeric
                    xVal = sender.GetValueSQL(True, DateFormat.GeneralDate)

                Else
                    xVal = CStr(sender.Value)
                End If
                Properties("UserRegistryEntry_Value").Value = xVal
            End If
        End If
    End Sub
#Region "IRichContentItem"


    Protected Overloads Sub OnPropertyNeedsData(propertyName As String)                    'Called before save, Triggers the PropertyNeedsData - event
        RaiseEvent PropertyNeedsData(Me, New RichContentEventArgs(propertyName))
    End Sub

    Public Function GetEmbeddedImages(propertyName As String) As Dictionary(Of String, Byte()) Implements IRichContentItem.GetEmbeddedImages
        Return Nothing
    End Function

    Public Event PropertyNeedsData(sender As Object, e As RichContentEventArgs) Implements IRichContentItem.PropertyNeedsData

  
    Public Sub SetEmbeddedImages(propertyName As String, images As Dictionary(Of String, Byte())) Implements IRichContentItem.SetEmbeddedImages
        Throw New NotImplementedException("User settings object does not support external images")
    End Sub

    ''' <summary>
    ''' Always True: images stay inline in the content, matching SetEmbeddedImages, which rejects
    ''' external images.
    ''' </summary>
    Public Function RequiresInlineImages(propertyName As String) As Boolean Implements IRichContentItem.RequiresInlineImages
        Return True
    End Function


    Public Function InlineCssStyles(propertyName As String) As Boolean Implements IRichContentItem.InlineCssStyles
        Return False
    End Function

#End Region
End Class
End Namespace
