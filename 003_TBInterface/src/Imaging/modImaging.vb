Imports System
Imports System.Drawing
Imports System.Math
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal



Namespace Imaging
Public Module modImaging
    ''' <summary>
    ''' Pure image resizing function
    ''' </summary>
    ''' <param name="SrcBm">The src bm.</param>
    ''' <param name="Percent">The percent.</param>
    ''' <returns></returns>
    Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal Percent As Single) As Bitmap
        If SrcBm Is Nothing Then Return Nothing

        ' At exactly 100 a separate Bitmap object is returned instead of redrawing.
        If Percent = 100 Then
            CreateReScaledImage = SrcBm.Clone
        Else

            Dim bmDst As Bitmap 'Resulted image of CreateReScaledImage

            ' The result keeps the source size and format. The scaled picture fills only the
            ' top-left rDst area of it.
            bmDst = New Bitmap(SrcBm.Width, SrcBm.Height, SrcBm.PixelFormat)
            Dim g As Graphics = Graphics.FromImage(bmDst)

            Try
                Dim rDst, rSrc As Rectangle
                rSrc = New Rectangle(0, 0, SrcBm.Width, SrcBm.Height)
                ' CInt rounds half to even, so a width of 3 at 50% gives 2 and a width of 5 at 50%
                ' also gives 2. 200 at 50% gives 100.
                rDst = New Rectangle(0, 0, CInt(SrcBm.Width * Percent / 100), CInt(SrcBm.Height * Percent / 100))
                ' A very small or zero Percent rounds to 0, so the target area is held at 1 pixel
                ' or more.
                If rDst.Width < 1 Then rDst.Width = 1
                If rDst.Height < 1 Then rDst.Height = 1
                ' Nearest neighbour copies source pixels without blending, so no new colour values
                ' appear.
                g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                g.SmoothingMode = Drawing2D.SmoothingMode.None

                'Stretch image with preset quality
                g.DrawImage(SrcBm, rDst, rSrc, GraphicsUnit.Pixel)
            Finally
                If Not g Is Nothing Then g.Dispose()
            End Try
            CreateReScaledImage = bmDst
        End If

    End Function


    ''' <summary>
    ''' Convert from Bitmap.LockBits  Mem32bit data to byte array
    ''' </summary>
    ''' <param name="bmSrc">The bm src.</param>
    ''' <returns></returns>
    Public Function BitmapDataToArray(ByVal bmSrc As Bitmap) As Byte()
        Return BitmapDataToArray(bmSrc, bmSrc.PixelFormat)
    End Function

    ''' <summary>
    ''' Convert from Bitmap.LockBits  Mem32bit data to byte array
    ''' </summary>
    ''' <param name="bmSrc">The bm src.</param>
    ''' <param name="NeededDestinationPixelFormat">The needed destination pixel format.</param>
    ''' <returns></returns>
    Public Function BitmapDataToArray(ByVal bmSrc As Bitmap, ByVal NeededDestinationPixelFormat As PixelFormat) As Byte()
        Dim ArrSrc() As Byte = Nothing
        Dim bmTemp As Bitmap = Nothing 'working bitmap, used if convertion is needed
        Dim BmData As BitmapData
        Dim BytesInPixel, BufferSize As Integer
        If bmSrc Is Nothing Then Return ArrSrc
        Dim ImageSize As Size = bmSrc.Size


        'calc size of image array
        BytesInPixel = BytesInPixelFormat(NeededDestinationPixelFormat)

        ' Graphics.FromImage cannot draw onto indexed formats, so asking for Format8bppIndexed
        ' from a different source format throws here.
        If NeededDestinationPixelFormat <> bmSrc.PixelFormat Then
            'convert bitmap pixel format if necessary
            bmTemp = New Bitmap(ImageSize.Width, ImageSize.Height, NeededDestinationPixelFormat)
            Dim g As Graphics = Graphics.FromImage(bmTemp)
            Try
                g.DrawImage(bmSrc, 0, 0)
            Finally
                If Not g Is Nothing Then g.Dispose()
            End Try
            ' Only the local parameter is redirected. The caller's bitmap is not changed.
            bmSrc = bmTemp
        End If

        'lock image data of bmTemp
        With bmSrc
            BmData = .LockBits(New Rectangle(0, 0, ImageSize.Width, ImageSize.Height), ImageLockMode.ReadOnly, NeededDestinationPixelFormat)
            ' Stride includes row padding. A width of 10 at 3 bytes per pixel gives a stride of
            ' 32, so a height of 5 gives 160 bytes.
            BufferSize = ImageSize.Height * BmData.Stride
            'declare and copy memory data
            ReDim ArrSrc(BufferSize)
            ' ReDim to BufferSize makes BufferSize + 1 elements. Only the first BufferSize are
            ' filled and the last stays zero.
            Copy(BmData.Scan0, ArrSrc, 0, BufferSize)
            .UnlockBits(BmData)
        End With

        If Not bmTemp Is Nothing Then bmTemp.Dispose()

        Return ArrSrc
    End Function

    ''' <summary>
    ''' Rows are rounded up to a multiple of 4 bytes. Width 10 at 3 bytes gives 30, rounded to 32.
    ''' Width 5 at 4 bytes stays 20.
    ''' </summary>
    Public Function GetScanline(ByVal ImgSize As Size, ByVal PixelFormat As PixelFormat) As Integer
        Dim BytesInPixel As Integer = BytesInPixelFormat(PixelFormat)
        If (ImgSize.Width * BytesInPixel) Mod 4 = 0 Then
            Return (ImgSize.Width * BytesInPixel)
        Else
            Return (ImgSize.Width * BytesInPixel + 4 - (ImgSize.Width * BytesInPixel) Mod 4)
        End If
    End Function

    Public Function ArrayToBitmapData(ByVal ArrSrc() As Byte, ByVal ImageSize As Size, ByVal SourceArrayPixelFormat As PixelFormat, ByVal Stride As Integer, ByVal MakeACopy As Boolean) As Bitmap

        ' The copying overload ignores the Stride argument and uses the locked bitmap's own
        ' stride.
        If MakeACopy Then Return ArrayToBitmapData(ArrSrc, ImageSize, SourceArrayPixelFormat)

        Dim hArrSrc As GCHandle
        Dim bmDst As Bitmap = Nothing

        hArrSrc = GCHandle.Alloc(ArrSrc, GCHandleType.Pinned)
        Dim ptrArrSrc As IntPtr = hArrSrc.AddrOfPinnedObject()
        bmDst = New Bitmap(ImageSize.Width, ImageSize.Height, Stride, SourceArrayPixelFormat, ptrArrSrc)
        ' The bitmap reads the array in place, so the array stays pinned while the bitmap lives.
        bmDst.Tag = New ArrayPin With {.Handle = hArrSrc}

        ArrayToBitmapData = bmDst
    End Function

    ''' <summary>
    ''' Held in the Tag of a bitmap that shares an array; frees the array's pin once the bitmap is
    ''' collected.
    ''' </summary>
    Private Class ArrayPin
        Public Handle As GCHandle

        Protected Overrides Sub Finalize()
            Handle.Free()
        End Sub
    End Class

    ''' <summary>
    ''' Convert from  byte array to bme\(bitmap)
    ''' </summary>
    ''' <param name="ArrSrc">The arr SRC.</param>
    ''' <param name="ImageSize">Size of the image.</param>
    ''' <param name="SourceArrayPixelFormat">The src arr pixel format.</param>
    ''' <returns></returns>
    Public Function ArrayToBitmapData(ByVal ArrSrc() As Byte, ByVal ImageSize As Size, ByVal SourceArrayPixelFormat As PixelFormat) As Bitmap
        Dim bmDst As Bitmap = Nothing
        Dim BmData As BitmapData
        Dim BytesInPixel, ScanlinePadded, RawImageSize As Integer

        If ArrSrc Is Nothing Then Return bmDst

        With ImageSize

            bmDst = New Bitmap(.Width, .Height, SourceArrayPixelFormat)

            'calc size of image array
            BytesInPixel = BytesInPixelFormat(SourceArrayPixelFormat)

            'lock image data in bmDst
            With bmDst
                BmData = .LockBits(New Rectangle(0, 0, ImageSize.Width, ImageSize.Height), ImageLockMode.WriteOnly, SourceArrayPixelFormat)
                'declare and copy memory data
                ScanlinePadded = GetScanline(ImageSize, SourceArrayPixelFormat)
                RawImageSize = ImageSize.Height * BmData.Stride
                ' A shorter array is not copied at all, and the new bitmap is returned without its
                ' data.
                If ArrSrc.Length >= RawImageSize Then
                    Copy(ArrSrc, 0, BmData.Scan0, RawImageSize)
                End If
                .UnlockBits(BmData)
            End With
        End With
        Return bmDst
    End Function

    ''' <summary>
    ''' Return number of bytes in  PixelFormat
    ''' </summary>
    ''' <param name="PixelFormat">The pixel format.</param>
    ''' <returns></returns>
    Public Function BytesInPixelFormat(ByVal PixelFormat As PixelFormat) As Integer
        Select Case PixelFormat
            Case PixelFormat.Format8bppIndexed : Return 1
            Case PixelFormat.Format24bppRgb : Return 3
            Case PixelFormat.Format32bppArgb : Return 4
            Case PixelFormat.Format32bppRgb : Return 4
            ' Any format not listed, such as a 16 bpp one, is counted as 3 bytes.
            Case Else : Return 3
        End Select
    End Function

    Public Function PixelFormatInBytes(ByVal Bytes As Integer) As PixelFormat
        Select Case Bytes
            Case 1 : Return PixelFormat.Format8bppIndexed
            Case 3 : Return PixelFormat.Format24bppRgb
            ' 4 always maps back to Format32bppArgb, so Format32bppRgb does not survive a round
            ' trip.
            Case 4 : Return PixelFormat.Format32bppArgb
            Case Else : Return PixelFormat.Format24bppRgb
        End Select
    End Function

    Public Sub BitmapToNewPixelFormat(ByRef bm As Bitmap, ByVal DstPixelFormat As PixelFormat)
        ' When the format already matches, the caller's reference is left unchanged and no copy is
        ' made.
        If bm.PixelFormat = DstPixelFormat Then Exit Sub

        Dim bmDst As New Bitmap(bm.Width, bm.Height, DstPixelFormat)
        Dim g As Graphics = Graphics.FromImage(bmDst)

        Try
            g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
            g.DrawImage(bm, 0, 0)
        Finally
            If Not g Is Nothing Then g.Dispose()
        End Try
        bm = bmDst
    End Sub

    Public Function BitmapToArray(ByVal Bm As Bitmap, ByVal ImageFormat As ImageFormat) As Byte()
        If Bm Is Nothing Then Return Nothing
        Dim mStream As New System.IO.MemoryStream
        Bm.Save(mStream, ImageFormat)

        Return mStream.ToArray()

    End Function

    ''' <summary>
    ''' Converts from array of byte to Bitmap image
    ''' </summary>
    ''' <param name="B">binary data.</param>
    ''' <returns>image</returns>
    Public Function ArrayToBitmap(ByVal B As Byte()) As Bitmap
        ' The stream stays open because GDI+ reads from it for the image's lifetime. Decoding a
        ' non-bitmap image, such as a metafile, makes the cast throw.
        ArrayToBitmap = CType(System.Drawing.Image.FromStream(New System.IO.MemoryStream(B)), Bitmap)
    End Function

End Module
End Namespace
