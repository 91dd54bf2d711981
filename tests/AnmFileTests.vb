Imports System.IO

''' <summary>
''' Round-trip and conversion checks for AnmFile. xUnit makes a new instance for each test, so every
''' test starts from the folder that the field below empties.
''' </summary>
Public Class AnmFileTests

    ''' <summary>
    ''' Set once per test instance. EmptyTestFolder deletes the files that earlier tests left, so
    ''' file names such as width.anm can be reused.
    ''' </summary>
    Private ReadOnly mstrFolder As String = EmptyTestFolder()

    ''' <summary>
    ''' An image whose pixel (x, y) has the colour that fnColor gives it.
    ''' </summary>
    Friend Shared Function MakeImage(ByVal intWidth As Integer, ByVal intHeight As Integer, ByVal fnColor As Func(Of Integer, Integer, Color)) As Bitmap
        ' The new bitmap has the default 32-bit ARGB format, so the alpha of each colour from
        ' fnColor is kept. It is filled row by row, with one SetPixel call for each pixel.
        Dim bmp As New Bitmap(intWidth, intHeight)
        For intY As Integer = 0 To intHeight - 1
            For intX As Integer = 0 To intWidth - 1
                bmp.SetPixel(intX, intY, fnColor(intX, intY))
            Next
        Next
        Return bmp
    End Function

    Friend Shared Sub AssertPixels(ByVal bmpExpected As Bitmap, ByVal bmpActual As Image, Optional ByVal intLeft As Integer = 0, Optional ByVal intTop As Integer = 0)
        ' Image has no GetPixel, so the actual image is copied into a Bitmap first. intLeft and
        ' intTop shift the region being compared, so a small expected image can be matched inside
        ' a larger one.
        Dim bmpCopy As New Bitmap(bmpActual)
        For intY As Integer = 0 To bmpExpected.Height - 1
            For intX As Integer = 0 To bmpExpected.Width - 1
                ' Masking with &HFFFFFF drops the alpha byte, so only red, green and blue have to
                ' match. For example, 7FC80A0A and FFC80A0A both give C80A0A.
                Assert.Equal(bmpExpected.GetPixel(intX, intY).ToArgb() And &HFFFFFF, bmpCopy.GetPixel(intLeft + intX, intTop + intY).ToArgb() And &HFFFFFF)

            Next
        Next
    End Sub

    <Fact>
    Public Sub FramesOfAnyWidthKeepTheirPixels()
        Dim anmFile As AnmFile
        Dim anmRead As New AnmFile()
        Dim bmpImage As Bitmap
        Dim strFile As String = Path.Combine(mstrFolder, "width.anm")

        ' Each width from 5 to 8 is checked in memory, then saved both compressed and uncompressed
        ' and reopened into anmRead, which is reused for every load. The colours stay within
        ' range: red reaches 230 at x = 7 and green reaches 160 at y = 4.
        For intWidth As Integer = 5 To 8
            bmpImage = MakeImage(intWidth, 5, Function(x, y) Color.FromArgb(20 + 30 * x, 40 + 30 * y, 100))
            anmFile = New AnmFile(bmpImage)
            AssertPixels(bmpImage, anmFile.FrameImage(0))
            For Each blnCompressed As Boolean In {True, False}
                anmFile.Compressed = blnCompressed
                anmFile.SaveFile(strFile)
                anmRead.OpenFile(strFile)
                ' The flag is read back from the file, not from anmFile, so this checks that
                ' SaveFile writes it.
                Assert.Equal(blnCompressed, anmRead.Compressed)
                AssertPixels(bmpImage, anmRead.FrameImage(0))
            Next
        Next
    End Sub

    <Fact>
    Public Sub PaletteKeepsTheMostUsedColours()
        ' Two colours fill the top and bottom halves, 1200 pixels each before the scattered pixels
        ' are added.
        Dim bmpImage As Bitmap = MakeImage(40, 60, Function(x, y) If(y < 30, Color.FromArgb(200, 30, 30), Color.FromArgb(30, 200, 30)))
        Dim anmFile As AnmFile

        ' Adds 300 pixels on rows 0, 8, ..., 56, since intIndex \ 40 runs from 0 to 7. Red runs
        ' from 50 to 199 and blue from 60 to 159, so no two of them match, giving 302 distinct
        ' colours in all.
        For intIndex As Integer = 0 To 299
            bmpImage.SetPixel(intIndex Mod 40, (intIndex \ 40) * 8, Color.FromArgb(50 + intIndex Mod 150, 100, 60 + intIndex \ 3))
        Next
        anmFile = New AnmFile(bmpImage)

        ' Rows 1 and 59 hold no scattered pixel, so they must keep the two most used colours
        ' exactly, alpha included.
        Assert.Equal(Color.FromArgb(200, 30, 30).ToArgb(), anmFile.FrameImage(0).GetPixel(0, 1).ToArgb())
        Assert.Equal(Color.FromArgb(30, 200, 30).ToArgb(), anmFile.FrameImage(0).GetPixel(0, 59).ToArgb())
    End Sub

    <Fact>
    Public Sub PaletteChangesReachFramesAddedLater()
        Dim bmpRed As Bitmap = MakeImage(4, 1, Function(x, y) Color.FromArgb(200, 0, 0))
        Dim anmFile As New AnmFile(bmpRed)
        Dim palChanged As Imaging.ColorPalette = anmFile.GetPalette()
        ' Finds the palette entry that the red pixels were mapped to.
        Dim intRed As Integer = Array.FindIndex(palChanged.Entries, Function(clr) clr.ToArgb() = Color.FromArgb(200, 0, 0).ToArgb())

        '-- A changed palette entry.
        palChanged.Entries(intRed) = Color.FromArgb(0, 200, 0)
        ' The next Add must match its pixels against this changed palette.
        anmFile.SetPalette(palChanged)
        anmFile.Add(bmpRed)
        ' The red of the new frame no longer has an entry. The test expects black, not the green
        ' that the old red entry now holds.
        Assert.Equal(Color.Black.ToArgb(), anmFile.FrameImage(1).GetPixel(0, 0).ToArgb())

        '-- The palette taken over from another file when the frames are gone.
        anmFile = New AnmFile(bmpRed)
        ' With no frames left, adding a whole AnmFile is expected to bring in that file's palette,
        ' which holds green but not red.
        anmFile.Remove(0)
        anmFile.Add(New AnmFile(MakeImage(4, 1, Function(x, y) Color.FromArgb(0, 200, 0))))
        anmFile.Add(bmpRed)
        ' Frame 1 is the red bitmap, which comes after the green frame from the other file at
        ' index 0.
        Assert.Equal(Color.Black.ToArgb(), anmFile.FrameImage(1).GetPixel(0, 0).ToArgb())
    End Sub

    <Fact>
    Public Sub OpenFileRejectsDamagedFiles()
        Dim anmFile As New AnmFile(MakeImage(4, 2, Function(x, y) Color.FromArgb(20 * x, 100, 40 * y)))
        Dim strFile As String = Path.Combine(mstrFolder, "whole.anm")
        Dim bytPlain() As Byte
        Dim bytPacked() As Byte

        ' This first save uses the Compressed value that the constructor set, so bytPacked holds
        ' the packed form used by the last case.
        anmFile.SaveFile(strFile)
        bytPacked = File.ReadAllBytes(strFile)
        anmFile.Compressed = False
        anmFile.SaveFile(strFile)
        bytPlain = File.ReadAllBytes(strFile)
        ' A 4 x 2 frame saved uncompressed gives 792 bytes, and every patch below lands inside
        ' this layout.
        Assert.Equal(768 + 4 + 4 + 8 + 8, bytPlain.Length)

        ' Setting byte 770 to 1, while byte 771 holds 80h in an uncompressed file, gives the
        ' little-endian word 8001h. 16777992 is 2^24 + 776, so byte 775 is the top byte of a
        ' little-endian offset whose stored value is 776.
        For Each objCase As Tuple(Of Byte(), String) In {
            Tuple.Create(bytPlain.Take(700).ToArray(), "Unexpected end of file."),
            Tuple.Create(Patched(bytPlain, 768, 0), "Invalid frame count: 0"),
            Tuple.Create(Patched(bytPlain, 770, 1), "Invalid flags value: 8001h"),
            Tuple.Create(Patched(bytPlain, 775, 1), "Invalid frame offset: 16777992"),
            Tuple.Create(bytPlain.Take(bytPlain.Length - 1).ToArray(), "Invalid frame size."),
            Tuple.Create(bytPacked.Take(bytPacked.Length - 1).ToArray(), "Invalid frame image encoding.")}
            '-- A file of its own each time, as a failed load leaves its file open.
            strFile = Path.Combine(mstrFolder, objCase.Item2 & ".anm")
            File.WriteAllBytes(strFile, objCase.Item1)
            ' ThrowsAny accepts IOException or any type derived from it, and the message must
            ' match exactly.
            Assert.Equal(objCase.Item2, Assert.ThrowsAny(Of IOException)(Sub() anmFile.OpenFile(strFile)).Message)

            ' anmFile held one frame before each load, so a failed OpenFile is expected to leave
            ' it with none.
            Assert.Equal(0, anmFile.FrameCount)
        Next
    End Sub

    Private Shared Function Patched(ByVal bytFile() As Byte, ByVal intIndex As Integer, ByVal bytValue As Byte) As Byte()
        ' The array is cloned so that bytPlain stays intact for the later cases.
        Dim bytCopy() As Byte = CType(bytFile.Clone(), Byte())
        bytCopy(intIndex) = bytValue
        Return bytCopy
    End Function

    <Fact>
    Public Sub TransparentPixelsTakeTheTransparentEntry()
        ' Pixel 0 is half transparent (alpha 127) and pixel 1 is opaque.
        Dim bmpImage As Bitmap = MakeImage(2, 1, Function(x, y) If(x = 0, Color.FromArgb(127, 200, 10, 10), Color.FromArgb(40, 50, 60)))
        Dim anmFile As New AnmFile(bmpImage)
        Dim strFile As String = Path.Combine(mstrFolder, "clear.anm")

        anmFile.SaveFile(strFile)
        anmFile.OpenFile(strFile)
        ' After a save and reopen, entries 10 to 12 are expected to hold black, white and a fully
        ' transparent entry with blue 255.
        Assert.Equal({Color.Black.ToArgb(), Color.White.ToArgb(), Color.FromArgb(0, 0, 0, 255).ToArgb()}, anmFile.GetPalette().Entries.Skip(10).Take(3).Select(Function(clr) clr.ToArgb()))
        ' The half-transparent pixel is read back as that transparent entry, not as its own red.
        Assert.Equal(Color.FromArgb(0, 0, 0, 255).ToArgb(), anmFile.FrameImage(0).GetPixel(0, 0).ToArgb())
        Assert.Equal(Color.FromArgb(40, 50, 60).ToArgb(), anmFile.FrameImage(0).GetPixel(1, 0).ToArgb())
    End Sub

    <Fact>
    Public Sub AnimatedGifGivesAFrameForEachTimeFrame()
        '-- A looping 1x1 GIF of two frames: a red pixel, then a green one.
        Dim bytGif() As Byte = {71, 73, 70, 56, 57, 97, 1, 0, 1, 0, &H80, 0, 0, 200, 0, 0, 0, 200, 0,
            &H21, &HFF, 11, 78, 69, 84, 83, 67, 65, 80, 69, 50, 46, 48, 3, 1, 0, 0, 0,
            &H21, &HF9, 4, 0, 10, 0, 0, 0, &H2C, 0, 0, 0, 0, 1, 0, 1, 0, 0, 2, 2, &H44, 1, 0,
            &H21, &HF9, 4, 0, 10, 0, 0, 0, &H2C, 0, 0, 0, 0, 1, 0, 1, 0, 0, 2, 2, &H4C, 1, 0, &H3B}
        ' The constructor gets the whole multi-frame GIF and is expected to make one frame for
        ' each of its time frames.
        Dim anmFile As New AnmFile(Image.FromStream(New MemoryStream(bytGif)))

        Assert.Equal(2, anmFile.FrameCount)
        Assert.Equal(Color.FromArgb(200, 0, 0).ToArgb(), anmFile.FrameImage(0).GetPixel(0, 0).ToArgb())
        Assert.Equal(Color.FromArgb(0, 200, 0).ToArgb(), anmFile.FrameImage(1).GetPixel(0, 0).ToArgb())
    End Sub

    <Fact>
    Public Sub TallRunsOfRowsSaveAndOpen()

        ' Rows 1 to 1098 are identical, a run of 1098 equal rows between two rows of another
        ' colour.
        Dim bmpImage As Bitmap = MakeImage(8, 1100, Function(x, y) If(y = 0 OrElse y = 1099, Color.FromArgb(90, 90, 30), Color.FromArgb(30 * x, 100, 60)))
        Dim anmFile As New AnmFile(bmpImage)
        Dim strFile As String = Path.Combine(mstrFolder, "tall.anm")

        ' Saved with the constructor's Compressed value, then reopened into the same object, which
        ' replaces its frame.
        anmFile.SaveFile(strFile)
        anmFile.OpenFile(strFile)
        AssertPixels(bmpImage, anmFile.FrameImage(0))
    End Sub

End Class
