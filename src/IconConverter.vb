Imports System.Drawing
Imports System.Drawing.Imaging

Public Class IconConverter

    Public Shared Sub SaveAsIcon(bmp As Bitmap, filename As String)
        ' FileMode.Create replaces any existing file.
        Using fs As New System.IO.FileStream(filename, IO.FileMode.Create)
            Using writer As New IO.BinaryWriter(fs)
                ' Icon header (6 bytes)
                writer.Write(CType(0, UShort))     ' Reserved, must be 0
                writer.Write(CType(1, UShort))     ' Type: 1 = icon
                writer.Write(CType(1, UShort))     ' Number of images

                ' ICONDIRENTRY (16 bytes)
                writer.Write(CType(If(bmp.Width >= 256, 0, bmp.Width), Byte))
                writer.Write(CType(If(bmp.Height >= 256, 0, bmp.Height), Byte))
                writer.Write(CType(0, Byte))       ' Color count (0 = more than 256)
                writer.Write(CType(0, Byte))       ' Reserved
                writer.Write(CType(1, UShort))     ' Color planes
                writer.Write(CType(32, UShort))    ' Bits per pixel

                ' Placeholder for image size and data offset
                Dim sizeOffset As Long = fs.Position
                ' The literal 0 is an Integer, so each placeholder takes 4 bytes, matching the
                ' Int32 values written back later.
                writer.Write(0)   ' Size in bytes (fill later)
                writer.Write(0)   ' Offset from start of file

                ' Save image data (as PNG!)
                Dim imageStart As Long = fs.Position
                Using ms As New IO.MemoryStream()
                    bmp.Save(ms, ImageFormat.Png)
                    Dim pngBytes As Byte() = ms.ToArray()
                    writer.Write(pngBytes)

                    ' Update size and offset fields
                    fs.Position = sizeOffset
                    writer.Write(pngBytes.Length)
                    ' This is always 22: the 6-byte header plus the single 16-byte entry.
                    writer.Write(CInt(imageStart))
                End Using
            End Using
        End Using
    End Sub

End Class
