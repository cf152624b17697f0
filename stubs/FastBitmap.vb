' Stand-in for the outside class BitmapProcessing.FastBitmap, which is not among the project's
' files: it reads a bitmap's pixels from its locked bits instead of one Bitmap.GetPixel call each.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace Global.BitmapProcessing

    Public Class FastBitmap
        Private m_bitmap As Bitmap
        Private m_data As BitmapData
        Private m_bytes() As Byte

        Public Sub New(ByVal bitmap As Bitmap)
            m_bitmap = bitmap
        End Sub

        ''' <summary>
        ''' Locks the bits once as 32-bit ARGB and copies them out, so GetPixel reads memory only.
        ''' </summary>
        Public Sub LockImage()
            m_data = m_bitmap.LockBits(New Rectangle(0, 0, m_bitmap.Width, m_bitmap.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            ReDim m_bytes(m_data.Stride * m_data.Height - 1)
            Marshal.Copy(m_data.Scan0, m_bytes, 0, m_bytes.Length)
        End Sub

        ''' <summary>
        ''' Each pixel is stored B, G, R, A.
        ''' </summary>
        Public Function GetPixel(ByVal x As Integer, ByVal y As Integer) As Color
            Dim i As Integer = y * m_data.Stride + x * 4
            Return Color.FromArgb(m_bytes(i + 3), m_bytes(i + 2), m_bytes(i + 1), m_bytes(i))
        End Function

        Public Sub UnlockImage()
            m_bitmap.UnlockBits(m_data)
        End Sub
    End Class

End Namespace
