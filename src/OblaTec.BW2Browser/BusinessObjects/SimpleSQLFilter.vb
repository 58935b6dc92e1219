' Describes one filter entry through public fields: its identity, display and toolbar settings,
' SQL restrictions and browse options. Clone copies every field into a new instance. CompareTo
' orders filters by FilterType, then FilterID, then ExtKey, and Equals relies on it, so two
' filters that match on those three are equal whatever their other fields hold. The FilterType bit
' tests decide whether a filter is browsed. ExtKey is read either as a semicolon-separated pair of
' tick counts for a date range or as a list of Int64 values.
Imports System.Runtime.InteropServices
Imports OblaTec.BW2Global.BusinessObjects
Imports OblaTec.BW2Global.my

Namespace BusinessObjects

    Public Class SimpleSQLFilter
        Implements IComparable, ICloneable

        Public Active As Boolean = True
        Public FilterID As Long = 0
        Public FilterBOID As Long = 0
        ''' <summary>
        ''' Treated as a set of flags by the Is...FilterType tests below.
        ''' </summary>
        Public FilterType As FilterType = BusinessObjects.FilterType.System
        Public FilterGroupTypeID As Long = 0
        Public UserID As Long = 0
        Public GroupID As Long = 0
        Public SortKey As String = ""
        Public WithSeperator As Boolean = False
        Public VisibleInToolbar As Boolean = False
        Public ShowIconOnly As Boolean = False
        Public TemporaryFilterWithoutHistory As Boolean = False
        Public ORKey As String = ""
        Public PictureKey As String = ""
        Public PictureKeyOverlay As String = ""
        Public CaptionKey As String = ""
        Public Caption As String = ""
        Public ToolTipText As String = ""
        ''' <summary>
        ''' Semicolon-separated values read by DateTimeRange and Int64Values; it is also the last
        ''' key in the ordering.
        ''' </summary>
        Public ExtKey As String = ""
        Public Selected As Boolean = False
        Public SQLRestriction As String = ""
        Public XML As String = ""
        Public BrowseGuid As String = ""
        Public BrowseSQLRestriction As String = ""
        Public BrowseExpand As Boolean = False
        Public BrowseInlined As Boolean = False
        Public Datatype As FilterDatatype = FilterDatatype.Number
        Public PropertyName As String = ""

        ''' <summary>
        ''' Field by field copy; a field added to the class must also be added here, or clones carry
        ''' its default.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return New SimpleSQLFilter With {
                .Active = Active,
                .FilterID = FilterID,
                .FilterBOID = FilterBOID,
                .FilterType = FilterType,
                .FilterGroupTypeID = FilterGroupTypeID,
                .UserID = UserID,
                .GroupID = GroupID,
                .SortKey = SortKey,
                .WithSeperator = WithSeperator,
                .VisibleInToolbar = VisibleInToolbar,
                .ShowIconOnly = ShowIconOnly,
                .TemporaryFilterWithoutHistory = TemporaryFilterWithoutHistory,
                .ORKey = ORKey,
                .PictureKey = PictureKey,
                .PictureKeyOverlay = PictureKeyOverlay,
                .CaptionKey = CaptionKey,
                .Caption = Caption,
                .ToolTipText = ToolTipText,
                .ExtKey = ExtKey,
                .Selected = Selected,
                .SQLRestriction = SQLRestriction,
                .XML = XML,
                .BrowseGuid = BrowseGuid,
                .BrowseSQLRestriction = BrowseSQLRestriction,
                .BrowseExpand = BrowseExpand,
                .BrowseInlined = BrowseInlined,
                .Datatype = Datatype,
                .PropertyName = PropertyName
            }
        End Function

        ''' <summary>
        ''' Filters with the same FilterType and FilterID fall through to a string comparison of
        ''' ExtKey, so ExtKey "10" sorts before "9".
        ''' </summary>
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            If TypeOf obj Is SimpleSQLFilter Then
                Dim x As SimpleSQLFilter = obj
                If FilterType = x.FilterType Then
                    If FilterID = x.FilterID Then
                        If ExtKey = x.ExtKey Then
                            Return 0
                        Else
                            Return ExtKey.CompareTo(x.ExtKey)
                        End If
                    Else
                        Return FilterID.CompareTo(x.FilterID)
                    End If
                Else
                    Return FilterType.CompareTo(x.FilterType)
                End If
            End If

            ' For an object that is not a SimpleSQLFilter, the two hash codes are compared.
            Return GetHashCode().CompareTo(obj.GetHashCode())
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            ' Same reference short-circuits; otherwise equality means the three ordering keys
            ' match.
            If obj Is Me Then Return True
            Return CompareTo(obj) = 0
        End Function

        Public Function IsBrowseFilterType() As Boolean
            ' True when either the Browse bit or the GroupMembers bit is set.
            Return (FilterType And BusinessObjects.FilterType.Browse) <> 0 OrElse (FilterType And BusinessObjects.FilterType.GroupMembers) <> 0
        End Function

        Public Function IsRangeFilterType() As Boolean
            Return (FilterType And BusinessObjects.FilterType.Range) <> 0
        End Function

        ''' <summary>
        ''' Browse-type filters count only while BrowseExpand is off; range filters count
        ''' regardless.
        ''' </summary>
        Public Function IsToBrowse() As Boolean
            Return (IsBrowseFilterType() AndAlso Not BrowseExpand) OrElse IsRangeFilterType()
        End Function

        Public ReadOnly Property DateTimeRange As DateTime?()
            Get
                ' A null ExtKey becomes an empty array, which fails the length check below and
                ' throws.
                Dim xx = If(ExtKey?.Split(";"c), {})
                ' A single value is padded to two, so "A" becomes {A, ""}, a start with an open
                ' end. An empty ExtKey splits to {""}, pads to {"", ""}, gives two empty values
                ' and throws.
                If xx.Length = 1 Then xx = xx.Append(String.Empty).ToArray()
                ' Each non-empty part is parsed as DateTime ticks; text that Long.Parse rejects
                ' throws.
                Dim result = xx.Select(Function(s) If(Not String.IsNullOrEmpty(s), New DateTime?(New DateTime(Long.Parse(s))), New DateTime?())).ToArray()
                If result.Length <> 2 OrElse result.All(Function(x) Not x.HasValue) Then _
                    Throw New InvalidOperationException("Date range filter should have two element and at least one should be not null")
                Return result
            End Get
        End Property

        Public ReadOnly Property Int64Values As Int64()
            Get
                ' Empty parts are skipped, so "1;;3" yields {1, 3} and an empty ExtKey yields an
                ' empty array.
                Return ExtKey.Split(";"c).Where(Function(s) Not String.IsNullOrEmpty(s)).Select(Function(s) Long.Parse(s)).ToArray()
            End Get
        End Property
    End Class
End Namespace
