' Wraps an XML document parsed from a string and offers lookup, typed reading and writing, and
' creation of elements, with XMLText giving the serialized result. Each lookup takes the first
' element with a tag name, either anywhere in the document or inside the first element carrying a
' parent tag name. A missing match yields Nothing from Item(0). The typed SetValue and Get
' overloads resolve their element through GetElement and store values as text. AssertElementExists
' and AddTag add tab and carriage-return whitespace nodes around new elements to keep the text
' indented.
Option Explicit On
Imports System.Xml
Imports OblaTec.BW2Browser.Tools

Namespace Tools
Public Class XMLFile

  Private m_ConfigDOM As XmlDocument

  Public Sub New(ByVal XML As String)
    MyBase.New()
    ' Config-Datei lesen
    m_ConfigDOM = New XmlDocument
    ' Set before LoadXml so the whitespace already in the text is kept, and the whitespace nodes
    ' added later sit beside it.
    m_ConfigDOM.PreserveWhitespace = True
    m_ConfigDOM.LoadXml(XML)
  End Sub

#Region "Get-Methoden"
  ' GetNode
  ' Zweck            : gibt das erste Child nach dem angegebenen Namen zurück
  ' Parameter Name   : Nom des Inseres
  '           Parent : XmlElement, in welchem man suchen soll
  ' Retouriert       : ausgewähltes XmlNode
  Default Public ReadOnly Property GetNode(ByVal Name As String, ByVal Parent As XmlElement) As XmlNode
    Get
      ' Searches all descendants of Parent, not only its direct children.
      Return Parent.GetElementsByTagName(Name).Item(0)
    End Get
  End Property

  ' GetNode
  ' Zweck            : gibt das erste Child nach dem angegebenen Namen zurück
  ' Parameter Name   : Nom des Inseres
  '           Parent : ist vom Inserat ist der Name  
  ' Retouriert       : ausgewähltes XmlNode
  Default Public ReadOnly Property GetNode(ByVal Name As String, ByVal Parent As String) As XmlNode
    Get
      ' An empty Parent searches the whole document; otherwise the first element named Parent is
      ' the search root.
      If Parent = "" Then
        Return m_ConfigDOM.GetElementsByTagName(Name).Item(0)
      Else
        Return GetNode(Name, CType(m_ConfigDOM.GetElementsByTagName(Parent).Item(0), XmlElement))
      End If
    End Get
  End Property

  Public ReadOnly Property GetElement(ByVal Name As String, ByVal Parent As XmlElement) As XmlElement
    Get
      Return CType(Parent.GetElementsByTagName(Name).Item(0), XmlElement)
    End Get
  End Property

  Public ReadOnly Property GetElement(ByVal Name As String, Optional ByVal Parent As String = "") As XmlElement
    Get
      If Parent = "" Then
        Return CType(m_ConfigDOM.GetElementsByTagName(Name).Item(0), XmlElement)
      Else
        Return GetElement(Name, CType(m_ConfigDOM.GetElementsByTagName(Parent).Item(0), XmlElement))
      End If
    End Get
  End Property

  ''' <summary>
  ''' Nothing is created if an element of this name exists anywhere in the document. Each part of
  ''' ParentPath ("a/b") is first ensured on its own, and a missing part is created under the parts
  ''' before it, the first one under the root element.
  ''' </summary>
  Public Sub AssertElementExists(ByVal Name As String, Optional ByVal ParentPath As String = "")
    Dim ParentParts() As String
    If ParentPath <> "" Then
      ParentParts = Split(ParentPath, "/")
      For i As Integer = 0 To ParentParts.GetUpperBound(0)
        AssertElementExists(ParentParts(i), String.Join("/", ParentParts, 0, i))
      Next
    End If
    ' Existence is checked across the whole document, so an element of this name under a different
    ' parent also counts as present.
    If m_ConfigDOM.GetElementsByTagName(Name).Item(0) Is Nothing Then
      Dim NewNode As XmlNode = m_ConfigDOM.CreateNode(XmlNodeType.Element, Name, "")
      Dim ParentNode As XmlElement = m_ConfigDOM.DocumentElement
      If ParentPath = "" Then
        ParentNode.AppendChild(m_ConfigDOM.CreateWhitespace(vbTab))
        ParentNode.AppendChild(NewNode)
        ParentNode.AppendChild(m_ConfigDOM.CreateWhitespace(vbCr))
      Else
        For i As Integer = 0 To ParentParts.GetUpperBound(0)
          ' Walks the path: the first part is found anywhere in the document and each later part
          ' inside the one before, ending on the last part as the parent.
          ParentNode = DirectCast(If(i = 0, m_ConfigDOM.GetElementsByTagName(ParentParts(i)), ParentNode.GetElementsByTagName(ParentParts(i))).Item(0), XmlElement)
          ' An empty parent first gets a carriage return and a tab, so the new child starts on its
          ' own indented line.
          If Not ParentNode.HasChildNodes Then
            ParentNode.AppendChild(m_ConfigDOM.CreateWhitespace(vbCr))
            ParentNode.AppendChild(m_ConfigDOM.CreateWhitespace(vbTab))
          End If
        Next
        ParentNode.AppendChild(m_ConfigDOM.CreateWhitespace(vbTab))
        ParentNode.AppendChild(NewNode)
        ParentNode.AppendChild(m_ConfigDOM.CreateWhitespace(vbCr))
        ParentNode.AppendChild(m_ConfigDOM.CreateWhitespace(vbTab))
      End If
    End If
  End Sub

  Public ReadOnly Property XMLText() As String
    Get
      Return m_ConfigDOM.OuterXml
    End Get
  End Property

  ''' <summary>
  ''' Adds a carriage return followed by TabCount tabs; a zero or negative TabCount adds only the
  ''' carriage return.
  ''' </summary>
  Private Sub AddStructure(ByVal ForNode As XmlNode, ByVal TabCount As Integer)
    ForNode.AppendChild(m_ConfigDOM.CreateWhitespace(vbCr))
    For i As Integer = 0 To TabCount - 1
      ForNode.AppendChild(m_ConfigDOM.CreateWhitespace(vbTab))
    Next
  End Sub

  ''' <summary>
  ''' Counts ancestors up to the document node, whose ParentNode is Nothing; for example, the root
  ''' element gives 1 and its child gives 2.
  ''' </summary>
  Friend Shared Function GetTabCount(ByVal FromNode As XmlNode) As Integer
    Dim count As Integer = 0
    While Not FromNode.ParentNode Is Nothing
      count += 1
      FromNode = FromNode.ParentNode
    End While
    Return count
  End Function

  ''' <summary>
  ''' With ForElement as the root (tabCount 1), the empty child elements are indented by 2 tabs and
  ''' the new node's closing tag by 1. The new node itself is indented by 1 tab, and the text after
  ''' it by 0, so the root's closing tag returns to the margin.
  ''' </summary>
  Public Function AddTag(ByVal ForElement As XmlElement, ByVal TagName As String, ByVal Elements As ArrayList, Optional ByVal Attributes As ArrayList = Nothing) As XmlNode
    Dim tabCount As Integer = GetTabCount(ForElement)
    Dim NewNode As XmlNode = m_ConfigDOM.CreateNode(XmlNodeType.Element, TagName, "")
    If Attributes IsNot Nothing Then
      For i As Integer = 0 To Attributes.Count - 1
        NewNode.Attributes.Append(m_ConfigDOM.CreateAttribute(CStr(Attributes.Item(i))))
      Next
    End If
    For i As Integer = 0 To Elements.Count - 1
      AddStructure(NewNode, tabCount + 1)
      NewNode.AppendChild(m_ConfigDOM.CreateNode(XmlNodeType.Element, CStr(Elements.Item(i)), ""))
    Next
    AddStructure(NewNode, tabCount)
    AddStructure(ForElement, tabCount)
    ForElement.AppendChild(NewNode)
    AddStructure(ForElement, tabCount - 1)
    Return NewNode
  End Function

  Public ReadOnly Property XMLDocument() As XmlDocument
    Get
      Return m_ConfigDOM
    End Get
  End Property

  Public Sub SetValue(ByVal Name As String, ByVal Parent As String, ByVal Value As String)
    SetValue(GetElement(Name, Parent), Value)
  End Sub
  Public Sub SetValue(ByVal Name As String, ByVal Parent As String, ByVal Value As Boolean)
    SetValue(GetElement(Name, Parent), Value)
  End Sub
  Public Sub SetValue(ByVal Name As String, ByVal Parent As String, ByVal Value As DateTime)
    SetValue(GetElement(Name, Parent), Value)
  End Sub
  Public Sub SetValue(ByVal Name As String, ByVal Parent As String, ByVal Value As Long)
    SetValue(GetElement(Name, Parent), Value)
  End Sub
  Public Sub SetValue(ByVal Name As String, ByVal Parent As String, ByVal Value As Integer)
    SetValue(GetElement(Name, Parent), Value)
  End Sub

  Public Sub SetValue(ByVal Element As XmlElement, ByVal Value As String)
    Element.InnerText = Value
  End Sub

  Public Sub SetValue(ByVal Element As XmlElement, ByVal Value As Boolean)
    ' CInt(True) is -1 in Visual Basic, so True is stored as -1 and False as 0; GetBoolean reads
    ' any non-zero number as True.
    SetValue(Element, CStr(CInt(Value)))
  End Sub

  Public Sub SetValue(ByVal Element As XmlElement, ByVal Value As Integer)
    SetValue(Element, CStr(Value))
  End Sub

  Public Sub SetValue(ByVal Element As XmlElement, ByVal Value As DateTime)
    ' Dates are stored as their Ticks count, which GetDate turns back through its numeric branch.
    SetValue(Element, Value.Ticks)
  End Sub

  Public Sub SetValue(ByVal Element As XmlElement, ByVal Value As Long)
    SetValue(Element, CStr(Value))
  End Sub

  Public ReadOnly Property GetString(ByVal Name As String, ByVal Parent As String) As String
    Get
      Return GetString(GetElement(Name, Parent))
    End Get
  End Property

  Public ReadOnly Property GetDate(ByVal Name As String, ByVal Parent As String) As DateTime
    Get
      Return GetDate(GetElement(Name, Parent))
    End Get
  End Property

  Public ReadOnly Property GetLong(ByVal Name As String, ByVal Parent As String) As Long
    Get
      Return GetLong(GetElement(Name, Parent))
    End Get
  End Property

  Public ReadOnly Property GetInteger(ByVal Name As String, ByVal Parent As String) As Integer
    Get
      Return GetInteger(GetElement(Name, Parent))
    End Get
  End Property

  Public ReadOnly Property GetBoolean(ByVal Name As String, ByVal Parent As String) As Boolean
    Get
      Return GetBoolean(GetElement(Name, Parent))
    End Get
  End Property

  Public ReadOnly Property GetString(ByVal Element As XmlElement) As String
    Get
      Return Element.InnerText
    End Get
  End Property

  Public ReadOnly Property GetDate(ByVal Element As XmlElement) As DateTime
    Get
      ' Empty text and text that is neither numeric nor a date both give Nothing
      ' (DateTime.MinValue). Numeric text is read as ticks, so "0" gives the same value as empty
      ' text, while other date text goes through CDate.
      Dim Result As String = GetString(Element)
      If Result = "" Then
        Return Nothing
      ElseIf IsNumeric(Result) Then
        Return New DateTime(CLng(Result))
      ElseIf IsDate(Result) Then
        Return CDate(Result)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property GetLong(ByVal Element As XmlElement) As Long
    Get
      Dim Result As String = GetString(Element)
      If Result = "" Then
        Return 0
      Else
        ' CLng throws on non-numeric text and rounds fractional text, so "2.5" gives 2.
        Return CLng(Result)
      End If
    End Get
  End Property

  Public ReadOnly Property GetInteger(ByVal Element As XmlElement) As Integer
    Get
      Dim Result As String = GetString(Element)
      If Result = "" Then
        Return 0
      Else
        Return CInt(Result)
      End If
    End Get
  End Property

  Public ReadOnly Property GetBoolean(ByVal Element As XmlElement) As Boolean
    Get
      Dim Value As Integer = 0
      Dim sText As String = GetString(Element)
      ' Reading also rewrites the element: "true", in any case and with surrounding blanks,
      ' becomes 1, and any other non-numeric or empty text becomes 0. Numeric text is left as it
      ' is.
      If sText <> "" AndAlso IsNumeric(sText) Then
        Value = CInt(sText)
      ElseIf sText <> "" AndAlso sText.Trim.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "true" Then
        Value = 1
        SetValue(Element, 1)
      Else
        SetValue(Element, 0)
      End If
      Return Value <> 0
    End Get
  End Property

  Public ReadOnly Property GetAttributeLong(ByVal Name As String, ByVal Parent As String, ByVal AttribIndex As Integer) As Long
    Get
      ' AttribIndex picks the attribute by its position in the element's attribute list, not by
      ' name; empty text gives 0.
      Dim Attrib As String = GetElement(Name, Parent).Attributes.Item(AttribIndex).InnerText
      If Attrib = "" Then
        Return 0
      Else
        Return CLng(Attrib)
      End If
    End Get
  End Property

#End Region

End Class

End Namespace
