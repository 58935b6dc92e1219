' Reads a tooltip layout from XML into panel objects: captions, thumbnail images, text, property
' lists, SQL property maps and data tables. TooltipXML.Deserialize walks the reader and picks each
' panel's own Deserialize by element name. Each panel first gathers its element's attributes into
' a dictionary with lowercased keys, then reads either its text content or its child elements up
' to its own end tag. Because the nested readers consume their children, the outer loop sees only
' top-level panels, kept in document order. The XmlSerializer attributes describe the same shape
' for use with the serializer.
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.Padding

Namespace Infos.Tooltip

    ''' <summary>
    ''' Lowercases keys with the invariant culture on add, lookup and assignment, so "PaddingTop"
    ''' and "paddingtop" are the same key, and adding both throws as a duplicate. The members are
    ''' Overloads, not overrides, so code that calls through a base Dictionary reference skips the
    ''' lowercasing.
    ''' </summary>
    Public Class AttributesDictionary
        Inherits Dictionary(Of String, String)

        Public Overloads Sub Add(key As String, value As String)
            MyBase.Add(key.ToLower(Globalization.CultureInfo.InvariantCulture), value)
        End Sub
        Public Overloads Function ContainsKey(key As String) As Boolean
            Return MyBase.ContainsKey(key.ToLower(Globalization.CultureInfo.InvariantCulture))
        End Function
        Default Public Overloads Property Item(key As String) As String
            Get
                Return MyBase.Item(key.ToLower(Globalization.CultureInfo.InvariantCulture))
            End Get
            Set(value As String)
                MyBase.Item(key.ToLower(Globalization.CultureInfo.InvariantCulture)) = value
            End Set
        End Property
    End Class

    <Serializable>
    Public Class BaseAttributes
        <Xml.Serialization.XmlAttribute()>
        Public PaddingTop As Integer
        <Xml.Serialization.XmlAttribute()>
        Public PaddingBottom As Integer
        <Xml.Serialization.XmlAttribute()>
        Public PaddingLeft As Integer
        <Xml.Serialization.XmlAttribute()>
        Public PaddingRight As Integer

        ''' <summary>
        ''' Maps the four fields onto the Padding constructor's left, top, right, bottom order;
        ''' unset sides are 0.
        ''' </summary>
        Public ReadOnly Property Padding As Windows.Forms.Padding
            Get
                Return New Windows.Forms.Padding(PaddingLeft, PaddingTop, PaddingRight, PaddingBottom)
            End Get
        End Property

        ''' <summary>
        ''' Attribute values are strings converted implicitly to Integer, so a non-numeric padding
        ''' value throws; an absent attribute leaves its field unchanged.
        ''' </summary>
        Friend Shared Sub Deserialize(ob As BaseAttributes, attributes As AttributesDictionary)
            If attributes.ContainsKey("PaddingTop") Then ob.PaddingTop = attributes("PaddingTop")
            If attributes.ContainsKey("PaddingBottom") Then ob.PaddingBottom = attributes("PaddingBottom")
            If attributes.ContainsKey("PaddingLeft") Then ob.PaddingLeft = attributes("PaddingLeft")
            If attributes.ContainsKey("PaddingRight") Then ob.PaddingRight = attributes("PaddingRight")
        End Sub

        ''' <summary>
        ''' Must be called while the reader is on the element, because it moves onto the attributes;
        ''' callers therefore take attributes before they read text or children.
        ''' </summary>
        Friend Shared Function GetAllAttributes(reader As Xml.XmlReader) As AttributesDictionary
            Dim result As New AttributesDictionary
            While reader.MoveToNextAttribute()
                result.Add(reader.Name, reader.Value)
            End While
            Return result
        End Function
    End Class

    <Serializable>
    Public Class Caption
        Inherits BaseAttributes

        <Xml.Serialization.XmlAttribute("Key")>
        Public CaptionKey As String

        <Xml.Serialization.XmlAttribute()>
        Public PictureKey As String

        <Xml.Serialization.XmlText()>
        Public PropertyFormat As String

        ''' <summary>
        ''' Filled by Deserialize with the placeholder names found in PropertyFormat, in order and
        ''' including repeats.
        ''' </summary>
        Public PropertyList As New List(Of String)

        ''' <summary>
        ''' Captures the word inside a [{Name}] placeholder.
        ''' </summary>
        Private Shared reProperty As New Regex("\[\{(\w+)\}\]", RegexOptions.Compiled)

        Friend Shared Function Deserialize(reader As Xml.XmlReader) As Caption
            Dim result As New Caption
            Dim att = GetAllAttributes(reader)
            BaseAttributes.Deserialize(result, att)

            If att.ContainsKey("Key") Then result.CaptionKey = att("Key")
            If att.ContainsKey("PictureKey") Then result.PictureKey = att("PictureKey")

            ' ReadString returns the element's text, which becomes the format string that the
            ' placeholders are taken from.
            result.PropertyFormat = reader.ReadString()

            ' Example: "Order [{Number}] for [{Customer}]" yields a PropertyList of Number,
            ' Customer.
            Dim matches = reProperty.Matches(result.PropertyFormat)
            For Each m As Match In matches
                result.PropertyList.Add(m.Groups(1).Value)
            Next
            Return result
        End Function

    End Class


    <Serializable>
    Public Class Image
        Inherits BaseAttributes

        <Xml.Serialization.XmlText()>
        Public PropertyName As String

        Friend Shared Function Deserialize(reader As Xml.XmlReader) As Image
            Dim result As New Image()
            Dim att = GetAllAttributes(reader)
            BaseAttributes.Deserialize(result, att)

            result.PropertyName = reader.ReadString()
            Return result
        End Function
    End Class

    <Serializable>
    Public Class TextBase
        Inherits BaseAttributes

        <Xml.Serialization.XmlAttribute()>
        Public LimitChars As Integer

        <Xml.Serialization.XmlAttribute()>
        Public LimitLines As Integer

        <Xml.Serialization.XmlAttribute()>
        Public RemoveEmptyLines As Boolean

        ''' <summary>
        ''' Shared by Text and Property so that padding and the text limits are read the same way;
        ''' RemoveEmptyLines relies on implicit conversion from strings such as "True" or "False".
        ''' </summary>
        Friend Shared Sub Deserialize(ob As TextBase, attributes As AttributesDictionary)
            BaseAttributes.Deserialize(ob, attributes)

            If attributes.ContainsKey("LimitChars") Then ob.LimitChars = attributes("LimitChars")
            If attributes.ContainsKey("LimitLines") Then ob.LimitLines = attributes("LimitLines")
            If attributes.ContainsKey("RemoveEmptyLines") Then ob.RemoveEmptyLines = attributes("RemoveEmptyLines")
        End Sub

    End Class

    <Serializable>
    Public Class Text
        Inherits TextBase

        <Xml.Serialization.XmlText()>
        Public PropertyName As String
        Friend Shared Function Deserialize(reader As Xml.XmlReader) As Text
            Dim result As New Text
            Dim att = GetAllAttributes(reader)
            TextBase.Deserialize(result, att)

            If att.ContainsKey("LimitChars") Then result.LimitChars = att("LimitChars")
            If att.ContainsKey("LimitLines") Then result.LimitLines = att("LimitLines")
            If att.ContainsKey("RemoveEmptyLines") Then result.RemoveEmptyLines = att("RemoveEmptyLines")

            result.PropertyName = reader.ReadString()
            Return result
        End Function
    End Class


    <Serializable>
    Public Class [Property]
        Inherits TextBase

        <Xml.Serialization.XmlText()>
        Public PropertyName As String

        <Xml.Serialization.XmlAttribute("CaptionKey")>
        Public CaptionKey As String

        <Xml.Serialization.XmlAttribute("LinkTo")>
        Public LinkedPropertyName As String

        <Xml.Serialization.XmlAttribute("Link")>
        Public Link As Boolean?
        <Xml.Serialization.XmlAttribute("Format")>
        Public Format As String
        <Xml.Serialization.XmlAttribute("Width")>
        Public Width As Integer

        <Xml.Serialization.XmlAttribute("Align")>
        Public Align As String

        <Xml.Serialization.XmlAttribute("HeaderCaption")>
        Public HeaderCaption As String

        <Xml.Serialization.XmlAttribute("FullTranslateBOID")>
        Public FullTranslateBOID As String

        ''' <summary>
        ''' Has no XmlAttribute mark, but Deserialize reads it from a Thumbnail attribute; Nothing
        ''' means the attribute was absent.
        ''' </summary>
        Public Thumbnail As Boolean?

        <xml.Serialization.XmlAttribute()>
        Public TranslationFormat As String = "medium"
        ReadOnly Property IsLink As Boolean
            Get
                ' LinkTo forces True, and an explicit Link otherwise decides over the suffix rule.
                ' Example: PropertyName "Customer_ID" with no Link attribute is a link, but with
                ' Link="false" it is not.
                Return LinkedPropertyName IsNot Nothing OrElse (Link.HasValue AndAlso Link.Value) OrElse (Link Is Nothing AndAlso PropertyName.EndsWith("_ID"))
            End Get
        End Property

        ''' <summary>
        ''' Reads the TextBase attributes first, then the Property-specific ones under their XML
        ''' names, such as LinkTo into LinkedPropertyName.
        ''' </summary>
        Friend Shared Function Deserialize(reader As Xml.XmlReader) As [Property]
            Dim result As New [Property]
            Dim att = GetAllAttributes(reader)
            TextBase.Deserialize(result, att)

            If att.ContainsKey("CaptionKey") Then result.CaptionKey = att("CaptionKey")
            If att.ContainsKey("LinkTo") Then result.LinkedPropertyName = att("LinkTo")
            ' Link becomes True or False from the attribute text; when absent it stays Nothing, so
            ' IsLink can apply the _ID rule.
            If att.ContainsKey("Link") Then result.Link = att("Link")
            If att.ContainsKey("Thumbnail") Then result.Thumbnail = att("Thumbnail")
            If att.ContainsKey("Format") Then result.Format = att("Format")
            If att.ContainsKey("TranslationFormat") Then result.TranslationFormat = att("TranslationFormat")
            If att.ContainsKey("FullTranslateBOID") Then result.FullTranslateBOID = att("FullTranslateBOID")
            If att.ContainsKey("Align") Then result.Align = att("Align")
            ' A Width that does not convert to Integer is ignored and stays 0; CaptionWidth in
            ' Properties is handled the same way.
            If att.ContainsKey("Width") Then
                Try
                    result.Width = att("Width")
                Catch
                End Try
            End If
            ' Read after all attributes, since ReadString moves the reader off the element.
            result.PropertyName = reader.ReadString()
            ' Without a HeaderCaption attribute, the header falls back to the property name.
            If att.ContainsKey("HeaderCaption") Then
                result.HeaderCaption = att("HeaderCaption")
            Else
                result.HeaderCaption = result.PropertyName
            End If
            Return result
        End Function
    End Class

    <Serializable>
    Public Class Properties
        Inherits BaseAttributes

        <Xml.Serialization.XmlElement("Property")>
        Public Items As [Property]()

        <Xml.Serialization.XmlAttribute("CaptionWidth")>
        Public CaptionWidth As Integer

        ''' <summary>
        ''' Collects each Property child in order until the closing Properties tag; other element
        ''' names are skipped.
        ''' </summary>
        Friend Shared Function Deserialize(reader As Xml.XmlReader) As Properties
            Dim result As New Properties
            Dim list As New List(Of [Property])

            Dim att = GetAllAttributes(reader)
            BaseAttributes.Deserialize(result, att)

            If att.ContainsKey("CaptionWidth") Then
                Try
                    result.CaptionWidth = att("CaptionWidth")
                Catch
                End Try
            End If

            Do While reader.Read()
                If reader.Name = "Property" Then
                    list.Add([Property].Deserialize(reader))
                ElseIf reader.Name = "Properties" Then
                    ' Only the end tag ends the loop, which leaves the reader on it for the
                    ' caller's next Read.
                    If reader.NodeType = Xml.XmlNodeType.EndElement Then Exit Do
                End If
            Loop
            result.Items = list.ToArray()
            Return result
        End Function
    End Class

    <Serializable>
    Public Class SQLProperties
        ''' <summary>
        ''' Created only in Deserialize; an instance made with New has no dictionary, so Item and
        ''' Keys need Deserialize to have run first.
        ''' </summary>
        Private m_Items As Dictionary(Of String, String)
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Unknown names read as Nothing; names are case-sensitive because the dictionary uses the
        ''' default comparer.
        ''' </summary>
        Default Public Property Item(name As String) As String
            Get
                If m_Items.ContainsKey(name) Then
                    Return m_Items(name)
                Else
                    Return Nothing
                End If

            End Get
            Set(value As String)
                m_Items(name) = value
            End Set
        End Property

        ReadOnly Property Keys As Dictionary(Of String, String).KeyCollection
            Get
                Return m_Items.Keys
            End Get
        End Property

        ''' <summary>
        ''' Starts on the SQLProperties element and reads until its end tag, taking each
        ''' SQLProperty's Name attribute as the key and its text as the value.
        ''' </summary>
        Friend Shared Function Deserialize(reader As Xml.XmlReader) As SQLProperties
            Dim result As New SQLProperties
            result.m_Items = New Dictionary(Of String, String)
            While reader.Read()
                If reader.Name = "SQLProperty" Then
                    Dim att = BaseAttributes.GetAllAttributes(reader)
                    ' SQLProperty elements without a Name attribute are skipped; a repeated Name
                    ' makes Add throw.
                    If att.ContainsKey("Name") Then
                        Dim value = reader.ReadString()
                        ' Values are trimmed, so whitespace around the SQL text in the XML is
                        ' dropped.
                        result.m_Items.Add(att("Name"), value.Trim())
                    End If
                ElseIf reader.Name = "SQLProperties" AndAlso reader.NodeType = Xml.XmlNodeType.EndElement Then
                    Exit While
                End If
            End While
            Return result
        End Function
    End Class

    <Serializable>
    Public Class DataTable
        Inherits BaseAttributes

        <Xml.Serialization.XmlAttribute()>
        Public IDColumn As String

        <Xml.Serialization.XmlAttribute()>
        Public BOIDColumn As String

        <Xml.Serialization.XmlAttribute()>
        Public Limit As Integer

        <Xml.Serialization.XmlAttribute()>
        Public Border As Boolean

        <Xml.Serialization.XmlAttribute("EnableHeader")>
        Public EnableHeader As Boolean

        Public SQL As String

        Public Caption As Caption

        Public Properties As Properties

        Friend Shared Function Deserialize(reader As Xml.XmlReader) As DataTable
            Dim result As New DataTable

            Dim att = GetAllAttributes(reader)
            BaseAttributes.Deserialize(result, att)

            If att.ContainsKey("IDColumn") Then result.IDColumn = att("IDColumn")
            If att.ContainsKey("BOIDColumn") Then result.BOIDColumn = att("BOIDColumn")
            ' Limit, Border and EnableHeader rely on implicit conversion from the attribute
            ' strings.
            If att.ContainsKey("Limit") Then result.Limit = att("Limit")
            If att.ContainsKey("Border") Then result.Border = att("Border")
            If att.ContainsKey("EnableHeader") Then result.EnableHeader = att("EnableHeader")
            ' Reads child elements until the closing DataTable tag; the nested Caption and
            ' Properties readers each consume their own content.
            Do While reader.Read()
                Select Case reader.Name
                    Case "SQL"
                        result.SQL = reader.ReadString()
                    Case "Caption"
                        ' Only the first Caption is kept, while a later Properties element
                        ' replaces an earlier one.
                        If result.Caption Is Nothing Then result.Caption = Caption.Deserialize(reader)
                    Case "Properties"
                        result.Properties = Properties.Deserialize(reader)
                    Case "DataTable"
                        If reader.NodeType = Xml.XmlNodeType.EndElement Then Exit Do
                End Select
            Loop
            Return result
        End Function

    End Class

    <Serializable, Xml.Serialization.XmlRoot("Tooltip")>
    Public Class TooltipXML
        ''' <summary>
        ''' For XmlSerializer the element name picks the panel type; the hand-written reader below
        ''' maps a Thumbnail element, not Image, to Image.
        ''' </summary>
        <Xml.Serialization.XmlElement("Caption", GetType(Caption)),
            Xml.Serialization.XmlElement("Image", GetType(Image)),
            Xml.Serialization.XmlElement("Text", GetType(Text)),
            Xml.Serialization.XmlElement("Properties", GetType(Properties)),
            Xml.Serialization.XmlElement("SQLProperties", GetType(SQLProperties)),
            Xml.Serialization.XmlElement("DataTable", GetType(DataTable))>
        Public Panels() As Object
        ''' <summary>
        ''' Expects a reader at or before the Tooltip element. Elements it does not recognise are
        ''' passed over, and the loop ends at the closing Tooltip tag or at the end of input.
        ''' </summary>
        Public Shared Function Deserialize(reader As Xml.XmlReader) As TooltipXML
            Dim result As New TooltipXML
            Dim list As New List(Of Object)
            Try
                While reader.Read()
                    Select Case reader.Name
                        Case "Caption"
                            list.Add(Caption.Deserialize(reader))
                        Case "Thumbnail"
                            list.Add(Image.Deserialize(reader))
                        Case "Text"
                            list.Add(Text.Deserialize(reader))
                        Case "Properties"
                            list.Add(Properties.Deserialize(reader))
                        Case "SQLProperties"
                            list.Add(SQLProperties.Deserialize(reader))
                        Case "DataTable"
                            list.Add(DataTable.Deserialize(reader))
                        Case "Tooltip"
                            If reader.NodeType = Xml.XmlNodeType.EndElement Then Exit While
                    End Select
                End While
            Catch ex As Exception
                Throw
            End Try
            ' Panels keeps document order, and each entry's type follows the element it came from.
            result.Panels = list.ToArray()
            Return result
        End Function
    End Class
End Namespace
