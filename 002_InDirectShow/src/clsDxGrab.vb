Imports System.Runtime.InteropServices

Partial Public Class clsDx

    ''' <summary>
    ''' Copies a new frame of the grabber into m_ImageBufferArray and sets its size, bits per pixel
    ''' and stride. The grabber gives the rows bottom-up, so with m_FlipMemory they are copied in
    ''' reverse order and the picture stands upright. No frame, an error or the host's exit request
    ''' (ExitActive) gives False.
    ''' </summary>
    Private Function CreateBitmapArray(ByRef ImageSize As Size, ByRef BitsPerPixel As Integer, ByRef Stride As Integer) As Boolean
        If m_ExitActive Then Return False
        SyncLock ImageSyncLockCurrentImage
            Try
                Dim hDibBuf As CAPSTILLLib.IBitmapAccess = m_DxCapStill.CapToMem
                If hDibBuf Is Nothing Then Return False

                Dim u As Integer = hDibBuf.Stride * hDibBuf.Height
                If m_ImageBufferArray Is Nothing OrElse m_ImageBufferArray.Length <> u Then
                    ReDim m_ImageBufferArray(0 To u - 1)
                End If

                Dim ptrBits As New IntPtr(hDibBuf.Bits)
                If m_FlipMemory Then
                    For y As Integer = 0 To hDibBuf.Height - 1
                        Marshal.Copy(ptrBits + (hDibBuf.Height - 1 - y) * hDibBuf.Stride, m_ImageBufferArray, y * hDibBuf.Stride, hDibBuf.Stride)
                    Next
                Else
                    Marshal.Copy(ptrBits, m_ImageBufferArray, 0, u)
                End If

                ImageSize = New Size(hDibBuf.Width, hDibBuf.Height)
                BitsPerPixel = 24
                Stride = hDibBuf.Stride
                m_ImageIdentifier += 1
                Return True
            Catch ex As Exception
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' One trace line with the level, the image identifier and the calling thread's id.
    ''' </summary>
    Private Sub ThreadHelp(ByVal Level As Integer, ByVal ImageIdentifier As Integer, ByVal Text As String)
        Debug.WriteLine("Level " & Level & " | Image " & ImageIdentifier & " | Thread " & Threading.Thread.CurrentThread.ManagedThreadId & " | " & Text)
    End Sub

End Class
