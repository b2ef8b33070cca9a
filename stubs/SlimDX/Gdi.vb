' Stand-in for SlimDX, the DirectX 9 wrapper, which cannot be had here: the GDI+ helpers
' behind it. Every texture and surface is a System.Drawing.Bitmap (32bpp ARGB); these
' routines make, decode, encode, fill and copy such bitmaps. All bitmap work takes one
' lock, as GDI+ bitmaps may not be used by two threads at once.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Namespace SlimDX

    Friend Module Gdi

        Friend ReadOnly Gate As New Object()

        Friend Function NewBitmap(width As Integer, height As Integer) As Bitmap
            Return New Bitmap(Math.Max(1, width), Math.Max(1, height), PixelFormat.Format32bppArgb)
        End Function

        ''' <summary>
        ''' Reads an image from the rest of the stream. Width and height above 0 resize it;
        ''' otherwise the image keeps its own size.
        ''' </summary>
        Friend Function Decode(stream As Stream, width As Integer, height As Integer) As Bitmap
            Dim bytes As Byte()
            Using ms As New MemoryStream()
                stream.CopyTo(ms)
                bytes = ms.ToArray()
            End Using
            SyncLock Gate
                ' GDI+ under mono drops the alpha of 32-bit BMPs, which the game writes for
                ' its own textures, so those are read here.
                Dim bmp As Bitmap = ReadBmp32(bytes)
                If bmp Is Nothing Then
                    Using ms As New MemoryStream(bytes), img As Image = Image.FromStream(ms)
                        bmp = NewBitmap(img.Width, img.Height)
                        Copy(img, New Rectangle(0, 0, img.Width, img.Height), bmp, New Rectangle(0, 0, img.Width, img.Height))
                    End Using
                End If
                If width > 0 AndAlso height > 0 AndAlso (width <> bmp.Width OrElse height <> bmp.Height) Then
                    Dim sized As Bitmap = NewBitmap(width, height)
                    Copy(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height), sized, New Rectangle(0, 0, width, height))
                    bmp.Dispose()
                    bmp = sized
                End If
                Return bmp
            End SyncLock
        End Function

        ''' <summary>An uncompressed 32-bit BMP with its alpha bytes, or Nothing for anything else.</summary>
        Private Function ReadBmp32(b As Byte()) As Bitmap
            If b.Length < 54 OrElse b(0) <> 66 OrElse b(1) <> 77 Then Return Nothing
            Dim offset As Integer = BitConverter.ToInt32(b, 10)
            Dim headerSize As Integer = BitConverter.ToInt32(b, 14)
            Dim w As Integer = BitConverter.ToInt32(b, 18)
            Dim h As Integer = BitConverter.ToInt32(b, 22)
            Dim bpp As Integer = BitConverter.ToInt16(b, 28)
            Dim compression As Integer = BitConverter.ToInt32(b, 30)
            If headerSize < 40 OrElse bpp <> 32 OrElse w <= 0 OrElse h = 0 Then Return Nothing
            If compression = 3 Then
                ' Bit fields: only the usual BGRA byte order is read here.
                If b.Length < 66 OrElse BitConverter.ToInt32(b, 54) <> &HFF0000 OrElse
                   BitConverter.ToInt32(b, 58) <> &HFF00 OrElse BitConverter.ToInt32(b, 62) <> &HFF Then Return Nothing
            ElseIf compression <> 0 Then
                Return Nothing
            End If
            Dim topDown As Boolean = h < 0
            h = Math.Abs(h)
            Dim rowBytes As Integer = w * 4
            If offset < 54 OrElse CLng(offset) + CLng(rowBytes) * h > b.Length Then Return Nothing

            ' A BMP whose alpha bytes are all 0 carries no alpha: it is opaque.
            Dim hasAlpha As Boolean = False
            For i As Integer = offset + 3 To offset + rowBytes * h - 1 Step 4
                If b(i) <> 0 Then hasAlpha = True : Exit For
            Next

            Dim bmp As Bitmap = NewBitmap(w, h)
            Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            Try
                Dim row(rowBytes - 1) As Byte
                For y As Integer = 0 To h - 1
                    Dim srcRow As Integer = If(topDown, y, h - 1 - y)
                    Buffer.BlockCopy(b, offset + srcRow * rowBytes, row, 0, rowBytes)
                    If Not hasAlpha Then
                        For i As Integer = 3 To rowBytes - 1 Step 4
                            row(i) = 255
                        Next
                    End If
                    Marshal.Copy(row, 0, New IntPtr(data.Scan0.ToInt64() + CLng(y) * data.Stride), rowBytes)
                Next
            Finally
                bmp.UnlockBits(data)
            End Try
            Return bmp
        End Function

        Friend Function ToGdiFormat(format As Direct3D9.ImageFileFormat) As ImageFormat
            Select Case format
                Case Direct3D9.ImageFileFormat.Bmp, Direct3D9.ImageFileFormat.Dib
                    Return ImageFormat.Bmp
                Case Direct3D9.ImageFileFormat.Jpg
                    Return ImageFormat.Jpeg
                Case Else
                    ' PNG also stands in for the formats GDI+ cannot write (TGA, DDS).
                    Return ImageFormat.Png
            End Select
        End Function

        Friend Function Encode(bmp As Bitmap, format As Direct3D9.ImageFileFormat) As DataStream
            Dim ds As New DataStream()
            SyncLock Gate
                bmp.Save(ds, ToGdiFormat(format))
            End SyncLock
            ds.Position = 0
            Return ds
        End Function

        Friend Sub Fill(bmp As Bitmap, color As Color)
            SyncLock Gate
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(color)
                End Using
            End SyncLock
        End Sub

        ''' <summary>Copies pixels, alpha included, scaling if the rectangles differ in size.</summary>
        Friend Sub Copy(src As Image, srcRect As Rectangle, dst As Bitmap, dstRect As Rectangle)
            SyncLock Gate
                Using g As Graphics = Graphics.FromImage(dst)
                    g.CompositingMode = CompositingMode.SourceCopy
                    g.PixelOffsetMode = PixelOffsetMode.Half
                    g.InterpolationMode = If(srcRect.Size = dstRect.Size, InterpolationMode.NearestNeighbor, InterpolationMode.Bilinear)
                    g.DrawImage(src, dstRect, srcRect.X, srcRect.Y, srcRect.Width, srcRect.Height, GraphicsUnit.Pixel)
                End Using
            End SyncLock
        End Sub

    End Module

End Namespace
