' Keeps an in-memory, name-indexed set of images and hands out bitmaps and icons at requested
' sizes. The images come from the portal's image table or from a binary cache file under the user
' path. Load reads that file. LoadFromTable fills the cache from a database table and marks it
' dirty, so SaveIfInvalid rewrites the file. Each ImageCacheItem holds several bitmaps of one
' image, picks the one closest in height, and may add resized copies and icons that then stay with
' the item. The application's create, update and delete events for one business object type keep
' entries current by re-querying single rows.
Imports System.Collections.Generic
Imports Nortavex.Shared
Imports OblaTec.BW2Browser.Infos
Imports System.Diagnostics
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing

''' <summary>
''' A cache of all images available through the portal.
''' </summary>
Public Class ImageCache
  Implements IDisposable

  ''' <summary>
  ''' Written first in the cache file. Load deletes any file whose first Int32 differs, so changing
  ''' this value makes every stored cache be discarded and rebuilt.
  ''' </summary>
  Private Const ImageCacheFileVersion As Integer = 30900000

  ''' <summary>
  ''' Set only after a file has been read completely, and reset when reading fails.
  ''' </summary>
  Private m_CacheFileLoaded As Boolean
  ''' <summary>
  ''' Holds every item, including items that share a name, and is the list that Save writes.
  ''' </summary>
  Private m_Items As List(Of ImageCacheItem)
  ''' <summary>
  ''' Items taken out by Clear or RemoveCacheItem are parked here and disposed only in Dispose, so
  ''' bitmaps already handed out from them stay usable.
  ''' </summary>
  Private m_RemovedItems As List(Of ImageCacheItem)
  ''' <summary>
  ''' Maps a name, case-insensitively, to the first item added with it.
  ''' </summary>
  Private m_ImageNames As Dictionary(Of String, ImageCacheItem)
  Private m_emptyIcon As Icon
  Private m_emptyImage As Bitmap
  Private m_Portal As Portal
  ''' <summary>
  ''' Set when the contents differ from the file (after a table load or a removal) and cleared by
  ''' Save.
  ''' </summary>
  Private m_Invalidated As Boolean

  Friend Sub New(ByVal Portal As Portal)
    Me.m_Portal = Portal
    ' Assigning m_app here is what connects the WithEvents handlers at the end of the class.
    Me.m_app = Portal.Application
    Me.m_Items = New List(Of ImageCacheItem)
    Me.m_RemovedItems = New List(Of ImageCacheItem)
    Me.m_ImageNames = New Dictionary(Of String, ImageCacheItem)(StringComparer.OrdinalIgnoreCase)
  End Sub

  Public ReadOnly Property CacheFileLoaded() As Boolean
    Get
      Return m_CacheFileLoaded
    End Get
  End Property

  ''' <summary>
  ''' An item with a duplicate name is still kept in m_Items and saved, but lookups by name always
  ''' reach the first item added.
  ''' </summary>
  Private Sub Add(ByVal img As ImageCacheItem)
    Me.m_Items.Add(img)
    If Not Me.m_ImageNames.ContainsKey(img.Name) Then
      Me.m_ImageNames.Add(img.Name, img)
    End If
  End Sub

  Public Function Exists(name As String) As Boolean
    Return Me.m_ImageNames.ContainsKey(name)
  End Function

  Public Function GetImage(name As String) As Bitmap
    Return GetImage(name, New Size(16, 16), MatchingRule.Resize)
  End Function

  Public Enum MatchingRule
    BestMatch
    Resize
    Exact
  End Enum

  Public Function GetImage(ByVal name As String, ByVal size As Size) As Bitmap
    Return GetImage(name, size, MatchingRule.Resize)
  End Function

  ''' <summary>
  ''' An empty or null name gives Nothing, not the placeholder. An unknown name gives the shared
  ''' placeholder. With rule Exact and no bitmap of the requested height, the item returns Nothing,
  ''' and that is passed through unchanged.
  ''' </summary>
  Public Function GetImage(ByVal name As String, ByVal size As Size, ByVal rule As MatchingRule) As Bitmap
    If String.IsNullOrEmpty(name) Then Return Nothing
    If Exists(name) Then
      Dim item As ImageCacheItem = Me.m_ImageNames(name)
      If item IsNot Nothing Then
        Return item.GetImage(size, rule)
      End If
    End If

    tsImageCache.TraceEvent(TraceEventType.Information, 0, "Image cache has no image entry for [{0}]", name)
    Return Me.GetEmptyImage()

  End Function

  Public Function GetIcon(name As String) As Icon
    Return GetIcon(name, New Size(16, 16), MatchingRule.Resize)
  End Function

  Public Function GetIcon(ByVal name As String, ByVal size As Size) As Icon
    Return GetIcon(name, size, MatchingRule.Resize)
  End Function

  ''' <summary>
  ''' Uses the same lookup as GetImage, but the item converts its chosen bitmap into an icon and
  ''' keeps it. A miss returns the shared placeholder icon.
  ''' </summary>
  Public Function GetIcon(ByVal name As String, ByVal size As Size, ByVal rule As MatchingRule) As Icon
    If String.IsNullOrEmpty(name) Then Return Nothing
    If Exists(name) Then
      Dim item As ImageCacheItem = Me.m_ImageNames(name)
      If item IsNot Nothing Then
        Return item.GetIcon(size, rule)
      End If
    End If

    tsImageCache.TraceEvent(TraceEventType.Information, 0, "Image cache has no icon entry for [{0}]", name)
    Return Me.GetEmptyIcon()
  End Function

  <DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True)>
  Public Shared Function DestroyIcon(hIcon As IntPtr) As Integer
  End Function

  ''' <summary>
  ''' Built once as a transparent 16x16 ARGB bitmap with a small white cross near the top-left
  ''' corner. The same instance is returned on every miss and is disposed only by Dispose.
  ''' </summary>
  Private Function GetEmptyImage() As Bitmap
    If Me.m_emptyImage Is Nothing Then
      Me.m_emptyImage = New Bitmap(16, 16, PixelFormat.Format32bppArgb)
      Dim g As Graphics = Graphics.FromImage(Me.m_emptyImage)
      g.DrawLine(Pens.White, 3, 3, 6, 6)
      g.DrawLine(Pens.White, 6, 3, 3, 6)
      g.Dispose()
    End If
    Return Me.m_emptyImage

  End Function

  ''' <summary>
  ''' Converted from the placeholder bitmap and cached the same way.
  ''' </summary>
  Private Function GetEmptyIcon() As Icon
    If Me.m_emptyIcon Is Nothing Then
      Dim img As Bitmap = Me.GetEmptyImage
      Me.m_emptyIcon = ConvertBitmapToIcon(img)
    End If
    Return Me.m_emptyIcon
  End Function

  ''' <summary>
  ''' Maps each distinct name to its BusinessSolutionGUID. This dictionary uses the default
  ''' case-sensitive comparer, so names that differ only in case appear separately. Among exact
  ''' duplicates, the first one wins.
  ''' </summary>
  Public Function GetImageNames() As IDictionary(Of String, String)
    Dim result As New Dictionary(Of String, String)
    For Each item In m_Items
      If Not result.ContainsKey(item.Name) Then
        result.Add(item.Name, item.BusinessSolutionGUID)
      End If
    Next
    Return result
  End Function

  Public Shared Function ConvertBitmapToIcon(ByVal img As Bitmap) As Icon
    Dim b As Icon = Nothing
    If img IsNot Nothing Then
      ' GetHicon creates an unmanaged icon handle, and Icon.FromHandle does not take ownership of
      ' it. Cloning yields an icon that does not depend on that handle, so both the temporary
      ' wrapper and the handle can be released.
      Dim resizedIconHandle As IntPtr = img.GetHicon()
      Dim incompleteIcon As Icon = Icon.FromHandle(resizedIconHandle)
      b = TryCast(incompleteIcon.Clone(), Icon)
      incompleteIcon.Dispose()
      ' user32 exists only on Windows.
      If Environment.OSVersion.Platform = PlatformID.Win32NT Then DestroyIcon(resizedIconHandle)
    End If
    Return b

  End Function


  Friend ReadOnly Property Filename As String
    Get
      ' UserPath is joined directly to the rest, so it must end with a separator for the file to
      ' land in its Cache subfolder.
      Return Me.m_Portal.UserPath & "Cache\" & "images.icache"
    End Get
  End Property

  Friend Sub Clear()
    tsImageCache.TraceEvent(TraceEventType.Verbose, 0, "Clearing image cache ....")

    ' Items are moved to m_RemovedItems rather than disposed, so images already returned to
    ' callers remain valid.
    For i As Integer = 0 To Me.m_Items.Count - 1
      Me.m_RemovedItems.Add(Me.m_Items(i))
    Next
    Me.m_Items.Clear()
    Me.m_ImageNames.Clear()

  End Sub

  Friend Sub SaveIfInvalid()
    If Not Me.m_Invalidated Then Return
    Me.Save()
  End Sub

  ''' <summary>
  ''' The file layout is an Int32 version, an Int32 item count, then each item as written by
  ''' WriteToStream. Any existing file is deleted and created anew rather than overwritten in place.
  ''' </summary>
  Private Sub Save()
    tsImageCache.TraceEvent(TraceEventType.Verbose, 0, "Saving image cache .... Cache contains [{0}] items.", Me.m_Items.Count)
    If System.IO.File.Exists(Filename) Then
      System.IO.File.Delete(Filename)
    End If

    Using fs As New System.IO.FileStream(Filename, IO.FileMode.Create)
      Using bw As New System.IO.BinaryWriter(fs)
        bw.Write(ImageCacheFileVersion)
        bw.Write(Me.m_Items.Count)
        For Each item In Me.m_Items
          item.WriteToStream(bw)
        Next
      End Using
    End Using

    Me.m_Invalidated = False

  End Sub

  Friend Sub Load()
    ' Starting from an empty cache means a missing, outdated or unreadable file leaves no stale
    ' items behind.
    Me.Clear()
    If System.IO.File.Exists(Filename) Then
      Using br As New IO.BinaryReader(New IO.FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read))
        Try
          Dim i As Integer = br.ReadInt32
          ' On a version mismatch the file is deleted and the method returns with no items and
          ' CacheFileLoaded unchanged.
          If i <> ImageCacheFileVersion Then
            br.Close()
            System.IO.File.Delete(Filename)
            Return
          End If
          Dim count As Integer = br.ReadInt32
          tsImageCache.TraceEvent(TraceEventType.Verbose, 0, "Loading image cache from file.... The file contains [{0}] items.", count)
          For dummy As Integer = 0 To count - 1
            Dim item As New ImageCacheItem
            item.ReadFromStream(br)
            Me.Add(item)
          Next

          Me.m_CacheFileLoaded = True

        Catch ex As Exception
          ' Any read error, such as a truncated file, discards everything read so far and deletes
          ' the file, so the next load does not meet the same bad data.
          tsImageCache.TraceEvent(TraceEventType.Error, 1, "Failed to load image cache: {0}. The cache file will be deleted", ex.Message)
          Me.Clear()
          Me.m_CacheFileLoaded = False
          Try
            br.Close()
            System.IO.File.Delete(Filename)
          Catch
            tsImageCache.TraceEvent(TraceEventType.Error, 1, "Failed to delete image cache file")
          End Try
        End Try
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Appends one item per row to whatever is already cached; it does not clear first. Progress is
  ''' reported before each row, so with 4 rows the bar reads 25, 50, 75 and 100. Errors from
  ''' ReadFromTable propagate, while errors from Add are only traced. The cache is marked dirty so
  ''' SaveIfInvalid writes the result.
  ''' </summary>
  Public Sub LoadFromTable(ByVal t As Tools.Table, ByVal prog As IProgressBarProvider)
    Dim count As Integer = t.RowCount
    tsImageCache.TraceEvent(TraceEventType.Verbose, 0, "Loading image cache from table.... The table contains [{0}] items.", count)
    Dim i As Integer = 0
    While i < count
      If prog IsNot Nothing Then
        prog.ProgressBarPercent = 100 * ((i + 1) / count)
      End If
      Dim item As New ImageCacheItem
      item.ReadFromTable(t, i)
      i += 1
      Try
        Me.Add(item)
      Catch ex As Exception
        tsImageCache.TraceEvent(TraceEventType.Error, 1, "Failed to load image(s) from table: {0}", ex.Message)
      End Try

    End While
    Me.m_Invalidated = True
  End Sub


#Region "Cache item class"
  ''' <summary>
  ''' Holds one named image with all its bitmap variants. Icons are produced from those bitmaps on
  ''' demand.
  ''' </summary>
  Private Class ImageCacheItem
    Implements IDisposable

    Private m_Disposed As Boolean

    Public ID As Int64
    Public BusinessSolutionGUID As String
    Public Name As String
    Private m_Images() As Bitmap
    Private m_Icons() As Icon

    Public Sub New()
      ' Starts with zero-length arrays so GetImage and GetIcon can loop over a fresh item without
      ' null checks.
      Me.m_Images = New Bitmap(-1) {}
      Me.m_Icons = New Icon(-1) {}
    End Sub

    ''' <summary>
    ''' Picks the bitmap whose height is closest to the requested height; width is ignored, and on a
    ''' tie the earlier bitmap wins. Example: with heights 16 and 32 and a request for 24, both
    ''' differ by 8, so the 16 is chosen. With Resize it is scaled to the full requested size and
    ''' appended, so the next request for 24 matches with a difference of 0. BestMatch returns the
    ''' 16 as it is, and Exact returns Nothing. An item without bitmaps returns Nothing.
    ''' </summary>
    Public Function GetImage(ByVal size As Size, ByVal rule As MatchingRule) As Bitmap

      Dim result As Bitmap = Nothing
      If Me.m_Images IsNot Nothing AndAlso Me.m_Images.Length > 0 Then
        Dim diff As Integer = Integer.MaxValue
        For i As Integer = 0 To Me.m_Images.Length - 1
          Dim i_diff As Integer = Math.Abs(Me.m_Images(i).Size.Height - size.Height)
          If i_diff < diff Then
            diff = i_diff
            result = Me.m_Images(i)
          End If
        Next
        If diff > 0 Then
          If rule = MatchingRule.Resize Then
            Dim bmp As New Bitmap(size.Width, size.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
              g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
              g.DrawImage(result, 0, 0, size.Width, size.Height)
            End Using

            ' Appended variants also end up in the cache file, because WriteImages writes every
            ' bitmap in the array.
            ReDim Preserve Me.m_Images(Me.m_Images.Length)
            Me.m_Images(Me.m_Images.Length - 1) = bmp
            result = bmp
          ElseIf rule = MatchingRule.Exact Then
            Return Nothing
          End If
        End If
      End If
      Return result
    End Function

    ''' <summary>
    ''' Reuses an icon whose size equals the chosen bitmap's size, taking the last such match in the
    ''' array. Otherwise it converts the bitmap and appends the new icon.
    ''' </summary>
    Public Function GetIcon(ByVal size As Size, ByVal rule As MatchingRule) As Icon
      Dim result As Icon = Nothing
      Dim img As Bitmap = Me.GetImage(size, rule)
      If img IsNot Nothing Then
        For i As Integer = 0 To Me.m_Icons.Length - 1
          If Me.m_Icons(i).Size = img.Size Then
            result = Me.m_Icons(i)
          End If
        Next
        If result Is Nothing Then
          result = ConvertBitmapToIcon(img)
          ReDim Preserve Me.m_Icons(Me.m_Icons.Length)
          Me.m_Icons(Me.m_Icons.Length - 1) = result
        End If
      End If
      Return result
    End Function


    ''' <summary>
    ''' Reads row i of the image table. ImageData.GetImages splits the picture bytes into one or
    ''' more images. If that call fails, the error is logged and the item keeps no bitmaps instead
    ''' of aborting the load.
    ''' </summary>
    Public Sub ReadFromTable(ByVal t As Tools.Table, ByVal i As Integer)
      Me.ID = CLng(t.GetValue(i, "Image_ID"))
      Me.BusinessSolutionGUID = CStr(t.GetValue(i, "Image_BusinessSolution_Guid"))
      Me.Name = CStr(t.GetValue(i, "Image_Name"))

      Me.m_Images = New Bitmap(-1) {}
      Dim imageBytes As Byte() = CType(t.GetValue(i, "Image_Picture"), Byte())

      Dim imgList As List(Of BusinessObjects.ImageData) = Nothing
      Try
        imgList = BusinessObjects.ImageData.GetImages(imageBytes, CStr(t.GetValue(i, "Image_FileType")))
      Catch ex As Exception
        imgList = Nothing
        Portal.CurrentInstance.Trace.Log($"Failed to load image data for image {Name} due to an error: {ex.Message}", Me)
      End Try
      If imgList IsNot Nothing Then
        For Each currentImg As BusinessObjects.ImageData In imgList
          ' Entries with the ico extension are read as icons and converted to bitmaps; all others
          ' are decoded as ordinary images.
          If String.Compare(currentImg.FileExtension, "ico", StringComparison.OrdinalIgnoreCase) = 0 Then
            Using ms As New MemoryStream(currentImg.Data)
              Using icn As New Icon(ms)
                ReDim Preserve Me.m_Images(Me.m_Images.Length)
                Me.m_Images(Me.m_Images.Length - 1) = icn.ToBitmap
              End Using
            End Using
          Else
            ReDim Preserve Me.m_Images(Me.m_Images.Length)
            Using ms As New MemoryStream(currentImg.Data)
              Using currentImgObj As Bitmap = CType(Bitmap.FromStream(ms), Bitmap)
                ' Copying into a new Bitmap detaches it from the MemoryStream, which GDI+ would
                ' otherwise need to keep open for as long as the bitmap lives.
                Me.m_Images(Me.m_Images.Length - 1) = New Bitmap(currentImgObj)
              End Using
            End Using
          End If
        Next
      End If
    End Sub

    ''' <summary>
    ''' Must read fields in exactly the order WriteToStream writes them: the Int64 ID, the
    ''' length-prefixed GUID and name strings, then the images.
    ''' </summary>
    Public Sub ReadFromStream(ByVal br As System.IO.BinaryReader)
      Me.ID = br.ReadInt64
      Me.BusinessSolutionGUID = br.ReadString
      Me.Name = br.ReadString
      Me.ReadImages(br)
    End Sub

    Public Sub WriteToStream(ByVal bw As IO.BinaryWriter)
      bw.Write(Me.ID)
      bw.Write(Me.BusinessSolutionGUID)
      ' In Visual Basic a Nothing string compares equal to an empty string, so a missing name is
      ' written as an empty string.
      If Me.Name = "" Then
        bw.Write("")
      Else
        bw.Write(Me.Name)
      End If
      Me.WriteImages(bw)
    End Sub

    ''' <summary>
    ''' The image count is a single byte. Each image is an Int32 length followed by that many
    ''' encoded bytes.
    ''' </summary>
    Public Sub ReadImages(ByVal br As System.IO.BinaryReader)
      Dim imgCount As Integer = br.ReadByte
      If imgCount > 0 Then
        ReDim Me.m_Images(imgCount - 1)
        For imageIndex As Integer = 0 To Me.m_Images.Length - 1
          Dim length As Integer = br.ReadInt32
          Dim imgBytes As Byte() = br.ReadBytes(length)
          Using ms As New IO.MemoryStream(imgBytes)
            Using bmp As Bitmap = CType(Bitmap.FromStream(ms), Bitmap)

              Me.m_Images(imageIndex) = New Bitmap(bmp)

            End Using
          End Using
        Next
      End If
    End Sub

    Public Sub WriteImages(ByVal bw As IO.BinaryWriter)
      If Me.m_Images Is Nothing OrElse Me.m_Images.Length = 0 Then
        bw.Write(CType(0, Byte))
      Else
        ' Bitmaps are re-encoded as PNG, so the stored format may differ from the source data. The
        ' count is cast to a byte to match ReadImages.
        bw.Write(CType(Me.m_Images.Length, Byte))
        For imageIndex As Integer = 0 To Me.m_Images.Length - 1
          Using ms As New IO.MemoryStream
            Me.m_Images(imageIndex).Save(ms, Imaging.ImageFormat.Png)
            Dim b() As Byte = ms.ToArray
            bw.Write(b.Length)
            bw.Write(b)
          End Using
        Next
      End If

    End Sub


#Region "IDisposable Support"

    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Releases every bitmap and icon held by the item, including resized variants and generated
    ''' icons, and drops both arrays.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)
      If Not Me.m_Disposed Then

        If Me.m_Images IsNot Nothing Then
          For i As Integer = 0 To Me.m_Images.Length - 1
            If Me.m_Images(i) IsNot Nothing Then
              Me.m_Images(i).Dispose()
            End If
          Next
          Me.m_Images = Nothing
        End If
        If Me.m_Icons IsNot Nothing Then
          For i As Integer = 0 To Me.m_Icons.Length - 1
            Me.m_Icons(i).Dispose()
          Next
          Me.m_Icons = Nothing
        End If
      End If
    End Sub
