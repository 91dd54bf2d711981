Imports System.IO

''' <summary>
''' xUnit makes a new instance for each test and calls Dispose after it, so each test gets a freshly
''' emptied folder and a main form shown by StartMainForm.
''' </summary>
Public Class MainFormTests
    Implements IDisposable

    ''' <summary>
    ''' The title is this name alone, or this name followed by " - ", the file name without its
    ''' extension, and a trailing "*" while there are unsaved changes.
    ''' </summary>
    Private Const PRODUCT_NAME As String = "Sogna ANM Editor"
    Private ReadOnly mstrFolder As String = EmptyTestFolder()
    ''' <summary>
    ''' VB runs field initializers in declaration order, so the folder is emptied before the form's
    ''' dialogs are pointed at it.
    ''' </summary>
    Private mfrmMain As MainForm = StartMainForm(mstrFolder)

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clears the default form instances, so the next test's StartMainForm builds a new
        ' MainForm.
        CloseForms()
    End Sub

    Private Function InFolder(ByVal strName As String) As String
        Return Path.Combine(mstrFolder, strName)
    End Function

    ''' <summary>
    ''' Saves a PNG image of the given size whose pixels have colours of their own.
    ''' </summary>
    Private Function SaveImage(ByVal strName As String, ByVal intWidth As Integer, ByVal intHeight As Integer) As Bitmap
        ' Pixel (x, y) gets red 30 + 20x and green 40 + 20y. All pixels differ and stay within 255
        ' up to x = 11 and y = 10, and pixel (0, 0) is (30, 40, 100).
        Return SaveImage(strName, Pattern(intWidth, intHeight))
    End Function

    Private Shared Function Pattern(ByVal intWidth As Integer, ByVal intHeight As Integer) As Bitmap
        Return AnmFileTests.MakeImage(intWidth, intHeight, Function(x, y) Color.FromArgb(30 + 20 * x, 40 + 20 * y, 100))
    End Function

    Private Function SaveImage(ByVal strName As String, ByVal bmpImage As Bitmap) As Bitmap
        bmpImage.Save(InFolder(strName), Imaging.ImageFormat.Png)
        Return bmpImage
    End Function

    ''' <summary>
    ''' A part of an image, whose colours are all in the palette that the image gives a file.
    ''' </summary>
    Private Shared Function Cut(ByVal bmpImage As Bitmap, ByVal intLeft As Integer, ByVal intTop As Integer, ByVal intWidth As Integer, ByVal intHeight As Integer) As Bitmap
        ' Clone copies the rectangle with the same pixel format, so every colour in the cut also
        ' occurs in bmpImage.
        Return bmpImage.Clone(New Rectangle(intLeft, intTop, intWidth, intHeight), bmpImage.PixelFormat)
    End Function

    ''' <summary>
    ''' Saves an .anm file with one frame for each image.
    ''' </summary>
    Private Sub SaveAnm(ByVal strName As String, ByVal ParamArray bmpFrames() As Bitmap)
        ' The file starts empty, and each Add appends one frame.
        Dim anmFile As New AnmFile()
        For Each bmpFrame As Bitmap In bmpFrames
            anmFile.Add(bmpFrame)
        Next
        anmFile.SaveFile(InFolder(strName))
    End Sub

    ''' <summary>
    ''' File > New from the first image, then Frame > Add of the second.
    ''' </summary>
    Private Sub NewAndAdd(ByVal bmpA As Bitmap, ByVal bmpB As Bitmap)
        SaveImage("a.png", bmpA)
        SaveImage("b.png", bmpB)
        ' Each path answers the open dialog that its menu item shows.
        Click(mfrmMain.mniFileNew, InFolder("a.png"))
        Click(mfrmMain.mniFrameAdd, InFolder("b.png"))
    End Sub

    Private Function OpenAnm(ByVal strName As String) As AnmFile
        ' A new AnmFile is made on each call, so it reads whatever is on disk at that moment.
        Dim anmFile As New AnmFile()
        anmFile.OpenFile(InFolder(strName))
        Return anmFile
    End Function

    Private Function FrameNames() As String()
        ' This is the list text, which for a checked frame includes its check order, such as "a
        ' [1]".
        Return mfrmMain.lstFrames.Items.Cast(Of Object)().Select(Function(obj) obj.ToString()).ToArray()
    End Function

    Private Function FrameWidths() As String()
        Dim strWidths As New List(Of String)
        For intIndex As Integer = 0 To mfrmMain.lstFrames.Items.Count - 1
            ' txtFrameWidth shows only the selected frame, so each frame is selected in turn. This
            ' leaves the last frame selected.
            mfrmMain.lstFrames.SelectedIndex = intIndex
            strWidths.Add(mfrmMain.txtFrameWidth.Text)
        Next
        Return strWidths.ToArray()
    End Function

    <Fact>
    Public Sub StartShowsMainWindow()
        Dim strFilter() As String

        Assert.True(mfrmMain.Visible)
        Assert.Equal(PRODUCT_NAME, mfrmMain.Text)
        ' The menu texts include their & access-key markers.
        Assert.Equal({"&File", "F&rame", "&Palette"}, mfrmMain.mnsMenu.Items.Cast(Of ToolStripItem)().Select(Function(mni) mni.Text))
        Assert.False(mfrmMain.mniPalette.Enabled)
        For Each dlg As FileDialog In {mfrmMain.ofdOpenAnm, mfrmMain.ofdOpenFrame, mfrmMain.sfdSaveFrame, mfrmMain.sfdSaveAllFrames}
            strFilter = dlg.Filter.Split("|"c)
            ' The fourteen parts are seven description and pattern pairs, with the patterns at the
            ' odd indices. The six pairs after the first are checked by their pattern.
            Assert.Equal(14, strFilter.Length)
            Assert.Equal({"*.bmp", "*.gif", "*.jpg;*.jpeg;*.jpe;*.jfif", "*.png", "*.anm", "*.tif;*.tiff"}, {strFilter(3), strFilter(5), strFilter(7), strFilter(9), strFilter(11), strFilter(13)})
        Next
        ' FilterIndex counts pairs from 1, and the pattern of pair n is at index n * 2 - 1. The
        ' open dialog starts on the .anm type.
        Assert.Equal("*.anm", mfrmMain.ofdOpenAnm.Filter.Split("|"c)(mfrmMain.ofdOpenAnm.FilterIndex * 2 - 1))
    End Sub

    <Fact>
    Public Sub NewMakesAFileFromAnImageOrAnAnm()
        Dim bmpWalk As Bitmap = SaveImage("walk.png", 5, 3)
        Dim anmRun As AnmFile

        ' New from an image gives one frame named after the file, and the title has no "*" yet.
        Click(mfrmMain.mniFileNew, InFolder("walk.png"))
        Assert.Equal(PRODUCT_NAME & " - walk", mfrmMain.Text)
        Assert.Equal({"walk"}, FrameNames())
        Assert.Equal({"5", "3", "Yes"}, {mfrmMain.txtWidth.Text, mfrmMain.txtHeight.Text, mfrmMain.cboCompressed.Text})
        Assert.True(mfrmMain.mniPalette.Enabled)
        AnmFileTests.AssertPixels(bmpWalk, mfrmMain.picImage.Image)

        anmRun = New AnmFile(Pattern(6, 2))
        anmRun.Add(Pattern(4, 7))
        anmRun.Compressed = False
        anmRun.SaveFile(InFolder("run.anm"))
        Click(mfrmMain.mniFileNew, InFolder("run.anm"))
        Assert.Equal(PRODUCT_NAME & " - run", mfrmMain.Text)
        ' A file of several frames names each frame with a three-digit number.
        Assert.Equal({"run (001)", "run (002)"}, FrameNames())
        ' The width 6 and height 7 are the largest frame width (the larger of 6 and 4) and the
        ' largest height (the larger of 2 and 7), not the size of frame 0.
        Assert.Equal({"6", "7", "No"}, {mfrmMain.txtWidth.Text, mfrmMain.txtHeight.Text, mfrmMain.cboCompressed.Text})
    End Sub

    <Fact>
    Public Sub OpenListsTheFramesOfAFile()
        Dim bytImage() As Byte

        SaveAnm("walk.anm", Pattern(4, 4), Pattern(4, 4), Pattern(3, 2))
        SaveAnm("stand.anm", Pattern(2, 2))

        Click(mfrmMain.mniFileOpen, InFolder("walk.anm"))
        Assert.Equal(PRODUCT_NAME & " - walk", mfrmMain.Text)
        Assert.Equal({"walk (001)", "walk (002)", "walk (003)"}, FrameNames())
        Assert.Equal({"4", "4", "Yes"}, {mfrmMain.txtWidth.Text, mfrmMain.txtHeight.Text, mfrmMain.cboCompressed.Text})

        Click(mfrmMain.mniFileOpen, InFolder("stand.anm"))
        Assert.Equal(PRODUCT_NAME & " - stand", mfrmMain.Text)
        ' A file with a single frame lists that frame without a number.
        Assert.Equal({"stand"}, FrameNames())

        '-- An image opened is saved as an .anm file beside it.
        SaveImage("victim.png", 3, 2)
        bytImage = File.ReadAllBytes(InFolder("victim.png"))
        Click(mfrmMain.mniFileOpen, InFolder("victim.png"))
        Click(mfrmMain.mniFileSave)
        ' The PNG is left unchanged byte for byte, and Save writes victim.anm beside it.
        Assert.Equal(bytImage, File.ReadAllBytes(InFolder("victim.png")))
        Assert.Equal(2, OpenAnm("victim.anm").FrameHeight(0))

        '-- Yes to saving the changes, then a cancelled Save As, opens nothing.
        mfrmMain.cboCompressed.SelectedIndex = 1
        ' Setting index 1 ("No") marks a change. "Yes" answers the save-changes message box, and
        ' Nothing cancels the Save As dialog that follows. If an open dialog appeared next, Answer
        ' would fail the test, because no answer is left.
        Click(mfrmMain.mniFileOpen, "Yes", Nothing)
        ' The title still names victim, with "*" because the change was not saved.
        Assert.Equal(PRODUCT_NAME & " - victim*", mfrmMain.Text)
    End Sub

    <Fact>
    Public Sub OpenOfABadFileLeavesAnEmptyEditor()
        Dim lstMessages As List(Of String)

        SaveAnm("walk.anm", Pattern(4, 4))
        ' New Byte(800) has an upper bound of 800, so the file holds 801 zero bytes.
        File.WriteAllBytes(InFolder("bad.anm"), New Byte(800) {})
        Click(mfrmMain.mniFileOpen, InFolder("walk.anm"))

        ' The error box is answered with OK, and its text is returned.
        lstMessages = Click(mfrmMain.mniFileOpen, InFolder("bad.anm"), "OK")
        Assert.StartsWith("Invalid ANM Format:", Assert.Single(lstMessages))
        ' The file that was open before is dropped too: the title has no name, there are no
        ' frames, the group box is hidden and the palette menu is off.
        Assert.Equal(PRODUCT_NAME, mfrmMain.Text)
        Assert.Empty(FrameNames())
        Assert.False(mfrmMain.grpAnm.Visible)
        Assert.False(mfrmMain.mniPalette.Enabled)

        File.WriteAllText(InFolder("text.png"), "no image")
        ' A text file named .png fails to load as an image, so Add shows a message and adds
        ' nothing.
        lstMessages = Click(mfrmMain.mniFrameAdd, InFolder("text.png"), "OK")
        Assert.StartsWith("Invalid File:", Assert.Single(lstMessages))
        Assert.Empty(FrameNames())
    End Sub

    <Fact>
    Public Sub SaveAndSaveAsWriteTheFile()
        NewAndAdd(Pattern(4, 4), Pattern(2, 3))
        ' Adding a frame counts as a change, shown by the "*".
        Assert.Equal(PRODUCT_NAME & " - a*", mfrmMain.Text)

        ' Save As writes the file, puts its name in the title and clears the "*".
        Click(mfrmMain.mniFileSaveAs, InFolder("out.anm"))
        Assert.Equal(PRODUCT_NAME & " - out", mfrmMain.Text)
        Assert.Equal(2, OpenAnm("out.anm").FrameCount)

        ' The frame left afterwards has height 3, so the frame removed is the 4 x 4 one from
        ' a.png.
        Click(mfrmMain.mniFrameRemove)
        Assert.Equal(PRODUCT_NAME & " - out*", mfrmMain.Text)
        Click(mfrmMain.mniFileSave)
        Assert.Equal(PRODUCT_NAME & " - out", mfrmMain.Text)
        Assert.Equal(1, OpenAnm("out.anm").FrameCount)
        Assert.Equal(3, OpenAnm("out.anm").FrameHeight(0))
    End Sub

    <Fact>
    Public Sub ExitWithUnsavedChangesAsksFirst()
        '-- Yes, then a cancelled Save As, keeps the window open.
        NewAndAdd(Pattern(4, 4), Pattern(2, 2))
        Click(mfrmMain.mniFileExit, "Yes", Nothing)
        Assert.True(mfrmMain.Visible)

        ' Cancel keeps the window open, Yes saves to kept.anm through Save As, and No closes
        ' without saving.
        For Each strAnswer As String In {"Cancel", "Yes", "No"}
            NewAndAdd(Pattern(4, 4), Pattern(2, 2))
            If strAnswer = "Yes" Then
                ' Exit from the menu shows one message box, and then Save As takes kept.anm.
                Assert.StartsWith("The current ANM file has changed.", Assert.Single(Click(mfrmMain.mniFileExit, strAnswer, InFolder("kept.anm"))))
            Else
                '-- Closing the window.
                Assert.Single(Answer(AddressOf mfrmMain.Close, strAnswer))
            End If
            ' Only Cancel leaves the window visible.
            Assert.Equal(strAnswer = "Cancel", mfrmMain.Visible)
            If strAnswer <> "Cancel" Then
                ' A new form is started for the next answer. After Cancel, the same form is
                ' reused.
                mfrmMain = StartMainForm(mstrFolder)
            End If
        Next
        Assert.Equal(2, OpenAnm("kept.anm").FrameCount)
        ' No and Cancel wrote nothing, and each NewAndAdd rewrites a.png and b.png, so these three
        ' files are all that exist.
        Assert.Equal({"a.png", "b.png", "kept.anm"}, Directory.GetFiles(mstrFolder).Select(AddressOf Path.GetFileName).OrderBy(Function(str) str))
    End Sub

    <Fact>
    Public Sub FrameSaveAsWritesTheFrameOrTheCheckedFramesLayered()
        Dim bmpA As Bitmap = Pattern(4, 3)
        ' A 2 x 2 cut taken from (1, 1) of bmpA.
        Dim bmpB As Bitmap = Cut(bmpA, 1, 1, 2, 2)

        NewAndAdd(bmpA, bmpB)

        '-- The selected frame, by the file type picked.
        Click(mfrmMain.mniFrameSaveAs, InFolder("frame") & "|2")
        ' Type 2 is the pair whose pattern is *.bmp, so the name typed without an extension is
        ' saved as frame.bmp. The frame saved is frame 0, bmpA.
        Using bmpSaved As New Bitmap(InFolder("frame.bmp"))
            Assert.Equal(Imaging.ImageFormat.Bmp.Guid, bmpSaved.RawFormat.Guid)
            AnmFileTests.AssertPixels(bmpA, bmpSaved)
        End Using

        '-- The checked frames layered, by the extension typed.
        mfrmMain.lstFrames.SetItemChecked(0, True)
        mfrmMain.lstFrames.SetItemChecked(1, True)
        ' With both frames checked, the show-all option makes Save As write the layered picture.
        mfrmMain.optShowAllCheckedImages.Checked = True
        ' Type 1 leaves the format to the typed .gif extension.
        Click(mfrmMain.mniFrameSaveAs, InFolder("both.gif") & "|1")
        Using bmpSaved As New Bitmap(InFolder("both.gif"))
            Assert.Equal(Imaging.ImageFormat.Gif.Guid, bmpSaved.RawFormat.Guid)
            ' 4 x 3 is the extent of both frames, each at offset (0, 0). bmpB covers bmpA's
            ' top-left corner, and pixel (3, 2), which lies outside bmpB, still shows bmpA.
            Assert.Equal(New Size(4, 3), bmpSaved.Size)
            AnmFileTests.AssertPixels(bmpB, bmpSaved)
            Assert.Equal(bmpA.GetPixel(3, 2).ToArgb(), bmpSaved.GetPixel(3, 2).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub FrameSaveAllWritesNumberedFiles()
        Dim anmWalk As AnmFile

        ' Frames of sizes 4 x 3, 2 x 2 and 3 x 5.
        SaveAnm("walk.anm", Pattern(4, 3), Pattern(2, 2), Pattern(3, 5))
        anmWalk = OpenAnm("walk.anm")
        Click(mfrmMain.mniFileOpen, InFolder("walk.anm"))
        ' A bare name with no type index is expected to give the PNG files walk(001).png to
        ' walk(003).png.
        Click(mfrmMain.mniFrameSaveAll, InFolder("walk"))
        '-- "All Supported Files" saves by the extension typed, and keeps it.
        Click(mfrmMain.mniFrameSaveAll, InFolder("all.bmp") & "|1")
        ' The files are numbered from 001 with three digits, with no space before the bracket,
        ' unlike the names in the list.
        For Each tplSaved As Tuple(Of String, Imaging.ImageFormat) In {Tuple.Create("walk({0:000}).png", Imaging.ImageFormat.Png), Tuple.Create("all({0:000}).bmp", Imaging.ImageFormat.Bmp)}
            For intIndex As Integer = 0 To 2
                Using bmpSaved As New Bitmap(InFolder(String.Format(tplSaved.Item1, intIndex + 1)))
                    Assert.Equal(tplSaved.Item2.Guid, bmpSaved.RawFormat.Guid)
                    ' Compared with the frames as the .anm file holds them.
                    AnmFileTests.AssertPixels(anmWalk.FrameImage(intIndex), bmpSaved)
                End Using
            Next
        Next
    End Sub

    <Fact>
    Public Sub AddInsertAndReplaceFrames()
        SaveImage("a.png", 4, 4)
        SaveImage("b.png", 3, 2)
        SaveImage("d.png", 5, 1)
        SaveAnm("c.anm", Pattern(8, 2), Pattern(12, 3))
        Click(mfrmMain.mniFileNew, InFolder("a.png"))

        ' After Add, the list is a, b.
        Click(mfrmMain.mniFrameAdd, InFolder("b.png"))
        mfrmMain.lstFrames.SelectedIndex = 1
        ' Insert places both frames of c.anm before the selected frame b, giving a, c (001), c
        ' (002), b.
        Click(mfrmMain.mniFrameInsert, InFolder("c.anm"))
        mfrmMain.lstFrames.SelectedIndex = 0
        ' Replace puts d where a was.
        Click(mfrmMain.mniFrameReplace, InFolder("d.png"))
        '-- A replace whose file does not load keeps the frame.
        File.WriteAllText(InFolder("text.png"), "no image")
        ' The error box is answered with OK, and frame d stays.
        Click(mfrmMain.mniFrameReplace, InFolder("text.png"), "OK")

        Assert.Equal({"d", "c (001)", "c (002)", "b"}, FrameNames())
        Assert.Equal({"5", "8", "12", "3"}, FrameWidths())
        ' The file's width is the largest frame width, 12 from c (002). Its height is the largest
        ' height, 3, now that the 4 x 4 frame a is gone.
        Assert.Equal({"12", "3"}, {mfrmMain.txtWidth.Text, mfrmMain.txtHeight.Text})
    End Sub

    <Fact>
    Public Sub RemoveAndMoveFrames()
        ' The widths 4, 8 and 12 tell the frames apart after the moves.
        SaveAnm("walk.anm", Pattern(4, 1), Pattern(8, 1), Pattern(12, 1))
        Click(mfrmMain.mniFileOpen, InFolder("walk.anm"))

        mfrmMain.lstFrames.SelectedIndex = 2
        ' Moving up keeps the moved frame selected: walk (003) goes to index 1, giving 001, 003,
        ' 002.
        Click(mfrmMain.mniFrameMoveUp)
        Assert.Equal(1, mfrmMain.lstFrames.SelectedIndex)
        mfrmMain.lstFrames.SelectedIndex = 0
        ' Moving frame 0 down gives 003, 001, 002, and the selection follows the moved frame to
        ' index 1.
        Click(mfrmMain.mniFrameMoveDown)
        Assert.Equal({"walk (003)", "walk (001)", "walk (002)"}, FrameNames())
        ' Remove takes the selected walk (001), and the other frames keep their original numbers.
        Click(mfrmMain.mniFrameRemove)
        Assert.Equal({"walk (003)", "walk (002)"}, FrameNames())
        Assert.Equal({"12", "8"}, FrameWidths())
        Assert.Equal(PRODUCT_NAME & " - walk*", mfrmMain.Text)

        mfrmMain.lstFrames.SelectedIndex = 0
        ' Frame 0 cannot move up, so the message is answered with OK and the order stays the same.
        Assert.Equal({"Can't move the first frame any higher."}, Click(mfrmMain.mniFrameMoveUp, "OK"))
        Assert.Equal({"walk (003)", "walk (002)"}, FrameNames())
    End Sub

    <Fact>
    Public Sub PreviewShowsTheSelectedFrameOrTheCheckedFramesLayered()
        Dim bmpA As Bitmap = Pattern(5, 4)
        ' A 3 x 3 cut taken from (1, 0). The transparent pixels are set after cutting, so each
        ' image has one that the other lacks.
        Dim bmpB As Bitmap = Cut(bmpA, 1, 0, 3, 3)
        Dim bmpPreview As Bitmap

        bmpA.SetPixel(0, 3, Color.Transparent)
        bmpB.SetPixel(0, 0, Color.Transparent)
        NewAndAdd(bmpA, bmpB)

        '-- The selected frame alone.
        mfrmMain.lstFrames.SelectedIndex = 1
        bmpPreview = CType(mfrmMain.picImage.Image, Bitmap)
        ' The selected frame alone is shown at its own size.
        Assert.Equal(New Size(3, 3), bmpPreview.Size)
        Assert.Equal(bmpB.GetPixel(2, 1).ToArgb(), bmpPreview.GetPixel(2, 1).ToArgb())

        '-- The checked frames at their offsets, in the order they were checked.
        mfrmMain.updFrameLeft.Value = 2
        ' The selected frame b moves to (2, 1), the furthest its 3 x 3 size allows inside the 5 x
        ' 4 frame a.
        mfrmMain.updFrameTop.Value = 1
        mfrmMain.lstFrames.SetItemChecked(0, True)
        mfrmMain.lstFrames.SetItemChecked(1, True)
        ' The check order appears in brackets after two spaces.
        Assert.Equal({"a  [1]", "b  [2]"}, FrameNames())
        mfrmMain.optShowAllCheckedImages.Checked = True
        bmpPreview = CType(mfrmMain.picImage.Image, Bitmap)
        ' The layered preview covers the extent of the frames, 5 x 4.
        Assert.Equal(New Size(5, 4), bmpPreview.Size)
        ' b's top-left pixel lands on (2, 1) but is transparent, so bmpA shows through.
        Assert.Equal(bmpA.GetPixel(2, 1).ToArgb(), bmpPreview.GetPixel(2, 1).ToArgb())
        ' b's pixel (1, 2) lands on (2 + 1, 1 + 2) = (3, 3).
        Assert.Equal(bmpB.GetPixel(1, 2).ToArgb(), bmpPreview.GetPixel(3, 3).ToArgb())
        ' (1, 0) lies outside b, so it shows bmpA.
        Assert.Equal(bmpA.GetPixel(1, 0).ToArgb(), bmpPreview.GetPixel(1, 0).ToArgb())

        '-- Moving a checked frame draws it at its new place.
        mfrmMain.updFrameLeft.Value = 1
        ' With left set to 1, b's pixel (1, 2) moves to (2, 3).
        Assert.Equal(bmpB.GetPixel(1, 2).ToArgb(), CType(mfrmMain.picImage.Image, Bitmap).GetPixel(2, 3).ToArgb())
    End Sub

    <Fact>
    Public Sub OffsetsPlaceTheSelectedFrame()
        ' Frames of 8 x 6 and 4 x 2.
        NewAndAdd(Pattern(8, 6), Pattern(4, 2))

        mfrmMain.lstFrames.SelectedIndex = 1
        ' The ranges are 8 - 4 = 4 and 6 - 2 = 4.
        Assert.Equal({4D, 4D}, {mfrmMain.updFrameLeft.Maximum, mfrmMain.updFrameTop.Maximum})
        mfrmMain.updFrameLeft.Value = 3
        mfrmMain.updFrameTop.Value = 2
        Click(mfrmMain.mniFileSaveAs, InFolder("moved.anm"))

        ' Frame 0 keeps (0, 0), and frame 1 is saved at (3, 2).
        Assert.Equal({0, 0, 3, 2}, {OpenAnm("moved.anm").FrameHorizontalOffset(0), OpenAnm("moved.anm").FrameVerticalOffset(0), OpenAnm("moved.anm").FrameHorizontalOffset(1), OpenAnm("moved.anm").FrameVerticalOffset(1)})

        '-- Selecting a frame with a smaller range leaves its offsets as they were, and is no change.
        SaveImage("c.png", 6, 5)
        Click(mfrmMain.mniFrameAdd, InFolder("c.png"))
        Click(mfrmMain.mniFileSave)
        mfrmMain.lstFrames.SelectedIndex = 1
        ' Frame 2, at 6 x 5, allows at most 2 and 1, less than the 3 and 2 that frame 1 left in
        ' the boxes. The test expects 0 and 0 with no "*".
        mfrmMain.lstFrames.SelectedIndex = 2
        Assert.Equal({0D, 0D}, {mfrmMain.updFrameLeft.Value, mfrmMain.updFrameTop.Value})
        Assert.Equal(PRODUCT_NAME & " - moved", mfrmMain.Text)
        Click(mfrmMain.mniFileSave)
        ' After a second save, frame 1 keeps (3, 2) and frame 2 is still at (0, 0).
        Assert.Equal({3, 2, 0, 0}, {OpenAnm("moved.anm").FrameHorizontalOffset(1), OpenAnm("moved.anm").FrameVerticalOffset(1), OpenAnm("moved.anm").FrameHorizontalOffset(2), OpenAnm("moved.anm").FrameVerticalOffset(2)})

        '-- Moving a frame is a change, and the ranges follow the frames' new extent.
        mfrmMain.updFrameTop.Value = 1
        ' Moving frame 2 down one row marks a change.
        Assert.Equal(PRODUCT_NAME & " - moved*", mfrmMain.Text)
        mfrmMain.lstFrames.SelectedIndex = 0
        ' Removing the 8 x 6 frame leaves b (4 x 2 at 3, 2) and c (6 x 5).
        Click(mfrmMain.mniFrameRemove)
        mfrmMain.lstFrames.SelectedIndex = 0
        ' Moving b to left 0 first makes the extent 6 wide, which is c's own width, so c's left
        ' range becomes 0.
        mfrmMain.updFrameLeft.Value = 0
        mfrmMain.lstFrames.SelectedIndex = 1
        Assert.Equal(0D, mfrmMain.updFrameLeft.Maximum)
    End Sub

    <Fact>
    Public Sub CompressedDecidesHowTheFileIsSaved()
        SaveImage("a.png", 5, 3)
        Click(mfrmMain.mniFileNew, InFolder("a.png"))

        ' Index 1 is "No", meaning uncompressed, and choosing it counts as a change.
        mfrmMain.cboCompressed.SelectedIndex = 1
        Assert.Equal(PRODUCT_NAME & " - a*", mfrmMain.Text)
        Click(mfrmMain.mniFileSaveAs, InFolder("plain.anm"))
        ' Byte 771 is 128 in this uncompressed file and 0 after the compressed save below.
        Assert.Equal(128, File.ReadAllBytes(InFolder("plain.anm"))(771))
        ' The file is 799 bytes, and 15 equals 5 x 3, one byte for each pixel of the frame.
        Assert.Equal(772 + 4 + 8 + 15, New FileInfo(InFolder("plain.anm")).Length)
        Assert.Equal({False, True}, {OpenAnm("plain.anm").Compressed, OpenAnm("plain.anm").FrameWidth(0) = 5})

        mfrmMain.cboCompressed.SelectedIndex = 0
        Click(mfrmMain.mniFileSave)
        Assert.Equal(0, File.ReadAllBytes(InFolder("plain.anm"))(771))
        ' Saved compressed, the frame that is 5 pixels wide is read back as 8 wide.
        Assert.Equal({True, True}, {OpenAnm("plain.anm").Compressed, OpenAnm("plain.anm").FrameWidth(0) = 8})
    End Sub

    <Fact>
    Public Sub PaletteEditorRecoloursTheFrames()
        ' Pixel 0 is (30, 40, 100), which is the #1E2864 searched for in the tool tip below.
        Dim bmpA As Bitmap = SaveImage("a.png", 2, 1)
        Dim frmPalette As EditPaletteForm
        Dim pnlCell As Panel

        Click(mfrmMain.mniFileNew, InFolder("a.png"))
        Click(mfrmMain.mniPalette)
        frmPalette = AnmEditor.My.MyProject.Forms.EditPaletteForm
        Assert.True(frmPalette.Visible)
        ' The menu item stays off while the palette window is open.
        Assert.False(mfrmMain.mniPalette.Enabled)
        ' There is one cell for each entry, on a grid 24 pixels apart starting at (8, 8). Entry
        ' 17, at row 1 and column 1, is at (32, 32), and entry 255 is at 8 + 15 x 24 = 368.
        Assert.Equal(256, frmPalette.Controls.OfType(Of Panel)().Count())
        '-- Cells on a 16 x 16 grid.
        Assert.Equal({New Point(8, 8), New Point(32, 32), New Point(368, 368)}, {0, 17, 255}.Select(Function(intEntry) frmPalette.Controls.OfType(Of Panel)().Single(Function(pnl) CInt(pnl.Tag) = intEntry).Location))
        pnlCell = frmPalette.Controls.OfType(Of Panel)().Single(Function(pnl) frmPalette.tipColorValue.GetToolTip(pnl) = "#1E2864  (R: 30, G: 40, B: 100)")

        ' Clicking the cell opens the colour dialog, which is answered with the new colour, and no
        ' message box appears.
        Assert.Empty(Answer(Sub() ClickControl(pnlCell), Color.FromArgb(10, 200, 20)))
        Assert.Equal("#0AC814  (R: 10, G: 200, B: 20)", frmPalette.tipColorValue.GetToolTip(pnlCell))
        Assert.Equal(PRODUCT_NAME & " - a*", mfrmMain.Text)
        ' The preview's pixel 0 takes the new colour at once, and pixel 1 is unchanged.
        Assert.Equal(Color.FromArgb(10, 200, 20).ToArgb(), CType(mfrmMain.picImage.Image, Bitmap).GetPixel(0, 0).ToArgb())
        Assert.Equal(bmpA.GetPixel(1, 0).ToArgb(), CType(mfrmMain.picImage.Image, Bitmap).GetPixel(1, 0).ToArgb())

        ' Entries 10 to 12, the black, white and transparent entries, refuse changes with a
        ' message box that is answered with OK.
        For Each intEntry As Integer In {10, 11, 12}
            pnlCell = frmPalette.Controls.OfType(Of Panel)().Single(Function(pnl) CInt(pnl.Tag) = intEntry)
            Assert.EndsWith("palette entry can not be changed.", Assert.Single(Answer(Sub() ClickControl(pnlCell), "OK")))
        Next
    End Sub

End Class
