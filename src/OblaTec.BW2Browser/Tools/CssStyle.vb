' Parses a CSS-like stylesheet into a dictionary of Style objects keyed by selector text, and
' writes it back out as CSS. The constructor passes the text, or the registry-backed default when
' the text is empty, to ImportStyle. ImportStyle clears the dictionary, matches each "selector {
' ... }" block and turns the declarations it recognises into font, colour and alignment settings
' on a new Style. The lookup helpers search the values either by Style value equality (the
' overloaded = operator) or by the tag and class parts each Style takes from its selector.
' ToHtmlStyle serialises every entry in a form ImportStyle can read again.
Imports System.Text.RegularExpressions
Imports System.Linq
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Collections.Generic
Imports System.IO.Compression



Namespace Tools


    Public Class CssStyle
        Inherits Dictionary(Of String, Style)


#Region "Constructors"

        Public Sub New(ByVal css As String)

            ' Nothing also compares equal to "" in Visual Basic, so both a missing and an empty
            ' stylesheet fall back to GetDefaultStyle.
            If css = "" Then css = GetDefaultStyle()

            ImportStyle(css)

        End Sub

#End Region

#Region "Private Method"

        Private Sub ImportStyle(ByVal css As String)

            ' Clearing first means each import replaces the whole set, and nothing from an earlier
            ' stylesheet survives.
            Me.Clear()

            Dim App_Current As Application = Application.CurrentInstance

            ' A selector is zero or more word chunks, each optionally led by a dot, so "p",
            ' "p.note" and ".note" all match. A block body runs to the first closing brace, so a
            ' body cannot itself contain one.
            Dim AllStyles As MatchCollection = Regex.Matches(css, "(?<name>(?:\.?[a-zA-Z0-9]+)*)[\s\n\r]*{(?<styles>[^}]*)}")

            For Each objStyle As Match In AllStyles

                ' Each declaration must end in at least one semicolon, so a final declaration
                ' without one does not match and is ignored. The value is plain words (letters,
                ' digits and dots, separated by spaces), rgb(r,g,b) with no spaces, or #RRGGBB
                ' with uppercase hex digits only; anything else, such as #abcdef, drops the whole
                ' declaration.
                Dim mcAttributes As MatchCollection = Regex.Matches(objStyle.Groups("styles").Value, "[\s\n\r]*(?<key>[a-zA-Z0-9\-]+)\s*:\s*(?:(?<value>[a-zA-Z0-9.]+(?: +[a-zA-Z0-9.]+)*)|(?<rgb>rgb\((?<red>[0-9]+),(?<green>[0-9]+),(?<blue>[0-9]+)\))|(?<hex>\#(?<red>[0-9A-F]{2})(?<green>[0-9A-F]{2})(?<blue>[0-9A-F]{2})))\s*;+[\s\n\r]*")
                Dim SName As String = objStyle.Groups("name").Value
                ' Every rule starts from the application's current font name and size with a
                ' regular style, so no settings carry over from one rule to the next.
                Dim FontName As String = App_Current.CurrentStyle.FontName
                Dim FontSize As Single = App_Current.CurrentStyle.FontSize
                Dim FontStyle As FontStyle = FontStyle.Regular
                Dim NewStyle As New Style(SName)

                For Each objAttribute As Match In mcAttributes
                    Select Case objAttribute.Groups("key").Value
                        Case "font-family"
                            FontName = objAttribute.Groups("value").Value
                        Case "font-size"
                            ' Characters other than digits and the decimal point are stripped, so "12px" becomes 12.
                            Dim parsedSize As Single
                            ' When nothing numeric is left, TryParse fails and the size stays at
                            ' the application default.
                            If Single.TryParse(Regex.Replace(objAttribute.Groups("value").Value, "[^\d.]+", ""), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, parsedSize) Then FontSize = parsedSize
                        Case "color"
                            If objAttribute.Groups("rgb").Value <> String.Empty Then
                                ' The captured strings convert implicitly to Integer, and a
                                ' component above 255 makes FromArgb throw, which ends the whole
                                ' import.
                                NewStyle.Color = Drawing.Color.FromArgb(
                                    objAttribute.Groups("red").Value,
                                    objAttribute.Groups("green").Value,
                                    objAttribute.Groups("blue").Value)
                            ElseIf objAttribute.Groups("hex").Value <> String.Empty Then
                                NewStyle.Color = ColorTranslator.FromHtml(objAttribute.Groups("hex").Value)
                            Else
                                If objAttribute.Groups("value").Value = String.Empty Then
                                    ' Continue For moves on to the next declaration of the same
                                    ' rule and leaves Color at its default.
                                    Continue For
                                Else
                                    NewStyle.Color = Color.FromName(objAttribute.Groups("value").Value)
                                End If
                            End If
                        Case "font-weight"
                            ' Bold, underline and italic are combined with Or, so one rule can set
                            ' several of them. Any other value leaves the flags as they are rather
                            ' than clearing them.
                            If objAttribute.Groups("value").Value = "bold" Then _
                                FontStyle = FontStyle Or System.Drawing.FontStyle.Bold
                        Case "text-decoration"
                            If objAttribute.Groups("value").Value = "underline" Then _
                                FontStyle = FontStyle Or System.Drawing.FontStyle.Underline
                        Case "font-style"
                            If objAttribute.Groups("value").Value = "italic" Then _
                                FontStyle = FontStyle Or System.Drawing.FontStyle.Italic
                        Case "text-align"
                            ' Keywords are compared lower-cased, and any unrecognised keyword sets
                            ' Left.
                            Select Case objAttribute.Groups("value").Value.ToLower(System.Globalization.CultureInfo.InvariantCulture)
                                Case "right" : NewStyle.TextAlign = HorizontalAlignment.Right
                                Case "center" : NewStyle.TextAlign = HorizontalAlignment.Center
                                Case "justify" : NewStyle.TextAlign = HorizontalAlignment.Center
                                Case Else : NewStyle.TextAlign = HorizontalAlignment.Left
                            End Select
                        Case "list-style-position"
                            NewStyle.BulletIndent = objAttribute.Groups("value").Value
                        Case "text-indent"
                            ' Removes the fractional part and every non-digit, so "1.5em" becomes
                            ' "1" and "-10px" becomes "10". The result converts implicitly to the
                            ' Integer field; an empty result, as from "auto", fails that
                            ' conversion.
                            NewStyle.TextIndent = Regex.Replace(objAttribute.Groups("value").Value, "\.\d*|[^\d]+", "")

                    End Select
                Next

                ' The font is built once per rule, after all of its declarations, so their order
                ' within the block does not change the font.
                NewStyle.SetFont(FontName, FontSize, FontStyle)

                ' Assigning through the indexer overwrites, so a selector repeated later in the
                ' stylesheet replaces the earlier rule.
                Me(SName) = NewStyle

            Next

        End Sub

