' Carries the context of one user action across one or many selected items. It holds parallel
' arrays of item IDs and business-object IDs, the answer to a repeated confirmation question,
' success and error counters, and free keyed data. Callers set the items through SetRelatedItem or
' the range members, then use IsMultiAction, IsFirst and IsLast to see where they are in a batch.
' IsToInvokeMsgBox asks through m_ControlDataProvider and stores the reply in MultiActionAnswer,
' so later calls in the same batch can answer themselves. Each counter change pokes the progress
' bar provider, and the distinct business object infos are cached until the ID range is replaced.
Imports Nortavex.ObjectModel
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports System.ComponentModel

Namespace BusinessObjects

    <DebuggerStepThrough()> _
    Public Class ActionCallerInfo

        'AktionHistory
        Public MultiActionQuestion As Integer
        ''' <summary>
        ''' Holds the last answer recorded by IsToInvokeMsgBox. Cancel, NoToAll and YesToAll make
        ''' later calls return at once without asking.
        ''' </summary>
        Public MultiActionAnswer As OblaTec.BW2Browser.Forms.MessageBoxButton
        Public ActionHistoryRelevant As Boolean
        Public RelatedItemID As Long
        Public RelatedItemBOID As Long
        Public CallingObject As Object
        ''' <summary>
        ''' Must be aligned by index with RelatedItemBOIDRange, because RelatedItemUniqueIdRange
        ''' pairs the two arrays position by position.
        ''' </summary>
        Public RelatedItemIDRange() As Long
        Public ActionName As String

        ''' <summary>
        ''' Must be set before IsToInvokeMsgBox reaches its question, because it is dereferenced
        ''' there without a check.
        ''' </summary>
        Friend m_ControlDataProvider As IControlDataProvider 'Kann für "ControlDataProvider für gegebene IDs" benützt werden

        Private m_ProgressBarProvider As IProgressBarProvider

        Private m_RelatedBOIS() As BusinessObjectInfo
        Private m_RelatedItemBOIDRange() As Long
        Private m_SuccessCount As Integer = 0
        Private m_ErrorCount As Integer = 0
        Private m_CustomData As Hashtable
        Public Property SuccessCount() As Integer
            Get
                Return m_SuccessCount
            End Get
            Set(ByVal Value As Integer)
                m_SuccessCount = Value
                ' Writes the provider's current percent back to itself so that its setter runs
                ' after each count change. The percent value itself stays the same.
                ProgressBarProvider.ProgressBarPercent = ProgressBarProvider.ProgressBarPercent
            End Set
        End Property


        Public Property ErrorCount() As Integer
            Get
                Return m_ErrorCount
            End Get
            Set(ByVal Value As Integer)
                m_ErrorCount = Value
                ProgressBarProvider.ProgressBarPercent = ProgressBarProvider.ProgressBarPercent
            End Set
        End Property

        Public Property RelatedItemBOIDRange() As Long()
            Get
                Return m_RelatedItemBOIDRange
            End Get
            Set(value As Long())
                m_RelatedItemBOIDRange = value
                ' Drops the cached infos so that RelatedItemBOIs rebuilds them from the new range.
                m_RelatedBOIS = Nothing
            End Set
        End Property

        Public ReadOnly Property RelatedItemUniqueIdRange() As IEnumerable(Of ItemUniqueId)
            Get
                ' Evaluated lazily on enumeration, yielding one ItemUniqueId per index of
                ' RelatedItemIDRange. A BOID array shorter than the ID array throws partway
                ' through.
                Return Enumerable.Range(0, RelatedItemIDRange.Length).
                    Select(Function(n) New ItemUniqueId(RelatedItemIDRange(n), RelatedItemBOIDRange(n)))
            End Get
        End Property

        ''' <summary>
        ''' Variable, um dem Object, welches die Aktion anstösst, mitzugeben, wie viele zu verarbeitende Objecte vorhanden sind, und wie viele bereits verarbeitet wurden.
        ''' ProgressBar nötig, sobald es mehr als ein Object zu verarbeiten gibt.
        ''' Anwendet auf dem IProvider der Möglichkeit vorhanden ist, Progress anzuzeigen (Portal & DockForm)
        ''' </summary>
        Public Property ProgressBarProvider() As IProgressBarProvider
            Get
                ' A provider set explicitly wins. Otherwise the application's provider is read
                ' again on every access.
                If m_ProgressBarProvider IsNot Nothing Then Return m_ProgressBarProvider
                Return Application.CurrentInstance.ProgressBarProvider
            End Get
            Set(ByVal value As IProgressBarProvider)
                m_ProgressBarProvider = value
            End Set
        End Property


        Public Function RelatedItemBOIs() As BusinessObjectInfo()
            'Gibt bei MultiAktion, einzelne Behandlung, im Modus mit "StartItem", die 
            'Liste der der zu behandelnden Business Objects Infos zurück.
            'Für Hierarchic View ist dies nur eine BOI, für Adhoc View sind dies alle 
            'an der BOI hängenden Sub BOIs.
            'Dieses Array wird nur kreiert. Dies geht schnell, da es ja nur der Infos bedarf.
            If m_RelatedBOIS IsNot Nothing Then Return m_RelatedBOIS

            ' Result is cached in m_RelatedBOIS and rebuilt only after SetRelatedItem or a new
            ' RelatedItemBOIDRange clears it.
            Dim bois As BusinessObjectInfos = Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos
            Dim l As New ArrayList
            Dim h As New Hashtable
            Dim actboid As Long
            Dim boi As BusinessObjectInfo
            Dim boid As Long
            ' actboid skips adjacent repeats cheaply, and the hashtable catches repeats that are
            ' not adjacent, so order follows first occurrence. Example: {5,5,7,5} yields the infos
            ' for 5 and 7. A BOID of 0 at the start matches actboid's initial 0 and is skipped.
            For Each boid In RelatedItemBOIDRange
                If boid <> actboid Then
                    If Not (h.ContainsKey(boid)) Then
                        boi = bois.Item(boid)
                        l.Add(boi)
                        h(boid) = boi
                    End If
                    actboid = boid
                End If
            Next
            ' An empty range gives l.Count - 1 = -1, which is a zero-length array.
            Dim a(l.Count - 1) As BusinessObjectInfo
            l.CopyTo(a)
            m_RelatedBOIS = a
            bois = Nothing
            Return m_RelatedBOIS
        End Function

        ''' <summary>
        ''' Keeps the single-item fields and the one-element ranges consistent. Afterwards
        ''' IsMultiAction is False, and IsFirst and IsLast are True.
        ''' </summary>
        Public Sub SetRelatedItem(ByVal RelatedItemID As Long, ByVal RelatedItemBOID As Long)
            Me.RelatedItemID = RelatedItemID
            Me.RelatedItemBOID = RelatedItemBOID
            RelatedItemIDRange = New Long() {RelatedItemID}
            RelatedItemBOIDRange = New Long() {RelatedItemBOID}
            m_RelatedBOIS = Nothing
        End Sub

        Public ReadOnly Property IsMultiAction() As Boolean
            Get
                ' Nothing or a single ID both count as a single action.
                Return RelatedItemIDRange IsNot Nothing AndAlso RelatedItemIDRange.Length > 1
            End Get
        End Property

        Public Function IsToInvokeMsgBox(ByVal Prompt As String, Optional ByVal Title As String = "Action", Optional ByVal MsgBoxStyle As OblaTec.BW2Browser.Forms.MessageBoxStyle = OblaTec.BW2Browser.Forms.MessageBoxStyle.Question, Optional ByVal dict As IDictionary = Nothing) As Boolean
            'Wird dieses Unterprogramm für mehrere ausführungen aufgerufen, wird es gelegentlich
            'automatisch entscheiden, ob "Ja" oder "Nein" geantwortet wird, sofern bereits jeweils
            'Ja-to-all" oder "Nein-to-all" gewählt wurde.
            IsToInvokeMsgBox = False
            ' Stored answers decide without asking: Cancel and NoToAll return False, and YesToAll
            ' returns True. A plain Yes or No from an earlier call leads to asking again.
            Select Case MultiActionAnswer
                Case MessageBoxButton.Cancel, MessageBoxButton.NoToAll
                    Exit Function
                Case MessageBoxButton.YesToAll
                    Return True
            End Select

            Dim rez As AskForManyResult(Of YesNoCancelResult)
            ' In a batch, AskForMany lets the user apply the reply to all items, defaulting to Yes
            ' for many. A single Ask reply is wrapped with IsForMany False so the mapping below
            ' handles both cases.
            If IsMultiAction Then
                rez = m_ControlDataProvider.GetInteractive(Of IInteractive).AskForMany(
                    New AskForManyInformationInfo(Of YesNoCancelResult)() With
                        {
                            .Default = New AskForManyResult(Of YesNoCancelResult)(True, YesNoCancelResult.Yes),
                            .Message = Prompt,
                            .Title = Title
                        }
                    )
            Else
                rez = New AskForManyResult(Of YesNoCancelResult)(False,
                    m_ControlDataProvider.GetInteractive(Of IInteractive).Ask(
                        New AskInformationInfo(Of YesNoCancelResult)() With
                            {
                                .Default = YesNoCancelResult.Yes,
                                .Message = Prompt,
                                .Title = Title
                            }
                    )
            )

            End If
            ' Turns the reply into a MessageBoxButton. IsForMany chooses between the per-item
            ' answer and the to-all answer that short-circuits later calls.
            Select Case rez.Result
                Case YesNoCancelResult.Cancel
                    MultiActionAnswer = OblaTec.BW2Browser.Forms.MessageBoxButton.Cancel
                Case YesNoCancelResult.Yes
                    If rez.IsForMany Then
                        MultiActionAnswer = OblaTec.BW2Browser.Forms.MessageBoxButton.YesToAll
                    Else
                        MultiActionAnswer = OblaTec.BW2Browser.Forms.MessageBoxButton.Yes
                    End If
                Case YesNoCancelResult.No
                    If rez.IsForMany Then
                        MultiActionAnswer = OblaTec.BW2Browser.Forms.MessageBoxButton.NoToAll
                    Else
                        MultiActionAnswer = OblaTec.BW2Browser.Forms.MessageBoxButton.No
                    End If
            End Select

            ' The return value depends only on rez.Result being zero, separately from the
            ' MultiActionAnswer mapping above.
            If rez.Result = 0 Then
                IsToInvokeMsgBox = True
            End If
            Return IsToInvokeMsgBox
        End Function


        ''' <summary>
        ''' Needed because the indexer returns Nothing both for a missing key and for a key that
        ''' stores Nothing.
        ''' </summary>
        Public Function CustomDataContainsKey(key As Object) As Boolean
            If m_CustomData Is Nothing Then Return False
            Return m_CustomData.ContainsKey(key)
        End Function

        Default Public Property CustomData(key As Object) As Object
            Get
                If m_CustomData Is Nothing Then Return Nothing
                Return m_CustomData.Item(key)
            End Get
            Set
                ' The table is created on the first write. Reads before that return Nothing.
                If m_CustomData Is Nothing Then
                    m_CustomData = New Hashtable()
                End If
                m_CustomData.Item(key) = Value
            End Set
        End Property

        Public Event ActionDone(ByVal aci As ActionCallerInfo)

        Public Sub RaiseActionDone()
            ' Handlers receive this same instance, so they can read the counters and CustomData
            ' left by the action.
            RaiseEvent ActionDone(Me)
        End Sub
        Public ReadOnly Property IsFirst As Boolean
            Get
                ' Compares IDs, not positions. With range {3,8,3} and RelatedItemID 3, both
                ' IsFirst and IsLast are True.
                Return (Not IsMultiAction) OrElse (RelatedItemID = RelatedItemIDRange(0))
            End Get
        End Property

        Public ReadOnly Property IsLast As Boolean
            Get
                Return (Not IsMultiAction) OrElse (RelatedItemID = RelatedItemIDRange(RelatedItemIDRange.GetUpperBound(0)))
            End Get
        End Property


        Public Function GetCallingBusinessItem(Optional fallbackToStartItem As Boolean = False) As BusinessItem
            ' A CallingObject that is a BusinessItem is returned directly. Otherwise the item is
            ' looked up through the calling control.
            Return If(TypeOf CallingObject Is BusinessItem, DirectCast(CallingObject, BusinessItem), GetCallingBusinessItemFromControl(fallbackToStartItem))
        End Function

        Public Function GetCallingControlDataProvider(Optional fallbackToStartItem As Boolean = False) As IControlDataProvider
            ' A CallingObject that implements IControlDataProvider is returned directly. Otherwise
            ' the result is the business item found for the calling control, as in
            ' GetCallingBusinessItem.
            Return If(TypeOf CallingObject Is IControlDataProvider, DirectCast(CallingObject, IControlDataProvider), GetCallingBusinessItemFromControl(fallbackToStartItem))
        End Function

        Private Function GetCallingBusinessItemFromControl(Optional fallbackToStartItem As Boolean = False) As BusinessItem
            ' Only a control whose container has a host yields that host's business item. Every
            ' other case falls through to StartItem or Nothing, depending on fallbackToStartItem.
            If TypeOf CallingObject Is Forms.Control Then
                Dim c As Forms.Control = CallingObject
                If c.Container IsNot Nothing AndAlso c.Container.Host IsNot Nothing Then
                    Return c.Container.Host.BusinessItem
                End If
            End If
            If fallbackToStartItem Then
                Return Application.CurrentInstance.StartItem
            Else
                Return Nothing
            End If
        End Function

    End Class

End Namespace
