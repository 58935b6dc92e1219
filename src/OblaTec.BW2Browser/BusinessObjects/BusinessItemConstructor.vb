' Holds the per-construction state of a business item and the exception types raised around it.
' ConstructionContext is a plain name/value store. BusinessItemConstructor implements the same
' interface over a lazily created dictionary, can take in another context's entries through
' CopyContext, and carries Friend fields that describe the item to build: its ID or GUID, its lock
' and read-only flags, and its value tables. A shared table keyed by thread lets code reach the
' current thread's constructor through Info. ValueStructure decodes one named, typed value from a
' binary stream, and the exception classes differ only in fixed message, title key and exclamation
' flag.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls
Imports System.IO

Namespace BusinessObjects

  Public Class ConstructionContext
    Implements IBusinessItemConstructionContext

    ''' <summary>
    ''' Lookups here use the dictionary indexer directly, so GetValue on an unknown name throws
    ''' KeyNotFoundException; BusinessItemConstructor.GetValue returns Nothing instead.
    ''' </summary>
    Private m_ContextValues As New Dictionary(Of String, Object)

    Public ReadOnly Property Keys() As IEnumerable(Of String) Implements IBusinessItemConstructionContext.Keys
      Get
        Return m_ContextValues.Keys
      End Get
    End Property

    Public Sub SetValue(ByVal name As String, ByVal value As Object) Implements IBusinessItemConstructionContext.SetValue
      m_ContextValues(name) = value
    End Sub

    Public Sub SetValue(Of T)(ByVal name As String, ByVal value As T) Implements IBusinessItemConstructionContext.SetValue
      m_ContextValues(name) = value
    End Sub

    Public Function ContainsKey(ByVal name As String) As Boolean Implements IBusinessItemConstructionContext.ContainsKey
      Return m_ContextValues.ContainsKey(name)
    End Function

    Public Function GetValue(ByVal name As String) As Object Implements IBusinessItemConstructionContext.GetValue
      Return m_ContextValues(name)
    End Function

    Public Function GetValue(Of T)(ByVal name As String) As T Implements IBusinessItemConstructionContext.GetValue
      ' Throws if the stored value cannot be converted to T, and throws for an unknown name.
      Return CType(m_ContextValues(name), T)
    End Function
  End Class

  Public Class BusinessItemConstructor
    Implements IBusinessItemConstructionContext

    Friend m_BItem As BusinessItem
    Friend m_Portal As Portal
    Friend m_Create As Boolean
    Friend m_CreatingWithoutSubrequests As Boolean = False
    Friend m_BInfo As BusinessObjectInfo
    Friend m_WrongClass As Boolean
    Friend m_UseID As Boolean
    Friend m_ID As Long
    Friend m_GUID As String
    Friend m_CopyTable As Table
    Friend m_ActionDefaultValues As Table
    Friend m_ClassGUID As String
    Friend m_Locked As Boolean = False
    Friend m_ReadOnly As Boolean = False
    Friend m_Reserved As Boolean = False
    Friend m_ItemLockedBy_ht As IDictionary(Of String, Object)
    Friend m_OpenStyle As BusinessItem.OpenStyle
    Friend m_dbs As DBScript = Nothing
    Friend m_Values() As ValueStructure
    Friend m_UserPropDefs() As UserPropDefStructure
    Friend m_Attachments() As BusinessItem.AttachmentStruct
    Friend m_AutoNumbers As New Hashtable
    Private m_NoConnect As Boolean
    ''' <summary>
    ''' Lazy defers creating the dictionary until a context value is first read, written or
    ''' enumerated; Keys and ContainsKey also force its creation.
    ''' </summary>
    Private m_ContextValues As New Lazy(Of Dictionary(Of String, Object))

    ''' <summary>
    ''' The synchronized wrapper makes each single read and write thread-safe. Entries are keyed by
    ''' Thread object, and Info reads only the current thread's entry.
    ''' </summary>
    Friend Shared m_constructors As Hashtable = Hashtable.Synchronized(New Hashtable)

    Public ReadOnly Property OpenStyle() As BusinessItem.OpenStyle
      Get
        Return m_OpenStyle
      End Get
    End Property

    Public Shared ReadOnly Property Info() As BusinessItemConstructor
      Get
        ' Gives Nothing when no constructor is stored for the current thread, because the
        ' Hashtable indexer yields Nothing for a missing key and DirectCast passes Nothing
        ' through.
        Return DirectCast(m_constructors(System.Threading.Thread.CurrentThread), BusinessItemConstructor)
      End Get
    End Property

    Friend Sub New(ByVal Portal As Portal)
      m_Portal = Portal
    End Sub

    Friend Sub New(ByVal BItem As BusinessItem, ByVal ID As Long)
      m_BItem = BItem
      m_Portal = BItem.Portal
      m_ID = ID
      ' m_UseID records which identifier locates the item: True here for the numeric ID, False in
      ' the GUID overload.
      m_UseID = True
    End Sub

    Friend Sub New(ByVal BItem As BusinessItem, ByVal GUID As String)
      m_BItem = BItem
      m_Portal = BItem.Portal
      m_GUID = GUID
      m_UseID = False
    End Sub

    Public Function GetValue(ByVal name As String) As Object Implements IBusinessItemConstructionContext.GetValue
      ' A missing name gives Nothing here, whereas the generic overload below indexes directly and
      ' throws for an unknown name.
      If m_ContextValues.Value.ContainsKey(name) Then
        Return m_ContextValues.Value(name)
      Else
        Return Nothing
      End If
    End Function

    Public Sub SetValue(ByVal name As String, ByVal value As Object) Implements IBusinessItemConstructionContext.SetValue
      m_ContextValues.Value(name) = value
    End Sub

    Public Function GetValue(Of T)(ByVal name As String) As T Implements IBusinessItemConstructionContext.GetValue
      Return CType(m_ContextValues.Value(name), T)
    End Function

    Public Sub SetValue(Of T)(ByVal name As String, ByVal value As T) Implements IBusinessItemConstructionContext.SetValue
      m_ContextValues.Value(name) = value
    End Sub

    Friend Sub CopyContext(ByVal context As IBusinessItemConstructionContext)
      If context IsNot Nothing Then
        For Each key As String In context.Keys
          ' Uses Add rather than the indexer, so a key already present in this context raises
          ' ArgumentException instead of being overwritten. A Nothing context copies nothing.
          m_ContextValues.Value.Add(key, context.GetValue(key))
        Next
      End If
    End Sub

    Public Function ContainsKey(ByVal name As String) As Boolean Implements IBusinessItemConstructionContext.ContainsKey
      Return m_ContextValues.Value.ContainsKey(name)
    End Function

    Friend ReadOnly Property BusinessItem() As BusinessItem
      Get
        Return m_BItem
      End Get
    End Property

    Friend ReadOnly Property Portal() As Portal
      Get
        Return m_Portal
      End Get
    End Property

    Friend ReadOnly Property Parent() As BusinessItem
      Get
        ' Parent and BusinessItem return the same field.
        Return Me.BusinessItem
      End Get
    End Property

    Public ReadOnly Property Keys() As IEnumerable(Of String) Implements IBusinessItemConstructionContext.Keys
      Get
        Return m_ContextValues.Value.Keys
      End Get
    End Property

    Friend Structure ValueStructure
      Public Name As String
      Public Datatype As DataTypeEnum
      Public Value As Object

      ''' <summary>
      ''' Reads in the writer's order: the name string, one type byte, then a payload whose size
      ''' depends on that type (four bytes for tInteger, eight for tLong). Any mismatch with the
      ''' writer misaligns every later read from the stream.
      ''' </summary>
      Public Sub ReadFromStream(ByVal br As BinaryReader)
        Name = br.ReadString()
        Datatype = CType(br.ReadByte(), DataTypeEnum)
        Select Case Datatype
          Case DataTypeEnum.tLong
            Value = br.ReadInt64()
          Case DataTypeEnum.tInteger
            Value = br.ReadInt32()
          Case DataTypeEnum.tShort
            Value = br.ReadInt16()
          Case DataTypeEnum.tByte
            Value = br.ReadByte()
          Case DataTypeEnum.tBoolean
            Value = br.ReadBoolean()
          Case DataTypeEnum.tDecimal
            Value = br.ReadDecimal()
          Case DataTypeEnum.tDouble
            Value = br.ReadDouble()
          Case DataTypeEnum.tDate
            Dim ticks As Long = br.ReadInt64()
            ' A negative tick count encodes an absent date and becomes Nothing; a count of zero or
            ' more becomes a DateTime.
            If ticks < 0 Then
              Value = Nothing
            Else
              Value = New DateTime(ticks)
            End If
          Case DataTypeEnum.tString, DataTypeEnum.tString
            Value = br.ReadString()
          Case DataTypeEnum.tByteArray
            Dim length As Integer = br.ReadInt32()
            ' The payload is an Int32 length prefix followed by that many bytes; a length of zero
            ' or less yields an empty array and reads nothing further.
            If length > 0 Then
              Value = br.ReadBytes(length)
            Else
              Value = New Byte() {}
            End If
          ' Any type code not listed above, including unknown byte values, is read as a
          ' length-prefixed string.
          Case Else
            Value = br.ReadString()
        End Select
      End Sub
    End Structure

    Friend Structure UserPropDefStructure
      Public Dest As String
      Public tb As Table
    End Structure
  End Class

  Public Class ExportContext
    ''' <summary>
    ''' Public mutable fields with defaults: page numbering starts at 1, the export type defaults to
    ''' Web (its only enum member), and CustomData begins as an empty Hashtable.
    ''' </summary>
    Public PageUniqueNumber As Integer = 1
    Public Type As ExportType = ExportType.Web
    Public CustomData As New Hashtable

    Public Enum ExportType
      Web
    End Enum
  End Class

  Public Class BW2CancelledException : Inherits BW2Global.BW2Exception
    ''' <summary>
    ''' Derived cancel exceptions inherit this True value, so user and job cancellations are flagged
    ''' as exclamations too.
    ''' </summary>
    Public Overrides ReadOnly Property IsExclamation As Boolean
      Get
        Return True
      End Get
    End Property
    Public Sub New(Optional msg As String = Nothing, Optional base As Exception = Nothing)
      MyBase.New(msg, base)
    End Sub
  End Class

  Public Class SolutionImportException : Inherits BW2Global.BW2Exception
    Public Sub New(ByVal name As String)
      MyBase.New(name)
    End Sub
    Public Overrides ReadOnly Property Title() As String
      Get
        Return "Import"
      End Get
    End Property
  End Class

  Public Class BW2InvalidPatternNameException
    Inherits BW2Global.BW2Exception
    Public Sub New(ByVal name As String)
      MyBase.New(name)
    End Sub
    Public Overrides ReadOnly Property Title() As String
      Get
        Return "BW2InvalidPatternNameTitle"
      End Get
    End Property
    Public Overrides ReadOnly Property IsExclamation() As Boolean
      Get
        Return True
      End Get
    End Property
  End Class

  Public Class BW2CancelledByUserException : Inherits BW2CancelledException
    Public Sub New(Optional msg As String = Nothing, Optional base As Exception = Nothing)
      MyBase.New(msg, base)
    End Sub
  End Class


  Public Class BW2JobCancelledException : Inherits BW2CancelledException
    Public Sub New(msg As String, Optional base As Exception = Nothing)
      MyBase.New(msg, base)
    End Sub
  End Class

  Public Class BW2ItemIsLockedException : Inherits BW2Global.BW2Exception
    Public Sub New(Optional base As Exception = Nothing)
      ' The message is fixed; only the inner exception varies.
      MyBase.New("Item is locked by another user!", base)
    End Sub
  End Class

  Public Class ActionException : Inherits BW2Global.BW2Exception
    Public Sub New(ByVal msg As String, Optional base As System.Exception = Nothing)
      MyBase.New(msg, base)
    End Sub
    Public Overrides ReadOnly Property Title() As String
    Get
      Return "ActionExceptionTitle"
    End Get
  End Property
    Public Overrides ReadOnly Property IsExclamation As Boolean
      Get
        Return True
      End Get
    End Property
  End Class

  Public Class DeleteException : Inherits BW2Global.BW2Exception
    Public Sub New(ByVal msg As String, Optional base As System.Exception = Nothing)
      MyBase.New(msg, base)
    End Sub
    Public Overrides ReadOnly Property Title() As String
    Get
      Return "DeleteException"
    End Get
  End Property
    Public Overrides ReadOnly Property IsExclamation As Boolean
      Get
        Return True
      End Get
    End Property
  End Class
End Namespace