#End Region

#Region "Public Method"

        ''' <summary>
        ''' Returns the first key whose style looks the same under the overloaded = operator (font,
        ''' colour and alignment), not necessarily the same instance. Returns an empty string when
        ''' nothing matches.
        ''' </summary>
        Public Function GetKey(ByVal style As Style) As String

            For Each key As String In MyBase.Keys
                If Me(key) = style Then
                    Return key
                End If
            Next

            Return ""

        End Function

        ''' <summary>
        ''' Returns the stored instance that equals the given style by value, so a caller can
        ''' exchange a separate copy for the dictionary's own object. Returns Nothing when there is
        ''' no match.
        ''' </summary>
        Public Function GetStyle(ByVal style As Style) As Style

            For Each key As String In MyBase.Keys
                If Me(key) = style Then
                    Return Me(key)
                End If
            Next

            Return Nothing

        End Function

        ''' <summary>
        ''' Works like GetStyle(Style) but also requires an exact, case-sensitive tag name match, so
        ''' equal-looking styles under different tags are told apart.
        ''' </summary>
        Public Function GetStyle(ByVal style As Style, ByVal tagName As String) As Style

            For Each key As String In MyBase.Keys
                If Me(key) = style Then
                    If Me(key).TagName = tagName Then
                        Return Me(key)
                    End If
                End If
            Next

            Return Nothing

        End Function

        ''' <summary>
        ''' Both parts taken from the selector must match exactly and case-sensitively; pass "" as
        ''' className for a plain tag rule such as "p".
        ''' </summary>
        Public Function GetStyle(ByVal tagName As String, ByVal className As String) As Style

            For Each key As String In MyBase.Keys
                If Me(key).ClassName = className Then
                    If Me(key).TagName = tagName Then
                        Return Me(key)
                    End If
                End If
            Next

            Return Nothing

        End Function

        Public Shared Function GetDefaultStyle() As String

            Try
                ' An empty registry value, or any exception while reading it, falls through to the
                ' built-in fallback; an exception is logged first.
                Dim cssFromRegistry As String = Portal.CurrentInstance.RegistryEntry("76f551b9-08a1-4ff2-abf2-38a861b6b6a3")
                If cssFromRegistry <> "" Then Return cssFromRegistry
            Catch objException As Exception
                Portal.CurrentInstance.Trace.Log(objException, Portal.CurrentInstance)
            End Try

            ' margin is not one of the handled properties, so this yields a single "p" style that
            ' carries only the application's current font.
            Return "p{ margin: 0px;}"

        End Function

        Public Function GetParagraphStyles() As Style()

            Dim output As New List(Of Style)

            For Each key As String In MyBase.Keys
                ' Tag names are compared lower-cased here, unlike the exact match in
                ' GetStyle(tagName, className).
                If Me(key).TagName.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "p" Then output.Add(Me(key))
            Next

            Return output.ToArray

        End Function

        Public Function GetBulletStyles() As Style()

            Dim ouput As New List(Of Style)

            For Each key As String In MyBase.Keys
                If Me(key).TagName.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "li" Then ouput.Add(Me(key))
            Next

            Return ouput.ToArray

        End Function

        Public Function GetInlineStyles() As Style()

            Dim ouput As New List(Of Style)

            For Each key As String In MyBase.Keys
                ' Class-only selectors such as ".note" have an empty tag name and are collected
                ' here as inline styles.
                If Me(key).TagName.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "" Then ouput.Add(Me(key))
            Next

            Return ouput.ToArray

        End Function

        ''' <summary>
        ''' Writes each entry on its own line in a form ImportStyle parses back. Named colours are
        ''' written by name and others as rgb(), sizes in px with invariant-culture digits (8.25
        ''' gives "8.25px", read back as 8.25), and alignment as the enum name such as "Left", which
        ''' the lower-casing parser accepts. Unset flags are written as "none", which the parser
        ''' ignores.
        ''' </summary>
        Public Function ToHtmlStyle() As String

            Dim html As String = ""

            For Each key As String In MyBase.Keys
                Dim style As Style = Me(key)

                Dim newStyle As String = ""

                newStyle &= style.Name & "{"
                newStyle &= " font-family: " & style.Font.Name & ";"
                newStyle &= " font-size: " & style.Font.Size.ToString(System.Globalization.CultureInfo.InvariantCulture) & "px;"
                If style.Color.IsNamedColor Then
                    newStyle &= " color: " & style.Color.Name & ";"
                Else
                    newStyle &= " color: rgb(" & style.Color.R & "," & style.Color.G & "," & style.Color.B & ");"
                End If
                newStyle &= " font-weight: " & IIf(style.Font.Bold, "bold", "none") & ";"
                newStyle &= " font-style: " & IIf(style.Font.Italic, "italic", "none") & ";"
                newStyle &= " text-decoration: " & IIf(style.Font.Underline, "underline", "none") & ";"
                newStyle &= " text-align: " & style.TextAlign.ToString & ";"
                newStyle &= "}"

                html &= newStyle & vbNewLine
            Next

            Return html

        End Function

#End Region

    End Class

End Namespace
