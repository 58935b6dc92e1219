' Defines types shared by business items: a delegate and a mode for showing item forms, flags
' describing how a callable action opens, saves and batches items, the contract every attachment
' parent fulfils, and the data types and kinds of filters.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Messages
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos

Namespace BusinessObjects

    Public Delegate Function ShowItemFormDelegate(ByVal restHidden As Boolean) As Object

    Public Enum ShowItemMode
        Show = 0
        ShowIfNeeded = 1
        Hidden = 2
    End Enum

    '''<summary>
    ''' CallableActionMode based on enumeration.
    '''</summary>
    <Flags> _
    Public Enum CallableActionMode
        ''' <summary>
        ''' The values are powers of two combined with Or, e.g. Interactive Or SaveAfterInvoke = 65;
        ''' 512 is not assigned, so SharedAction jumps to 1024.
        ''' </summary>
        None = 0
        Interactive = 1
        OpenForWrite = 2
        OpenReadOnly = 4
        DisableBatchOpen = 8
        DisablePartialBatches = 16
        SaveBeforeInvoke = 32
        SaveAfterInvoke = 64
        InvalidatesItem = 128
        DisableJobEngine = 256
        SharedAction = 1024
        DisableNewItemAutoSave = 2048
    End Enum

    Public Interface IAttachmentParent

        ReadOnly Property UniqueId As Nortavex.ObjectModel.ItemUniqueId

        ReadOnly Property BusinessItem As BusinessItem

    End Interface

    Public Enum FilterDatatype
        Number = 1
        [Date] = 2
        Text = 3
    End Enum

    ''' <summary>
    ''' Filter kinds are powers of two as well, so they combine, e.g. Range Or Custom = 10.
    ''' </summary>
    <Flags> _
    Public Enum FilterType
        System = 1
        Range = 2
        Browse = 4
        Custom = 8
        GroupMembers = 16

    End Enum

End Namespace
