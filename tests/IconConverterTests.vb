Imports System.Drawing
Imports System.IO
Imports Xunit

Public Class IconConverterTests

    ' As BtnSaveIcon_Click hands it on: the 64x64 preview bitmap, saved as a one-image .ico.
    <Fact>
    Public Sub SavesBitmapAsIconWithPngPayload()
        Dim path = IO.Path.GetTempFileName()
        Using bmp As New Bitmap(64, 64)
            For y = 0 To 63
                For x = 0 To 63
                    bmp.SetPixel(x, y, Color.FromArgb(x * 4, y * 4, 255 - x * 2, 128))
                Next
            Next
            IconConverter.SaveAsIcon(bmp, path)

            Dim data = File.ReadAllBytes(path)
            Using r As New BinaryReader(New MemoryStream(data))
                Assert.Equal(0US, r.ReadUInt16())   ' reserved
                Assert.Equal(1US, r.ReadUInt16())   ' icon
                Assert.Equal(1US, r.ReadUInt16())   ' one image
                Assert.Equal(64, CInt(r.ReadByte()))
                Assert.Equal(64, CInt(r.ReadByte()))
                Assert.Equal(0, CInt(r.ReadByte()))
                Assert.Equal(0, CInt(r.ReadByte()))
                Assert.Equal(1US, r.ReadUInt16())   ' planes
                Assert.Equal(32US, r.ReadUInt16())  ' bits per pixel
                Assert.Equal(data.Length - 22, r.ReadInt32())
                Assert.Equal(22, r.ReadInt32())
            End Using
            Assert.Equal(New Byte() {&H89, &H50, &H4E, &H47}, data.Skip(22).Take(4).ToArray())

            Using png As New Bitmap(New MemoryStream(data, 22, data.Length - 22))
                Assert.Equal(64, png.Width)
                Assert.Equal(64, png.Height)
                For y = 0 To 63
                    For x = 0 To 63
                        Assert.Equal(bmp.GetPixel(x, y).ToArgb(), png.GetPixel(x, y).ToArgb())
                    Next
                Next
            End Using
        End Using
        File.Delete(path)
    End Sub

    ' A side of 256 or more is written as 0; a smaller one as itself. FileMode.Create truncates a
    ' longer file that stood there before, so no stale bytes follow the PNG.
    <Fact>
    Public Sub WritesLargeSideAsZeroAndReplacesLongerFile()
        Dim path = IO.Path.GetTempFileName()
        File.WriteAllBytes(path, New Byte(999999) {})
        Using bmp As New Bitmap(256, 100)
            IconConverter.SaveAsIcon(bmp, path)
        End Using

        Dim data = File.ReadAllBytes(path)
        Assert.Equal(0, CInt(data(6)))
        Assert.Equal(100, CInt(data(7)))
        Assert.Equal(data.Length - 22, BitConverter.ToInt32(data, 14))
        Using png As New Bitmap(New MemoryStream(data, 22, data.Length - 22))
            Assert.Equal(256, png.Width)
        End Using
        File.Delete(path)
    End Sub

End Class
