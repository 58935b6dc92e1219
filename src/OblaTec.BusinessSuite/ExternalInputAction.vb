' An action that can be triggered from outside through a link. It produces link HTML and template
' URLs with placeholders, builds per-instance URL parameters, and runs a command whose type is
' configured on a dimension item. CreateCommand reads the type name and an optional parameter from
' that dimension and instantiates the type by reflection. Both GetInstanceUrlParameters and
' ExecuteAction go through CreateCommand. ConvertToTemplateString writes the
' "[{ExternalInputActionParams(id)}]" marker and FindInTemplate reads it back.
Imports System.Globalization
Imports System.Text
Imports System.Web
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.BW2Client.Extensions

Public Class ExternalInputAction
    Inherits BusinessSuiteBase
    Private Const TemplateParameterPrefix As String = "ExternalInputActionParams"
    Public Const TemplateExternalInputActionUrlPlaceholder As String = "PortalExternalUrl"

    Public Const UrlParameterInputActionInstanceGuid As String = "inputactioninstance"
    Public Const UrlParameterInputActionGuid As String = "inputaction"
    Public Const UrlParameterInputActionState As String = "inputactionstate"
    Public Const UrlParameterRedirect As String = "redirect"
    Public Const UrlParameterActivation As String = "activation"

    ''' <summary>
    ''' Activation time is the current local time plus this many seconds, stored as ticks.
    ''' </summary>
    Public Const ActivationInSeconds As Integer = 60

    Protected Overrides Sub OnPropertyValidate(sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
        MyBase.OnPropertyValidate(sender, NewValue, cancel)

        If String.CompareOrdinal(sender.Name, "ExternalInputAction_RedirectUrl") = 0 Then
            If NewValue IsNot Nothing Then
                Dim value As String = CType(NewValue, String)
                If Not String.IsNullOrEmpty(value) AndAlso Not value.StartsWith("http://", StringComparison.InvariantCultureIgnoreCase) AndAlso Not value.StartsWith("https://", StringComparison.InvariantCultureIgnoreCase) Then
                    If value.Contains("://") Then
                        cancel = True
                        Return
                    End If
                    NewValue = "http://" & value
                End If
            End If
        End If
    End Sub

    Private Function CreateCommand() As IExternalInputActionCommand
        ' A type dimension ID of zero means no command is configured, so Nothing is returned.
        Dim dimId As Int64 = CType(Properties.Item("ExternalInputAction_Type_Dimension_ID").Value, Int64)
        If dimId <> 0 Then
            Dim typeName = Portal.Cache.GetItemText(dimId, "[{Dimension_CustomVarchar01}]")
            If Not String.IsNullOrEmpty(typeName) Then
                ' With throwOnError False, an unknown type name gives Nothing instead of an
                ' exception.
                Dim typeInfo = Type.GetType(typeName, False)
                If Not typeInfo Is Nothing Then
                    Dim parameter As String = Portal.Cache.GetItemText(dimId, "[{Dimension_CustomVarchar02}]")
                    ' Which constructor is used depends on the parameter: (Portal, parameter) when
                    ' it is non-empty, otherwise (Portal).
                    If Not String.IsNullOrEmpty(parameter) Then
                        Return CType(Activator.CreateInstance(typeInfo, Portal, parameter), IExternalInputActionCommand)
                    End If
                    Return CType(Activator.CreateInstance(typeInfo, Portal), IExternalInputActionCommand)
                End If
            End If
        End If
        Return Nothing
    End Function

    Public Function GetHtml(languageNumber As Integer) As String
        ' Zero stands for the current user's language.
        If languageNumber = 0 Then
            languageNumber = Portal.User.CurrentLanguageNumber
        End If

        ' The caption field is picked by a two-digit language suffix, e.g. language 3 reads
        ' "Caption_Caption03".
        Dim text As String = CStr(Properties.Item("Caption_Caption" & languageNumber.ToString("00")).Value)
        Dim html As String = "<a href=""" & Me.GetTemplateUrl() & """>"
        If Not String.IsNullOrEmpty(text) Then
            html &= text
        End If
        html &= "</a>"

        Return html
    End Function

    Public Sub ExecuteAction(urlState As String)

        Dim command = Me.CreateCommand()
        If Not command Is Nothing Then
            command.Initialize(urlState)
            command.ExecuteAction(Me.ID)
        End If

    End Sub

    Public Function GetInstanceUrlParameters(biActivity As BusinessItem, Optional firstPlaceReplacements As IDictionary = Nothing) As String

        Const template As String = "{0}={1}&{2}={3}"
        Dim activationTime As Long = Date.Now.AddSeconds(ActivationInSeconds).Ticks
        ' A new GUID on each call makes every instance URL distinct.
        Dim urlParameters = String.Format(template, UrlParameterInputActionInstanceGuid, HttpUtility.UrlEncode(System.Guid.NewGuid.ToString()), UrlParameterActivation, activationTime)

        Dim urlState As String = Nothing
        Dim redirectUrl As String = Me.Properties.Item("ExternalInputAction_RedirectUrl").ValueAsString
        Dim command = Me.CreateCommand()
        If Not command Is Nothing Then
            command.Initialize(biActivity, firstPlaceReplacements)
            urlState = command.GetUrlState()
            redirectUrl = command.GetRedirectUrl(redirectUrl)
        End If
        ' The command may replace the configured redirect; placeholders are then resolved against
        ' the activity when one is given, otherwise against the portal.
        If Not String.IsNullOrEmpty(redirectUrl) Then
            If Not biActivity Is Nothing Then
                redirectUrl = biActivity.ReplaceSQL(redirectUrl, False, firstPlaceReplacements, False)
            Else
                redirectUrl = Portal.ReplaceSQL(redirectUrl, False, firstPlaceReplacements)
            End If
            ' UrlTokenEncode produces URL-safe text from the bytes, so the redirect needs no
            ' further escaping.
            urlParameters &= "&" & UrlParameterRedirect & "=" & HttpServerUtility.UrlTokenEncode(System.Text.Encoding.ASCII.GetBytes(redirectUrl))
        End If
        If Not String.IsNullOrEmpty(urlState) Then
            ' The state is appended exactly as the command returned it.
            urlParameters &= "&" & UrlParameterInputActionState & "=" & urlState
        End If
        Return urlParameters

    End Function

    Public Function GetTemplateUrl() As String

        Dim urlParameters As String = "action=externalinput&" & UrlParameterInputActionGuid & "=" & MyBase.GUID.ToString.ToLower(CultureInfo.InvariantCulture)

        ' The leading placeholder is resolved to the portal's external URL later; the trailing
        ' marker lets FindInTemplate find this action's ID in stored templates.
        Return "[{" & TemplateExternalInputActionUrlPlaceholder & "}]" & "io.bw2?" & urlParameters & "&" & ConvertToTemplateString(Me.ID)

    End Function

    ''' <summary>
    ''' Returns Nothing when no marker is present; otherwise a list, possibly empty. E.g.
    ''' "a[{ExternalInputActionParams(42)}]b[{ExternalInputActionParams(7)}]" gives {42, 7}, and
    ''' non-numeric IDs are skipped.
    ''' </summary>
    Public Shared Function FindInTemplate(s As String) As System.Collections.Generic.List(Of Int64)

        Dim result As System.Collections.Generic.List(Of Int64) = Nothing

        If Not String.IsNullOrEmpty(s) Then

            Dim startIndex As Integer = s.IndexOf("[{" & TemplateParameterPrefix & "(")
            If startIndex >= 0 Then
                result = New List(Of Int64)
                Do
                    startIndex += ("[{" & TemplateParameterPrefix & "(").Length
                    Dim endIndex As Integer = s.IndexOf(")"c, startIndex)
                    ' Excludes "()" and a missing closing parenthesis (IndexOf returns -1).
                    If endIndex > startIndex Then
                        Dim idText As String = s.Substring(startIndex, endIndex - startIndex)
                        Dim id As Int64 = 0
                        If Int64.TryParse(idText, id) Then
                            result.Add(id)
                        End If
                    End If
                    ' The search continues after the current prefix, so each marker is read only
                    ' once.
                    startIndex = s.IndexOf("[{" & TemplateParameterPrefix & "(", startIndex)
                Loop While startIndex >= 0
            End If

        End If

        Return result

    End Function

    Public Shared Function ConvertToTemplateString(inputActionId As Int64) As String

        Return "[{" & TemplateParameterPrefix & "(" & inputActionId & ")}]"

    End Function

End Class
