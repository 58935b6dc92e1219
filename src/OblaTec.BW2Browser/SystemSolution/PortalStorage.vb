' Presents four stored storage settings (server, database, user and password) as editable
' properties, showing "Inherit from Application Server" wherever the stored value is blank.
' OnCreate copies the PortalStorage_-prefixed values into unprefixed properties. OnPropertyChanged
' restores the placeholder when a field is cleared. OnBeforeSave writes the unprefixed values back
' and turns the placeholder into an empty string. The placeholder is never stored: a blank stored
' value and the placeholder on screen stand for the same setting.
Imports System.Globalization
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.JobEngine
Namespace SystemSolution
    Public Class PortalStorage
        Inherits BusinessItem

        ''' <summary>
        ''' The prefixed properties are only read here; the unprefixed ones added first are the ones
        ''' the form edits.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            Me.Properties.Add("ServerName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal)
            Me.Properties.Add("DatabaseName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal)
            Me.Properties.Add("UserName", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal)
            Me.Properties.Add("UserPassword", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal)

            ' Values are trimmed, so a stored value of only spaces counts as blank and shows the
            ' placeholder.
            Dim serverName = CStr(Me.Properties("PortalStorage_ServerName").Value).Trim()
            Dim dbName = CStr(Me.Properties("PortalStorage_DatabaseName").Value).Trim()
            Dim userName = CStr(Me.Properties("PortalStorage_UserName").Value).Trim()
            Dim userPassword = CStr(Me.Properties("PortalStorage_UserPassword").Value).Trim()

            If serverName = "" Then
                serverName = "Inherit from Application Server"
            End If

            If dbName = "" Then
                dbName = "Inherit from Application Server"
            End If

            If userName = "" Then
                userName = "Inherit from Application Server"
            End If

            If userPassword = "" Then
                userPassword = "Inherit from Application Server"
            End If

            ' From here on, each unprefixed property holds either the trimmed stored text or the
            ' placeholder, never an empty string.
            Me.Properties("ServerName").Value = serverName
            Me.Properties("DatabaseName").Value = dbName
            Me.Properties("UserName").Value = userName
            Me.Properties("UserPassword").Value = userPassword
        End Sub

        ''' <summary>
        ''' Reverses OnCreate: each unprefixed value is trimmed, replaced by an empty string if it
        ''' equals the placeholder ignoring case, and copied to its prefixed property. This handler
        ''' never sets cancel, so it never stops a save.
        ''' </summary>
        Protected Overrides Sub OnBeforeSave(ByRef cancel As Boolean)
            Dim serverName = CStr(Me.Properties("ServerName").Value).Trim()
            Dim dbName = CStr(Me.Properties("DatabaseName").Value).Trim()
            Dim userName = CStr(Me.Properties("UserName").Value).Trim()
            Dim userPassword = CStr(Me.Properties("UserPassword").Value).Trim()

            ' The comparison lowercases with the invariant culture, so "INHERIT FROM APPLICATION
            ' SERVER" typed by hand is also stored as empty. The placeholder text itself cannot be
            ' stored as a value.
            If serverName.ToLower(CultureInfo.InvariantCulture) = "inherit from application server" Then
                serverName = ""
            End If

            If dbName.ToLower(CultureInfo.InvariantCulture) = "inherit from application server" Then
                dbName = ""
            End If

            If userName.ToLower(CultureInfo.InvariantCulture) = "inherit from application server" Then
                userName = ""
            End If

            If userPassword.ToLower(CultureInfo.InvariantCulture) = "inherit from application server" Then
                userPassword = ""
            End If

            ' Values other than the placeholder are stored trimmed; for example, " sql01 " is
            ' saved as "sql01".
            Me.Properties("PortalStorage_ServerName").Value = serverName
            Me.Properties("PortalStorage_DatabaseName").Value = dbName
            Me.Properties("PortalStorage_UserName").Value = userName
            Me.Properties("PortalStorage_UserPassword").Value = userPassword
        End Sub

        ''' <summary>
        ''' Runs for every property change but acts only on the four settings. Clearing one, or
        ''' entering only spaces, puts the placeholder back so the field never shows blank.
        ''' Non-blank input is not trimmed here; trimming happens on save.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            Select Case sender.Name
                Case "ServerName"
                    If CStr(sender.Value).Trim() = "" Then
                        sender.Value = "Inherit from Application Server"
                    End If
                Case "DatabaseName"
                    If CStr(sender.Value).Trim() = "" Then
                        sender.Value = "Inherit from Application Server"
                    End If
                Case "UserName"
                    If CStr(sender.Value).Trim() = "" Then
                        sender.Value = "Inherit from Application Server"
                    End If
                Case "UserPassword"
                    If CStr(sender.Value).Trim() = "" Then
                        sender.Value = "Inherit from Application Server"
                    End If
            End Select
        End Sub
    End Class
End Namespace