#End Region

  End Class

#End Region

  Private Shared ReadOnly tsImageCache As New TraceSource("Portal.Cache.Images")

  ''' <summary>
  ''' Disposes both live and removed items as well as the placeholders. Setting m_app to Nothing
  ''' detaches the WithEvents handlers, so no further item events reach this cache.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose

    For Each item In Me.m_Items
      item.Dispose()
    Next
    Me.m_Items.Clear()
    Me.m_ImageNames.Clear()
    For Each item In Me.m_RemovedItems
      item.Dispose()
    Next
    Me.m_RemovedItems.Clear()
    If Me.m_emptyIcon IsNot Nothing Then
      Me.m_emptyIcon.Dispose()
    End If
    If Me.m_emptyImage IsNot Nothing Then
      Me.m_emptyImage.Dispose()
    End If
    Me.m_app = Nothing
    Me.m_Portal = Nothing
  End Sub

  Private WithEvents m_app As Application


  ''' <summary>
  ''' Removes every item with this ID, not just the first. The index advances only when nothing was
  ''' removed, because RemoveAt shifts the next item into the same slot. The name mapping is dropped
  ''' only if it points at this very item. Removed items are parked for disposal and the cache is
  ''' marked dirty.
  ''' </summary>
  Private Sub RemoveCacheItem(ByVal itemId As Long)
    tsImageCache.TraceEvent(TraceEventType.Verbose, 0, "Removing image from cache.... Image id [{0}].", itemId)

    Dim count As Integer = Me.m_Items.Count
    Dim index As Integer = 0
    While index < count
      If Me.m_Items(index).ID = itemId Then
        Dim item As ImageCacheItem = Me.m_Items(index)
        If Me.m_ImageNames.ContainsKey(item.Name) AndAlso ReferenceEquals(item, Me.m_ImageNames(item.Name)) Then
          Me.m_ImageNames.Remove(item.Name)
        End If
        Me.m_Items.RemoveAt(index)
        Me.m_RemovedItems.Add(item)
        Me.m_Invalidated = True
        count -= 1
      Else
        index += 1
      End If
    End While
  End Sub

  ''' <summary>
  ''' Re-reads one image row by ID. Old entries are replaced only when the row exists; if it is
  ''' gone, the cache stays as it was. Creation and update both come here, so a new image is simply
  ''' added.
  ''' </summary>
  Private Sub UpdateCacheItem(ByVal itemId As Long)
    tsImageCache.TraceEvent(TraceEventType.Verbose, 0, "Updating image in cache.... Image id [{0}].", itemId)

    Dim query As String = "SELECT Image_ID, Image_Name, Image_BusinessSolution_Guid, Image_FileType, Image_Picture "
    query &= "FROM tbw2Images WHERE Image_ID = " & itemId

    Dim t As Tools.Table = Me.m_Portal.GetTableNoCacheUpdate(query)
    If t.RowCount > 0 Then
      Me.RemoveCacheItem(itemId)
      ' No progress provider is passed for a single row.
      Me.LoadFromTable(t, Nothing)
    End If
  End Sub

  ''' <summary>
  ''' Reacts only to events for the business object type with this fixed GUID; events for all other
  ''' types are ignored.
  ''' </summary>
  Private Sub app_ItemDelete(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_app.ItemDelete
    If boi.GUID = "667ccc9e-fa23-4c67-9a15-207d7dd111ed" Then
      Me.RemoveCacheItem(ItemID)
    End If
  End Sub

  Private Sub m_app_ItemUpdated(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_app.ItemUpdated
    If boi.GUID = "667ccc9e-fa23-4c67-9a15-207d7dd111ed" Then
      Me.UpdateCacheItem(ItemID)
    End If
  End Sub

  ''' <summary>
  ''' Creation goes through the same re-query as an update.
  ''' </summary>
  Private Sub m_app_ItemCreated(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_app.ItemCreated
    If boi.GUID = "667ccc9e-fa23-4c67-9a15-207d7dd111ed" Then
      Me.UpdateCacheItem(ItemID)
    End If
  End Sub
End Class
