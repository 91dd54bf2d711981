Imports System.IO

Public Class AnmFileTests
    Implements IDisposable

    Private ReadOnly mstrFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mstrFolder, True)
    End Sub

    ''' <summary>
    ''' An image whose pixel (x, y) has the colour that fnColor gives it.
    ''' </summary>
    Friend Shared Function MakeImage(ByVal intWidth As Integer, ByVal intHeight As Integer, ByVal fnColor As Func(Of Integer, Integer, Color)) As Bitmap
        Dim bmp As New Bitmap(intWidth, intHeight)
        For intY As Integer = 0 To intHeight - 1
            For intX As Integer = 0 To intWidth - 1
                bmp.SetPixel(intX, intY, fnColor(intX, intY))
            Next
        Next
        Return bmp
    End Function

    Friend Shared Sub AssertPixels(ByVal bmpExpected As Bitmap, ByVal bmpActual As Image, Optional ByVal intLeft As Integer = 0, Optional ByVal intTop As Integer = 0)
        Dim bmpCopy As New Bitmap(bmpActual)
        For intY As Integer = 0 To bmpExpected.Height - 1
            For intX As Integer = 0 To bmpExpected.Width - 1
                Assert.Equal(bmpExpected.GetPixel(intX, intY).ToArgb(), bmpCopy.GetPixel(intLeft + intX, intTop + intY).ToArgb())
            Next
        Next
    End Sub

    <Fact>
    Public Sub FramesOfAnyWidthKeepTheirPixels()
        Dim anmFile As AnmFile
        Dim anmRead As New AnmFile()
        Dim bmpImage As Bitmap
        Dim strFile As String = Path.Combine(mstrFolder, "width.anm")

        For intWidth As Integer = 5 To 8
            bmpImage = MakeImage(intWidth, 5, Function(x, y) Color.FromArgb(20 + 30 * x, 40 + 30 * y, 100))
            anmFile = New AnmFile(bmpImage)
            AssertPixels(bmpImage, anmFile.FrameImage(0))
            For Each blnCompressed As Boolean In {True, False}
                anmFile.Compressed = blnCompressed
                anmFile.SaveFile(strFile)
                anmRead.OpenFile(strFile)
                Assert.Equal(blnCompressed, anmRead.Compressed)
                AssertPixels(bmpImage, anmRead.FrameImage(0))
            Next
        Next
    End Sub

    <Fact>
    Public Sub PaletteKeepsTheMostUsedColours()
        Dim bmpImage As Bitmap = MakeImage(40, 60, Function(x, y) If(y < 30, Color.FromArgb(200, 30, 30), Color.FromArgb(30, 200, 30)))
        Dim anmFile As AnmFile

        For intIndex As Integer = 0 To 299
            bmpImage.SetPixel(intIndex Mod 40, (intIndex \ 40) * 8, Color.FromArgb(50 + intIndex Mod 150, 100, 60 + intIndex \ 3))
        Next
        anmFile = New AnmFile(bmpImage)

        Assert.Equal(Color.FromArgb(200, 30, 30).ToArgb(), anmFile.FrameImage(0).GetPixel(0, 1).ToArgb())
        Assert.Equal(Color.FromArgb(30, 200, 30).ToArgb(), anmFile.FrameImage(0).GetPixel(0, 59).ToArgb())
    End Sub

    <Fact>
    Public Sub PaletteChangesReachFramesAddedLater()
        Dim bmpRed As Bitmap = MakeImage(4, 1, Function(x, y) Color.FromArgb(200, 0, 0))
        Dim anmFile As New AnmFile(bmpRed)
        Dim palChanged As Imaging.ColorPalette = anmFile.GetPalette()
        Dim intRed As Integer = Array.FindIndex(palChanged.Entries, Function(clr) clr.ToArgb() = Color.FromArgb(200, 0, 0).ToArgb())

        '-- A changed palette entry.
        palChanged.Entries(intRed) = Color.FromArgb(0, 200, 0)
        anmFile.SetPalette(palChanged)
        anmFile.Add(bmpRed)
        Assert.Equal(Color.Black.ToArgb(), anmFile.FrameImage(1).GetPixel(0, 0).ToArgb())

        '-- The palette taken over from another file when the frames are gone.
        anmFile = New AnmFile(bmpRed)
        anmFile.Remove(0)
        anmFile.Add(New AnmFile(MakeImage(4, 1, Function(x, y) Color.FromArgb(0, 200, 0))))
        anmFile.Add(bmpRed)
        Assert.Equal(Color.Black.ToArgb(), anmFile.FrameImage(1).GetPixel(0, 0).ToArgb())
    End Sub

    <Fact>
    Public Sub TallRunsOfRowsSaveAndOpen()
        Dim bmpImage As Bitmap = MakeImage(8, 1100, Function(x, y) If(y = 0 OrElse y = 1099, Color.FromArgb(90, 90, 30), Color.FromArgb(30 * x, 100, 60)))
        Dim anmFile As New AnmFile(bmpImage)
        Dim strFile As String = Path.Combine(mstrFolder, "tall.anm")

        anmFile.SaveFile(strFile)
        anmFile.OpenFile(strFile)
        AssertPixels(bmpImage, anmFile.FrameImage(0))
    End Sub

End Class
