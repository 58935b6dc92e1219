Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Tools

    ''' <summary>
    ''' Converts pictures between the three forms the formatted text uses: an &lt;img&gt; tag of the
    ''' BW2 HTML (inline PNG as Base64, or a reference to a stored document), the RTF picture group
    ''' of a rich text box, and an Image.
    ''' </summary>
    Public NotInheritable Class ImageTools

        Private Sub New()
        End Sub

        Private Shared ReadOnly ImgTag As New Regex("<img\s+width=""(?<width>\d+)""\s+height=""(?<height>\d+)""\s+(?<type>inline|documentGUID)=""(?<data>[^""]*)""\s*/>", RegexOptions.IgnoreCase)

        ''' <summary>
        ''' The &lt;img&gt; tag for an image shown at size: width, height and the picture as inline
        ''' Base64 PNG.
        ''' </summary>
        Public Shared Function ToHtmlImage(ByVal img As Image, ByVal size As Size) As String
            If img Is Nothing Then Throw New ArgumentNullException(NameOf(img))
            Dim data As String
            Using ms As New MemoryStream()
                img.Save(ms, ImageFormat.Png)
                data = Convert.ToBase64String(ms.ToArray())
            End Using
            Return "<img width=""" & size.Width.ToString(CultureInfo.InvariantCulture) & """ height=""" & size.Height.ToString(CultureInfo.InvariantCulture) & """ inline=""" & data & """/>"
        End Function

        ''' <summary>
        ''' Reads an &lt;img&gt; tag written by ToHtmlImage (or one referring to a document). size
        ''' gets the tag's width and height. An inline picture is decoded; for a document reference
        ''' DocumentGUID gets the GUID and an empty picture of the tag's size stands in for it.
        ''' Returns Nothing for a tag that cannot be read.
        ''' </summary>
        Public Shared Function FromHtmlImage(ByVal html As String, ByRef size As Size, ByRef DocumentGUID As String) As Image
            If String.IsNullOrEmpty(html) Then Return Nothing
            Dim m As Match = ImgTag.Match(html)
            If Not m.Success Then Return Nothing
            size = New Size(Integer.Parse(m.Groups("width").Value, CultureInfo.InvariantCulture), Integer.Parse(m.Groups("height").Value, CultureInfo.InvariantCulture))
            Dim data As String = m.Groups("data").Value
            Try
                If String.Equals(m.Groups("type").Value, "documentGUID", StringComparison.OrdinalIgnoreCase) Then
                    DocumentGUID = data
                    Return New Bitmap(Math.Max(1, size.Width), Math.Max(1, size.Height))
                End If
                Dim bytes As Byte() = Convert.FromBase64String(data)
                Using ms As New MemoryStream(bytes)
                    ' A copy is returned, so the image does not depend on the stream.
                    Using loaded As Image = Image.FromStream(ms)
                        Return New Bitmap(loaded)
                    End Using
                End Using
            Catch ex As FormatException
                Return Nothing
            Catch ex As ArgumentException
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The RTF picture group ({\pict\pngblip ...}) of the image, to be shown at size (pixels at
        ''' 96 dpi; the goal size is written in twips).
        ''' </summary>
        Public Shared Function ToRtfImage(ByVal img As Image, ByVal size As Size) As String
            If img Is Nothing Then Throw New ArgumentNullException(NameOf(img))
            If size.Width <= 0 OrElse size.Height <= 0 Then size = img.Size
            Dim bytes As Byte()
            Using ms As New MemoryStream()
                img.Save(ms, ImageFormat.Png)
                bytes = ms.ToArray()
            End Using
            Dim sb As New StringBuilder()
            sb.Append("{\rtf1{\pict\pngblip")
            sb.Append("\picw").Append(img.Width.ToString(CultureInfo.InvariantCulture))
            sb.Append("\pich").Append(img.Height.ToString(CultureInfo.InvariantCulture))
            sb.Append("\picwgoal").Append((size.Width * 15).ToString(CultureInfo.InvariantCulture))
            sb.Append("\pichgoal").Append((size.Height * 15).ToString(CultureInfo.InvariantCulture))
            sb.Append(" ")
            For Each b As Byte In bytes
                sb.Append(b.ToString("x2", CultureInfo.InvariantCulture))
            Next
            sb.Append("}}")
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' A hash of the picture data of the first picture group in rtf (hex digits only, case and
        ''' line breaks ignored), so the same picture gives the same number however the RTF around
        ''' it is written. Without a picture the hash of the whole text is returned.
        ''' </summary>
        Public Shared Function GetMetafileHashCode(ByVal rtf As String) As Integer
            If rtf Is Nothing Then Return 0
            Dim data As String = rtf
            Dim start As Integer = rtf.IndexOf("\pict", StringComparison.Ordinal)
            If start >= 0 Then
                Dim i As Integer = start
                ' Skip the control words of the group; the data starts after the last one.
                Dim m As Match = Regex.Match(rtf.Substring(start), "^(\\[a-z]+-?\d*\s?)+")
                If m.Success Then i = start + m.Length
                Dim endIx As Integer = rtf.IndexOf("}"c, i)
                data = If(endIx > i, rtf.Substring(i, endIx - i), rtf.Substring(i))
            End If
            Dim hex As New StringBuilder(data.Length)
            For Each c As Char In data
                If Uri.IsHexDigit(c) Then hex.Append(Char.ToLowerInvariant(c))
            Next
            ' A stable hash (FNV-1a), independent of the runtime's string hashing.
            Dim h As ULong = 2166136261UL
            For Each c As Char In hex.ToString()
                h = ((h Xor CULng(AscW(c))) * 16777619UL) And &HFFFFFFFFUL
            Next
            Return CInt(h And &H7FFFFFFFUL)
        End Function

        ''' <summary>
        ''' The size in pixels at which the first picture of rtf is shown: its goal size (twips)
        ''' converted with xDpi and yDpi, else its own size. Empty when rtf has no picture.
        ''' </summary>
        Public Shared Function GetRtfImageSize(ByVal rtf As String, ByVal xDpi As Single, ByVal yDpi As Single) As Size
            If rtf Is Nothing Then Return Size.Empty
            Dim wGoal As Match = Regex.Match(rtf, "\\picwgoal(\d+)")
            Dim hGoal As Match = Regex.Match(rtf, "\\pichgoal(\d+)")
            If wGoal.Success AndAlso hGoal.Success Then
                Return New Size(CInt(Math.Round(Integer.Parse(wGoal.Groups(1).Value, CultureInfo.InvariantCulture) * xDpi / 1440.0)),
                                CInt(Math.Round(Integer.Parse(hGoal.Groups(1).Value, CultureInfo.InvariantCulture) * yDpi / 1440.0)))
            End If
            Dim w As Match = Regex.Match(rtf, "\\picw(\d+)")
            Dim h As Match = Regex.Match(rtf, "\\pich(\d+)")
            If w.Success AndAlso h.Success Then
                Return New Size(Integer.Parse(w.Groups(1).Value, CultureInfo.InvariantCulture), Integer.Parse(h.Groups(1).Value, CultureInfo.InvariantCulture))
            End If
            Return Size.Empty
        End Function

    End Class

End Namespace
