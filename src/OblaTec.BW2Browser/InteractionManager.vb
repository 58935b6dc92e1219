' Declares the contract for user interaction on behalf of a business item: reporting exceptions,
' showing information, asking questions and picking one or more items. It also defines the result
' enums that the Ask methods return, and Init receives the item the implementation works for.
Imports System.Runtime.InteropServices

Public Interface IInteractive
    Sub Init(ByVal item As BusinessObjects.BusinessItem)
    ''' <summary>
    ''' Visual Basic picks among these overloads by the exception's compile-time type, so a
    ''' reference typed as BW2DataException reaches its own overload, while anything held as plain
    ''' Exception goes to the last one.
    ''' </summary>
    Sub OnException(ByVal ex As Nortavex.LocalizableException, Optional ByVal component As Object = Nothing)
    Sub OnException(ByVal ex As BusinessObjects.BW2DataException, Optional ByVal component As Object = Nothing)
    Sub OnException(ByVal ex As BW2Global.BW2Exception, Optional ByVal component As Object = Nothing)
    Sub OnException(ByVal ex As BW2Global.SessionException, Optional ByVal component As Object = Nothing)
    Sub OnException(ByVal ex As Exception, Optional ByVal component As Object = Nothing)
    Sub ShowInformation(ByVal info As ShowInformationInfo)
    Function Ask(ByVal info As AskInformationInfo(Of YesNoResult)) As YesNoResult
    Function Ask(ByVal info As AskInformationInfo(Of YesNoCancelResult)) As YesNoCancelResult
    Function Ask(ByVal info As AskInformationInfo(Of OkCancelResult)) As OkCancelResult
    Function AskForMany(ByVal info As AskForManyInformationInfo(Of YesNoCancelResult)) As AskForManyResult(Of YesNoCancelResult)
    Function AskForMany(ByVal info As AskForManyInformationInfo(Of OkCancelResult)) As AskForManyResult(Of OkCancelResult)
    Function TrySelectItem(ByVal boGuid As String, ByRef selectedItemId As Long, Optional ByVal validationRuleSQL As String = Nothing) As Boolean
    ''' <summary>
    ''' &lt;Out&gt; marks itemId as output-only for callers in other .NET languages; in Visual Basic
    ''' it is still passed ByRef.
    ''' </summary>
    Function TrySelectItem(ByVal boGuid As String, ByVal searchText As String, <Out> ByRef itemId As Long, Optional ByVal validationRuleSQL As String = Nothing) As Boolean
    Function SelectItems(ByVal boGuid As String, ByVal selectedItemIds As Long(), Optional ByVal restrictionSQL As String = Nothing) As Long()
End Interface

Public Enum OkCancelResult
    Ok = 0
    Cancel = 1
End Enum

Public Enum YesNoCancelResult
    Yes = 0
    No = 1
    Cancel = 2
End Enum

Public Enum YesNoResult
    Yes = 0
    No = 1
End Enum
