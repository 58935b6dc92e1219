' Stores one or more images in a single byte-array property and lets the user add, remove and
' export them through a tree grid. ImageData holds one image's bytes, extension and pixel size. It
' converts between a list of images and one byte array: a four-byte marker, a one-byte count, then
' for each image a length-prefixed ASCII extension and a length-prefixed data block. Arrays
' without the marker are read as one plain image. ImageObject parses Image_Picture into m_Images
' on creation, serializes the whole list back after every add or delete, and gives the grid a
' table whose ID column is the list index.
Imports System.IO
Imports System.Windows.Forms

Namespace BusinessObjects

	''' <summary>Represents an image data</summary>
	Public Class ImageData
		Public ReadOnly Property FileExtension As String
			Get
				Return m_FileExtension
			End Get
		End Property
		Public ReadOnly Property Data As Byte()
			Get
				Return m_Data
			End Get
		End Property
		Public ReadOnly Property FileSize As Integer
			Get
				Return m_Data.Length
			End Get
		End Property
		Public ReadOnly Property ImageSize As System.Drawing.Size
			Get
				Return m_Size
			End Get
		End Property
		''' <summary>Reads the file from the disk to the instance</summary>
		''' <param name="fileName">Name of the file to load</param>
		Public Sub Read(ByVal fileName As String)
			' GetExtension keeps the leading dot, for example ".png", and that form is later used
			' as-is in the save filter.
			m_FileExtension = IO.Path.GetExtension(fileName)
			Using fs As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read)
				Dim Bytes(CInt(fs.Length - 1)) As Byte
				fs.Read(Bytes, 0, Bytes.Length)
				fs.Close()
				' Decoding with validation makes a file that is not an image throw here, before
				' m_Data is assigned; only the width and height are kept.
				Using img As System.Drawing.Image = System.Drawing.Image.FromStream(New MemoryStream(Bytes), True)
					m_Size = New System.Drawing.Size(img.Width, img.Height)
				End Using
				m_Data = Bytes
			End Using
		End Sub
		''' <summary>Reads the instance from a stream</summary>
		''' <param name="br">Stream from which to read</param>
		Public Sub Read(ByVal br As BinaryReader)
			' The extension length is a single byte, so the extension holds at most 255 ASCII
			' bytes.
			Dim iLen As Byte = br.ReadByte
			Dim iBytes() As Byte = br.ReadBytes(iLen)
			m_FileExtension = System.Text.Encoding.ASCII.GetString(iBytes)
			' BinaryReader reads this Int32 little-endian, matching what BinaryWriter emits in
			' Write.
			Dim DataLen As Integer = br.ReadInt32
			m_Data = br.ReadBytes(DataLen)
			Using img As System.Drawing.Image = System.Drawing.Image.FromStream(New MemoryStream(m_Data), True)
				m_Size = New System.Drawing.Size(img.Width, img.Height)
			End Using

		End Sub
		''' <summary>
		''' Writes the layout Read(BinaryReader) expects. For ".png" with 1000 data bytes, it writes
		''' 4, the four ASCII bytes, 1000 as four bytes, and then the data.
		''' </summary>
		Public Sub Write(ByVal bw As BinaryWriter)
			Dim iBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(m_FileExtension)
			bw.Write(CByte(iBytes.Length))
			bw.Write(iBytes)
			bw.Write(m_Data.Length)
			bw.Write(m_Data)
		End Sub
		Private m_FileExtension As String
		Private m_Size As System.Drawing.Size
		Private m_Data As Byte()

		''' <summary>Gets the image data</summary>
		''' <param name="bytes">Bytes from which to load images</param>
		''' <param name="defaultFileExtension">Default file extension = used if no file extension was specified</param>
		''' <returns>List(Of ImageData)</returns>
		''' <remarks>Gets the image data from a bytes array. The funtion handles both single and multi images</remarks>
		Public Shared Function GetImages(ByVal bytes() As Byte, ByVal defaultFileExtension As String) As List(Of ImageData)
			Dim images As New List(Of ImageData)
			If bytes Is Nothing Then Return images
			Dim MultiImage As Boolean = False
			' Only arrays longer than four bytes are checked; shorter arrays, and arrays whose
			' first four bytes differ from the marker, are treated as one plain image.
			If bytes.Length > 4 Then
				Dim I As Integer = 0
				While I < ImageSequenceHeader.Length
					If bytes(I) <> ImageSequenceHeader(I) Then Exit While
					I = I + 1
				End While
				If I = ImageSequenceHeader.Length Then MultiImage = True
			End If
			If MultiImage Then
				Using br As New System.IO.BinaryReader(New MemoryStream(bytes))
					br.ReadBytes(ImageSequenceHeader.Length)
					' The count byte minus one is the loop's upper bound: a count of 3 gives I =
					' 0..2, and a count of 0 gives -1 and reads nothing.
					Dim imgCount As Integer = br.ReadByte - 1
					For I As Integer = 0 To imgCount
						Dim img As New ImageData
						img.Read(br)
						images.Add(img)
					Next
				End Using
			Else
				Dim img As New ImageData
				' A plain image takes the whole array and defaultFileExtension, since its bytes
				' carry no extension.
				img.m_Data = bytes
				Using oImg As System.Drawing.Image = System.Drawing.Image.FromStream(New MemoryStream(img.m_Data), True)
					img.m_Size = New System.Drawing.Size(oImg.Width, oImg.Height)
				End Using
				img.m_FileExtension = defaultFileExtension
				images.Add(img)
			End If
			Return images
		End Function

		Private Shared ReadOnly ImageSequenceHeader() As Byte = {&HFF, &HF0, &HF, 0}
		''' <summary>Gets the bytes from a list of images</summary>
		''' <param name="images">List(Of ImageData)</param>
		''' <returns>Bytes()</returns>
		Public Shared Function GetBytes(ByVal images As List(Of ImageData)) As Byte()
			Dim iBytes() As Byte = Nothing
			Using ms As New IO.MemoryStream
				Using bw As New BinaryWriter(ms)
					' Always writes the multi-image form, even for one image, so a plain-image
					' value is converted as soon as the list is saved again.
					bw.Write(ImageSequenceHeader)
					' The count occupies one byte, so the format holds 0 to 255 images.
					bw.Write(CByte(images.Count))
					For Each img In images
						img.Write(bw)
					Next
				End Using
				ms.Flush()
				iBytes = ms.GetBuffer
			End Using
			Return iBytes
		End Function
	End Class

	Public Class ImageObject
		Inherits BusinessItem

		Public Sub New()
			MyBase.New()
			' Starts empty so that new items, which skip parsing in OnCreate, can still add
			' images.
			m_Images = New List(Of ImageData)
		End Sub

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			' Only saved items (ID <> 0) are parsed from Image_Picture.
			If ID <> 0 Then ParseImageProperty()

		End Sub

		Private m_Images As List(Of ImageData)

		Private Sub ParseImageProperty()
			Dim bytes() As Byte = CType(Properties.Item("Image_Picture").Value, Byte())
			' Image_FileType supplies the extension used when the property holds a single plain
			' image.
			m_Images = ImageData.GetImages(bytes, CStr(Properties.Item("Image_FileType").Value))
		End Sub

		Private Sub UpdateImageProperty()
			Properties.Item("Image_Picture").Value = ImageData.GetBytes(m_Images)
		End Sub

		Private Function GetImageDataTable() As Tools.Table
			Dim tb As New Tools.Table
			tb.Columns.Add("ImageData_ID", BW2Global.DataTypeEnum.tInteger)
			tb.Columns.Add("ImageData_Height", BW2Global.DataTypeEnum.tLong)
			tb.Columns.Add("ImageData_Width", BW2Global.DataTypeEnum.tLong)
			tb.Columns.Add("ImageData_Extension", BW2Global.DataTypeEnum.tString)
			tb.Columns.Add("ImageData_FileSize", BW2Global.DataTypeEnum.tLong)
			tb.Rows.Add(m_Images.Count)
			For I As Integer = 0 To m_Images.Count - 1
				tb.SetValue(I, "ImageData_ID", I)
				tb.SetValue(I, "ImageData_Height", m_Images(I).ImageSize.Height)
				tb.SetValue(I, "ImageData_Width", m_Images(I).ImageSize.Width)
				tb.SetValue(I, "ImageData_Extension", m_Images(I).FileExtension)
				tb.SetValue(I, "ImageData_FileSize", m_Images(I).FileSize)
			Next
			Return tb
		End Function

		Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
			MyBase.OnControlEvent(sender, e)
			If sender.Name = "TGImageData" Then
				If e.Name = "RefreshingData" Then
					DirectCast(e, Controls.TreeGrid.RefreshingData).Table = GetImageDataTable()
				ElseIf e.Name = "AfterRefreshingData" Then
					With DirectCast(sender, Controls.TreeGrid)
						If .InnerTable IsNot Nothing Then
							Dim l() As String = {"ImageData_ID", "ImageData_Height", "ImageData_Width", "ImageData_Extension", _
												 "ImageData_FileSize"}
							For Each w As String In l
								' Columns are added only when missing, so repeated refreshes do
								' not duplicate them.
								If Not .Columns.Exists(w) Then .Columns.Add(w, "", "Medium", "", False, True, True)
							Next
							If String.CompareOrdinal(.IDColumn, "ImageData_ID") <> 0 Then
								.SetIDColumn("ImageData_ID")
							End If
						End If
					End With
				ElseIf e.Name = "MenuItem.NewItem" Then
					e.Handled = True
					Dim ofd As New OpenFileDialog
					With ofd
						.AddExtension = True
						.CheckFileExists = True
						.CheckPathExists = True
						.DereferenceLinks = True
						.Filter = "Image Files(*.PNG;*.ICO;*.BMP;*.JPG;*.GIF)|" & "*.PNG;*.ICO;*.BMP;*.JPG;*.GIF|" & "All files (*.*)|*.*"
					End With
					If ofd.ShowDialog = DialogResult.OK Then
						' The file is read and the property rewritten inside ExecuteAsInteractive;
						' a file that cannot be decoded throws from Read before the list changes.
						ExecuteAsInteractive(Of IInteractive)(
							Sub(i)
								Dim img As New ImageData
								img.Read(ofd.FileName)
								m_Images.Add(img)
								UpdateImageProperty()
								DirectCast(sender, Controls.TreeGrid).RefreshData()
							End Sub, Nothing)
					End If
				ElseIf e.Name = "MenuItem.DeleteItem" Then
					e.Handled = True
					With DirectCast(sender, Controls.TreeGrid)
						' The range check covers the case of no valid selection; after removal,
						' the refresh renumbers IDs from the new indices.
						If .SelectedItemID >= 0 AndAlso .SelectedItemID < m_Images.Count Then
							m_Images.RemoveAt(CInt(.SelectedItemID))
							UpdateImageProperty()
							.RefreshData()
						End If
					End With
				ElseIf e.Name = "MenuItem.OpenItem" Then
					e.Handled = True
					With DirectCast(sender, Controls.TreeGrid)
						If .SelectedItemID >= 0 AndAlso .SelectedItemID < m_Images.Count Then
							Dim img As ImageData = m_Images.Item(CInt(.SelectedItemID))
							Dim fileName As String = CStr(Properties("Image_Name").Value)
							Dim sfd As New SaveFileDialog
							With sfd
								.AddExtension = True
								' The filter reuses the stored extension, so ".jpg" gives
								' "*.jpg|*.jpg", and the suggested file name comes from
								' Image_Name.
								.Filter = "*" & img.FileExtension & "|" & "*" & img.FileExtension
								.CheckPathExists = True
								.DereferenceLinks = True
								.FileName = fileName
								.DefaultExt = img.FileExtension
							End With
							If sfd.ShowDialog = DialogResult.OK Then
								ExecuteAsInteractive(Of IInteractive)(
									Sub(i)
										' FileMode.Create replaces any existing file, and only the
										' raw image bytes are written, without the extension
										' prefix.
										Using iw As New BinaryWriter(New FileStream(sfd.FileName, FileMode.Create, FileAccess.Write))
											iw.Write(img.Data)
										End Using
									End Sub, Nothing)
							End If
						End If
					End With
				End If
			End If
		End Sub

	End Class

End Namespace
