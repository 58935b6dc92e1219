' Declares two enums nested in BusinessSuiteBase and two cancellation exceptions that differ only
' in the fixed title string each reports; both report themselves as exclamations.
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Business.Common.ItemFollowing
Imports OblaTec.BW2Client.SystemMessages
Imports Nortavex.Business.FinancialMessages
Imports System.ServiceProcess
Imports OblaTec.BW2Browser.Util
Imports Nortavex.Business.Common.SmartSearch
Partial Public Class BusinessSuiteBase
  Inherits BW2Browser.BusinessObjects.BusinessItem

  ''' <summary>
  ''' None is -1, so the zero value is CreateDocumentLinkOnly and an uninitialised field of this
  ''' type means link-only, not none.
  ''' </summary>
  Public Enum DocumentAttachMode
    None = -1
    CreateDocumentLinkOnly = 0
    CopyAttachedDocument = 1
  End Enum

  ''' <summary>
  ''' Unlike DocumentAttachMode, None is zero here, so an unset LinkMode field defaults to None.
  ''' </summary>
  Private Enum LinkMode
    None = 0
    OnlyStandardProperties = 1
    AllProperties = 2
  End Enum

End Class

Public Class MultipleAttributeValueException
  Inherits BW2Browser.BusinessObjects.BW2CancelledException

  ''' <summary>
  ''' The title is the same constant for every instance, whatever message was passed.
  ''' </summary>
  Public Overrides ReadOnly Property Title As String
    Get
      Return "MultipleAttributeValueTitle"
    End Get
  End Property

  Public Overrides ReadOnly Property IsExclamation As Boolean
    Get
      Return True
    End Get
  End Property

  ''' <summary>
  ''' If base is omitted, Nothing is passed on as the inner exception.
  ''' </summary>
  Public Sub New(ByVal msg As String, Optional ByVal base As Exception = Nothing)
    MyBase.New(msg, base)
  End Sub

End Class

Public Class MultipleCriteriaValuesException
  Inherits BW2Browser.BusinessObjects.BW2CancelledException

  Public Overrides ReadOnly Property Title As String
    Get
      Return "MultipleCriteriaValuesTitle"
    End Get
  End Property

  Public Overrides ReadOnly Property IsExclamation As Boolean
    Get
      Return True
    End Get
  End Property

  Public Sub New(ByVal msg As String, Optional ByVal base As Exception = Nothing)
    MyBase.New(msg, base)
  End Sub

End Class
