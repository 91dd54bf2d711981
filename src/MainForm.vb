' Edits ANM animation files held in one AnmFile object. The form opens ANM or image files, lists
' their frames, and lets frames be inserted, replaced, moved, removed, offset and exported. It
' previews either the selected frame or all checked frames layered together. Three lists are kept
' in step by index or name: lstFrameNames holds each frame's plain name, lstFrames shows that name
' plus a check-order suffix, and lstCheckedFrames holds checked names in the order they were
' checked. Each edit changes mobjAnmFile first, then the lists, then calls SetChanged and one
' RedrawImages, with mblnSupressRedrawFlag raised in between.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices

Public Class MainForm
    ''' <summary>
    ''' Names each frame from a multi-frame source as the source's base name plus a 1-based,
    ''' three-digit number. For example, the third frame of walk.anm becomes "walk (003)".
    ''' InvariantCulture keeps the digits the same on every machine.
    ''' </summary>
    Private Const FRAME_NAME_FORMAT As String = "{0} ({1:000})"

    ''' <summary>
    ''' The one document being edited. It is created in Form_Load and reused after that: New clears
    ''' it and Open reloads it in place. Frame index i here always matches item i in lstFrames and
    ''' lstFrameNames.
    ''' </summary>
    Private mobjAnmFile As AnmFile
    ''' <summary>
    ''' The path that Save writes to, and the default name offered by the dialogs. It is Nothing
    ''' while no document has been started, and the Frame Add, Insert and Replace menus use that to
    ''' start a new file instead. For an image source it holds the same path with an .anm extension.
    ''' </summary>
    Private mstrLastFileName As String

    ''' <summary>
    ''' Marks unsaved changes. It is set only through SetChanged, so the caption asterisk always
    ''' agrees with it. Closing and opening check it to decide whether to ask about saving.
    ''' </summary>
    Private mblnChanged As Boolean
    ''' <summary>
    ''' Starts as True so that control events raised before Form_Load, when mobjAnmFile is still
    ''' Nothing, cannot redraw. The redraw routines also set it while they run to block nested
    ''' redraws. Load and open routines, and a selection loading the frame's offsets, set it so the
    ''' cboCompressed and offset changes they make are not taken as user edits.
    ''' </summary>
    Private mblnSupressRedrawFlag As Boolean = True

#Region " Program Code "

    Public Sub New()
        '-- This call is required by the Windows Form Designer.
        InitializeComponent()

        '-- Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' A new file clears everything and inserts at index 0. Otherwise the index equals the current
    ''' item count, so the frames are appended after the last one.
    ''' </summary>
    Private Sub AddFrame(ByVal newfile As Boolean)
        If newfile Then
            InsertFrame(True, False, 0)
        Else
            InsertFrame(False, False, lstFrames.Items.Count)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the caption asterisk in step with mblnChanged. The EndsWith checks make repeated calls
    ''' harmless: "App - walk" becomes "App - walk*" once, and goes back only when the flag is
    ''' cleared.
    ''' </summary>
    Private Sub SetChanged(ByVal value As Boolean)
        mblnChanged = value
        If mblnChanged Then
            '-- Add asterisk to form caption to indicate that it has unsaved changes.
            If Not Me.Text.EndsWith("*", StringComparison.Ordinal) Then
                Me.Text = Me.Text + "*"
            End If
        Else
            If Me.Text.EndsWith("*", StringComparison.Ordinal) Then
                '-- Remove asterisk from end of caption to indicate that it has been saved.
                Me.Text = Me.Text.Substring(0, Me.Text.Length - 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called from the palette editor. It copies the editor's palette into the file, marks the
    ''' document changed, and redraws so the preview uses the new colors.
    ''' </summary>
    Friend Sub ApplyPaletteChanges()
        mobjAnmFile.SetPalette(EditPaletteForm.Palette)
        SetChanged(True)
        RedrawImages()
    End Sub

    ''' <summary>
    ''' mniPalette_Click disables the Palette menu while the editor is open. This re-enables it only
    ''' when the file has frames to color.
    ''' </summary>
    Friend Sub HidePaletteEditor()
        mniPalette.Enabled = (mobjAnmFile.FrameCount > 0)
        EditPaletteForm.Hide()
    End Sub

    ''' <summary>
    ''' Shared worker for Add, Insert, Replace and New. It asks for a file and loads either every
    ''' frame of an ANM file or a single image. It puts them at index, removing the frame at index
    ''' first when replace is True. The change in FrameCount then tells how many list entries to
    ''' add. If loading fails for a new file, the form returns to its empty state. If it fails in
    ''' any other case, the file and lists are left unchanged.
    ''' </summary>
    Private Sub InsertFrame(ByVal newfile As Boolean, ByVal replace As Boolean, ByVal index As Integer)
        Dim intDelta As Integer
        Dim intFrameCount As Integer
        Dim objBitmapImage As Image
        Dim objAnmFile As AnmFile
        Dim strErrorMessage As String
        Dim strFileFormat As String
        Dim strFileName As String
        Dim strFrameName As String
        Dim strRawFileName As String

        strErrorMessage = Nothing

        If newfile Then
            ofdOpenFrame.Title = "Add Initial Frame"
        Else
            ofdOpenFrame.Title = "Add Frame"
        End If

        ' Cleared so the dialog does not offer the previous pick again.
        ofdOpenFrame.FileName = String.Empty
        strFileName = GetFileName(ofdOpenFrame)

        If strFileName IsNot Nothing Then
            Me.Cursor = Cursors.WaitCursor
            ' Clearing and refilling the lists, changing the selection and setting cboCompressed
            ' all raise events. While this flag is set, those events neither redraw nor count as
            ' user edits.
            mblnSupressRedrawFlag = True

            '-- Clear anm file info if needed.
            If newfile Then
                '-- Clear file list.
                lstFrames.Items.Clear()
                lstFrameNames.Items.Clear()
                lstCheckedFrames.Items.Clear()

                '-- Reset ANM object.
                mobjAnmFile.Clear()
            End If

            ' The count before loading. The difference after loading is the number of frames that
            ' arrived.
            intFrameCount = mobjAnmFile.FrameCount

            ' The extension alone picks the loader, compared without regard to case. Any extension
            ' other than .anm is handed to Image.FromFile.
            strFileFormat = Path.GetExtension(strFileName)

            Try
                ' A replaced frame leaves the file only once the new file has loaded, so a file
                ' that fails to load keeps it.
                If strFileFormat.Equals(".ANM", StringComparison.OrdinalIgnoreCase) Then
                    '-- Read frames from ANM file.
                    objAnmFile = New AnmFile
                    objAnmFile.OpenFile(strFileName)
                    If replace Then mobjAnmFile.Remove(index)
                    mobjAnmFile.Insert(index, objAnmFile)
                Else
                    '-- Read image to be added.
                    objBitmapImage = Image.FromFile(strFileName, True)
                    If replace Then mobjAnmFile.Remove(index)
                    mobjAnmFile.Insert(index, objBitmapImage)
                End If
            Catch objException As IOException
                strErrorMessage = objException.Message
            Catch objException2 As OutOfMemoryException
                strErrorMessage = "Invalid image file."
            End Try

            If strErrorMessage Is Nothing Then
                strRawFileName = Path.GetFileNameWithoutExtension(strFileName)

                '-- Set main form caption.
                If newfile Then
                    Me.Text = My.Application.Info.ProductName + " - " + strRawFileName

                    ' An ANM source keeps its own path for Save. An image source gets the same
                    ' path with .anm instead, for example C:\art\walk.png becomes C:\art\walk.anm.
                    If strFileFormat.Equals(".ANM", StringComparison.OrdinalIgnoreCase) Then
                        mstrLastFileName = strFileName
                    Else
                        '-- Default to ANM file type.
                        mstrLastFileName = strFileName.Substring(0, strFileName.Length - Path.GetExtension(strFileName).Length) + ".anm"
                    End If

                    ' A freshly started file counts as saved. Adding to an existing file marks it
                    ' changed.
                    Call SetChanged(False)
                Else
                    Call SetChanged(True)
                End If

                ' Example: with 5 frames, inserting a 3-frame ANM gives 8, so the delta is 3. When
                ' replacing, 5 minus 1 plus 3 gives 7, so the delta is 2, and the line below
                ' brings it back to 3 list entries.
                intDelta = mobjAnmFile.FrameCount - intFrameCount

                '-- Remove old frame info if replacing an existing frame.
                If replace Then
                    ' The frame removed from the file counts among those inserted. Unchecking it
                    ' first takes its name out of lstCheckedFrames.
                    intDelta += 1
                    lstFrames.SetItemChecked(index, False)
                    ' lstFrameNames must still hold this entry while the uncheck runs, because the
                    ' ItemCheck handler reads the name at this index.
                    lstFrameNames.Items.RemoveAt(index)
                    lstFrames.Items.RemoveAt(index)
                End If

                ' A single frame keeps the plain file name. Several frames get numbered names
                ' starting at 1 for each load. For example, 3 frames from walk.anm inserted at
                ' index 2 become "walk (001)" to "walk (003)" at positions 2 to 4.
                If intDelta = 1 Then
                    '-- Add frame to list of frames.
                    lstFrameNames.Items.Insert(index, strRawFileName)
                    lstFrames.Items.Insert(index, strRawFileName)
                Else
                    '-- Add frames to list of frames.
                    For intIndex As Integer = 0 To intDelta - 1
                        With lstFrameNames.Items
                            strFrameName = String.Format(CultureInfo.InvariantCulture, FRAME_NAME_FORMAT, strRawFileName, intIndex + 1)
                            .Insert(index + intIndex, strFrameName)
                            lstFrames.Items.Insert(index + intIndex, strFrameName)
                        End With
                    Next
                End If

                ' The file's overall size can change when frames are added, so it is shown again
                ' every time.
                txtWidth.Text = mobjAnmFile.Width.ToString(CultureInfo.CurrentUICulture)
                txtHeight.Text = mobjAnmFile.Height.ToString(CultureInfo.CurrentUICulture)
                ' Compression and palette are taken from the loaded file only when it starts a new
                ' document. Adding to an existing document keeps that document's settings.
                ' cboCompressed changes made here are ignored by its handler because of the
                ' suppression flag.
                If newfile Then
                    If mobjAnmFile.Compressed Then
                        cboCompressed.SelectedIndex = 0
                    Else
                        cboCompressed.SelectedIndex = 1
                    End If

                    EditPaletteForm.Palette = mobjAnmFile.GetPalette
                End If
                ' While the palette editor is open the menu stays disabled, since the editor
                ' re-enables it on hiding.
                mniPalette.Enabled = ((mobjAnmFile.FrameCount > 0) AndAlso (Not EditPaletteForm.Visible))
                grpAnm.Visible = True
                ' Selects the first frame if nothing is selected. When the list is empty, setting
                ' index 0 throws ArgumentOutOfRangeException, which is ignored. The
                ' SelectedIndexChanged raised here still loads the frame's offsets.
                If (lstFrames.SelectedIndex < 0) Then
                    Try
                        lstFrames.SelectedIndex = 0
                    Catch objException As ArgumentOutOfRangeException
                    End Try
                End If
                grpFrame.Visible = True
            ElseIf newfile Then
                Call HidePaletteEditor()
                grpAnm.Visible = False
                grpFrame.Visible = False
                Me.Text = My.Application.Info.ProductName
                mstrLastFileName = Nothing
                Call SetChanged(False)
            End If

            ' One redraw after the whole batch, instead of one for each list change.
            mblnSupressRedrawFlag = False
            Call RedrawImages()

            Me.Cursor = Cursors.Default

            ' The error box appears after the redraw and cursor reset, so the form behind it is
            ' already current.
            If strErrorMessage IsNot Nothing Then
                MessageBox.Show("Invalid File:" + vbCrLf + vbCrLf + strErrorMessage, "File Format Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Renders the checked frames composed by GetComposedBitmap over a checkerboard, then centers
    ''' the result in pnlImage. When GetComposedBitmap returns Nothing (nothing checked, or zero
    ''' size), the picture is hidden and scrolling turned off.
    ''' </summary>
    Private Sub RedrawCheckedImages()
        Dim intHeight As Integer
        Dim intWidth As Integer
        Dim objCompositeGraphics As Graphics
        Dim objCompositeImage As Image
        Dim objComposedImage As Bitmap

        '-- Do nothing if supressing image redraws.
        If mblnSupressRedrawFlag Then
            Return
        End If

        objComposedImage = GetComposedBitmap()

        If objComposedImage IsNot Nothing Then
            Me.Cursor = Cursors.WaitCursor
            mblnSupressRedrawFlag = True

            intWidth = objComposedImage.Width
            intHeight = objComposedImage.Height
            ' The composite is an 8-bit indexed bitmap, and Graphics.FromImage cannot draw on
            ' indexed formats. So the preview is drawn on a 32-bit ARGB copy instead.
            objCompositeImage = New Bitmap(intWidth, intHeight, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            objCompositeGraphics = Graphics.FromImage(objCompositeImage)

            '-- Create background.
            For intY As Integer = 0 To intHeight - 1 Step 8
                For intX As Integer = 0 To intWidth - 1 Step 8
                    If ((intX Mod 16) = (intY Mod 16)) Then
                        objCompositeGraphics.FillRectangle(Brushes.White, intX, intY, 8, 8)
                    Else
                        objCompositeGraphics.FillRectangle(Brushes.LightGray, intX, intY, 8, 8)
                    End If
                Next
            Next

            '-- Draw image on top of background.
            objCompositeGraphics.DrawImageUnscaled(objComposedImage, 0, 0)
            objCompositeGraphics.Dispose()
            ' The indexed composite is no longer needed once drawn; only the ARGB copy is kept.
            objComposedImage.Dispose()

            '-- Center the image in the panel.
            If intWidth >= pnlImage.Width Then
                picImage.Left = 0
            Else
                picImage.Left = (pnlImage.Width - intWidth) \ 2
            End If
            If intHeight >= pnlImage.Height Then
                picImage.Top = 0
            Else
                picImage.Top = (pnlImage.Height - intHeight) \ 2
            End If

            picImage.Size = objCompositeImage.Size
            ' Scroll bars appear only when the picture overflows in some direction. TabStop
            ' follows so the panel joins the tab order only while it scrolls.
            pnlImage.AutoScroll = ((picImage.Width > pnlImage.Width) Or (picImage.Height > pnlImage.Height))
            pnlImage.TabStop = pnlImage.AutoScroll

            ' Each redraw makes a new bitmap, so the one shown before is disposed before being
            ' replaced.
            If picImage.Image IsNot Nothing Then picImage.Image.Dispose()
            picImage.Image = objCompositeImage
            picImage.Show()

            Me.Cursor = Cursors.Default
            mblnSupressRedrawFlag = False
        Else
            picImage.Hide()
            picImage.Location = New Point(0, 0)
            pnlImage.AutoScroll = False
            pnlImage.TabStop = False
        End If
    End Sub

    ''' <summary>
    ''' Picks the renderer that matches the view option. Callers use this whenever either view might
    ''' be out of date.
    ''' </summary>
    Private Sub RedrawImages()
        If optShowSelectedOnly.Checked Then
            RedrawSelectedImage()
        Else
            RedrawCheckedImages()
        End If
    End Sub

    ''' <summary>
    ''' Renders only the selected frame at its own size over the checkerboard. The frame's offsets
    ''' are not applied here, unlike in the composite view.
    ''' </summary>
    Private Sub RedrawSelectedImage()
        Dim intHeight As Integer
        Dim intWidth As Integer
        Dim objSelectedGraphics As Graphics
        Dim objSelectedImage As Image

        '-- Do nothing if supressing image redraws.
        If mblnSupressRedrawFlag Then
            Return
        End If

        If lstFrames.SelectedIndex >= 0 Then
            Me.Cursor = Cursors.WaitCursor
            mblnSupressRedrawFlag = True

            ' Frame size, not file size. The bitmap is exactly as large as this one frame.
            intWidth = mobjAnmFile.FrameWidth(lstFrames.SelectedIndex)
            intHeight = mobjAnmFile.FrameHeight(lstFrames.SelectedIndex)
            objSelectedImage = New Bitmap(intWidth, intHeight, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            objSelectedGraphics = Graphics.FromImage(objSelectedImage)

            '-- Create background.
            For intY As Integer = 0 To intHeight - 1 Step 8
                For intX As Integer = 0 To intWidth - 1 Step 8
                    If ((intX Mod 16) = (intY Mod 16)) Then
                        objSelectedGraphics.FillRectangle(Brushes.White, intX, intY, 8, 8)
                    Else
                        objSelectedGraphics.FillRectangle(Brushes.LightGray, intX, intY, 8, 8)
                    End If
                Next
            Next

            '-- Draw image on top of background.
            objSelectedGraphics.DrawImageUnscaled(mobjAnmFile.FrameImage(lstFrames.SelectedIndex), 0, 0)
            objSelectedGraphics.Dispose()

            '-- Center the image in the panel.
            If intWidth >= pnlImage.Width Then
                picImage.Left = 0
            Else
                picImage.Left = (pnlImage.Width - intWidth) \ 2
            End If
            If intHeight >= pnlImage.Height Then
                picImage.Top = 0
            Else
                picImage.Top = (pnlImage.Height - intHeight) \ 2
            End If

            picImage.Size = objSelectedImage.Size
            pnlImage.AutoScroll = ((picImage.Width > pnlImage.Width) Or (picImage.Height > pnlImage.Height))
            pnlImage.TabStop = pnlImage.AutoScroll

            If picImage.Image IsNot Nothing Then picImage.Image.Dispose()
            picImage.Image = objSelectedImage
            picImage.Show()

            Me.Cursor = Cursors.Default
            mblnSupressRedrawFlag = False
        Else
            picImage.Hide()
            picImage.Location = New Point(0, 0)
            pnlImage.AutoScroll = False
            pnlImage.TabStop = False
        End If
    End Sub

    ''' <summary>
    ''' With no document yet, Replace behaves like New: it clears and inserts at 0. Otherwise the
    ''' frame at index is swapped for the loaded frames.
    ''' </summary>
    Private Sub ReplaceFrame(ByVal newfile As Boolean, ByVal index As Integer)
        If newfile Then
            InsertFrame(True, False, 0)
        Else
            InsertFrame(False, True, index)
        End If
    End Sub

    ''' <summary>
    ''' Builds an 8-bit indexed image of all checked frames, each placed at its offsets, layered in
    ''' check order. The first pass sizes the canvas and the second copies pixel bytes. It returns
    ''' Nothing when nothing is checked. The caller receives a new bitmap and disposes it.
    ''' </summary>
    Private Function GetComposedBitmap() As Bitmap
        Dim objSourceData As Imaging.BitmapData
        Dim objTargetData As Imaging.BitmapData
        Dim objFrameImage As Bitmap
        Dim objComposedImage As Bitmap
        Dim bytSource() As Byte
        Dim bytTarget() As Byte
        Dim intSourceIndex As Integer
        Dim intHeight As Integer
        Dim intFrameIndex As Integer
        Dim intTargetIndex As Integer
        Dim intWidth As Integer
        Dim intFrameRight As Integer
        Dim intFrameBottom As Integer

        intWidth = 0
        intHeight = 0

        '-- Determine size of the composed image.
        For intChecked As Integer = 0 To lstCheckedFrames.Items.Count - 1
            ' Checked entries are names, so each one is mapped back to a frame index by linear
            ' search. The first match wins, so when names repeat, the earliest frame with that
            ' name is used. Names not found are skipped.
            intFrameIndex = -1
            For intIndex As Integer = 0 To lstFrameNames.Items.Count - 1
                If lstCheckedFrames.Items(intChecked).ToString().Equals(lstFrameNames.Items(intIndex).ToString()) Then
                    intFrameIndex = intIndex
                    Exit For
                End If
            Next
            If intFrameIndex >= 0 Then
                ' The canvas reaches from 0 to the furthest right and bottom edge. For example,
                ' frames with offset 10 and width 32, and offset 0 and width 20, give a width of
                ' max(42, 20) = 42.
                intFrameRight = mobjAnmFile.FrameHorizontalOffset(intFrameIndex) + mobjAnmFile.FrameWidth(intFrameIndex)
                intFrameBottom = mobjAnmFile.FrameVerticalOffset(intFrameIndex) + mobjAnmFile.FrameHeight(intFrameIndex)
                If intWidth < intFrameRight Then
                    intWidth = intFrameRight
                End If
                If intHeight < intFrameBottom Then
                    intHeight = intFrameBottom
                End If
            End If
        Next

        ' Happens when nothing is checked or every checked frame is zero-sized. Callers then hide
        ' the preview.
        If intWidth = 0 OrElse intHeight = 0 Then
            Return Nothing
        End If

        ' Using the same indexed format and the file's palette lets frame bytes, which are palette
        ' indices, be copied directly with no color conversion.
        objComposedImage = New Bitmap(intWidth, intHeight, Imaging.PixelFormat.Format8bppIndexed)
        objComposedImage.Palette = mobjAnmFile.GetPalette
        ' Locked WriteOnly because the whole buffer is prepared in memory and copied back in one
        ' go at the end.
        objTargetData = objComposedImage.LockBits(New Rectangle(0, 0, intWidth, intHeight), Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format8bppIndexed)

        '-- Fill with the transparent color.
        ReDim bytTarget(objTargetData.Stride * intHeight - 1)
        ' Each row in this buffer takes the row length that LockBits reports, as do the frames'
        ' rows below.
        For intIndex As Integer = 0 To bytTarget.Length - 1
            ' Every byte, row padding included, starts as index 12. Areas that no checked frame
            ' covers keep that value.
            bytTarget(intIndex) = 12
        Next

        '-- Layer the checked frames in check order.
        For intChecked As Integer = 0 To lstCheckedFrames.Items.Count - 1
            intFrameIndex = -1
            For intIndex As Integer = 0 To lstFrameNames.Items.Count - 1
                If lstCheckedFrames.Items(intChecked).ToString().Equals(lstFrameNames.Items(intIndex).ToString()) Then
                    intFrameIndex = intIndex
                    Exit For
                End If
            Next
            If intFrameIndex >= 0 Then
                objFrameImage = mobjAnmFile.FrameImage(intFrameIndex)
                ' Each frame is read as 8-bit indexed data. The bytes are copied out with the
                ' frame's own row length, and the frame is unlocked at once.
                objSourceData = objFrameImage.LockBits(New Rectangle(0, 0, objFrameImage.Width, objFrameImage.Height), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format8bppIndexed)
                ReDim bytSource(objSourceData.Stride * objFrameImage.Height - 1)
                Marshal.Copy(objSourceData.Scan0, bytSource, 0, bytSource.Length)
                objFrameImage.UnlockBits(objSourceData)

                intSourceIndex = 0
                ' Start position of the frame's top-left pixel: vertical offset times target row
                ' length plus horizontal offset. For example, a 64-byte row length and offsets (5,
                ' 3) give 3 * 64 + 5 = 197.
                intTargetIndex = mobjAnmFile.FrameVerticalOffset(intFrameIndex) * objTargetData.Stride + mobjAnmFile.FrameHorizontalOffset(intFrameIndex)
                For intY As Integer = 0 To objFrameImage.Height - 1
                    For intX As Integer = 0 To objFrameImage.Width - 1
                        ' The first checked frame is copied whole. Later frames skip bytes equal
                        ' to 12, so only their other pixels overlay what is below. A frame checked
                        ' later is drawn on top.
                        If intChecked = 0 OrElse bytSource(intSourceIndex) <> 12 Then
                            bytTarget(intTargetIndex) = bytSource(intSourceIndex)
                        End If
                        intSourceIndex += 1
                        intTargetIndex += 1
                    Next
                    ' Moves to the same column on the next target row, and skips the padding
                    ' that ends each source row.
                    intTargetIndex += (objTargetData.Stride - objFrameImage.Width)
                    intSourceIndex += (objSourceData.Stride - objFrameImage.Width)
                Next
            End If
        Next

        ' The whole buffer, padding included, is written back before unlocking.
        Marshal.Copy(bytTarget, 0, objTargetData.Scan0, bytTarget.Length)
        objComposedImage.UnlockBits(objTargetData)

        Return objComposedImage
    End Function

    ''' <summary>
    ''' Shows dialog owned by this form and returns the chosen path, or Nothing on cancel. On OK,
    ''' all five dialogs start in the chosen folder next time. An existing file comes back with its
    ''' name cased as stored on disk; a path that does not exist yet comes back as
    ''' FileInfo.FullName.
    ''' </summary>
    Private Function GetFileName(ByVal dialog As FileDialog) As String
        If dialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            Dim folder As String = Path.GetDirectoryName(dialog.FileName)
            ofdOpenAnm.InitialDirectory = folder
            ofdOpenFrame.InitialDirectory = folder
            sfdSaveAllFrames.InitialDirectory = folder
            sfdSaveAnm.InitialDirectory = folder
            sfdSaveFrame.InitialDirectory = folder

            Dim file As FileInfo = New FileInfo(dialog.FileName)
            If file.Exists Then
                '-- To preserve file name case.
                For Each name As String In Directory.GetFiles(file.DirectoryName, file.Name, SearchOption.TopDirectoryOnly)
                    Return name
                Next
            End If

            Return file.FullName
        End If

        Return Nothing
    End Function

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Before a user-initiated close of a changed, non-empty file, asks whether to save. Yes runs
    ''' Save As, and No closes without saving. Cancel, or a Save As that does not clear mblnChanged,
    ''' sets e.Cancel and keeps the form open.
    ''' </summary>
    Private Sub Form_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) _
            Handles Me.FormClosing
        Dim result As DialogResult

        '-- Prompt to save if file is being closed but has unsaved changes made.
        If (mblnChanged) AndAlso (mobjAnmFile.FrameCount > 0) AndAlso (e.CloseReason = CloseReason.UserClosing) Then
            result = MessageBox.Show("The current ANM file has changed." + vbCrLf + vbCrLf + "Do you want to save the changes?", _
                                     "Unsaved Changes Made", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning, _
                                     MessageBoxDefaultButton.Button1)
            If result = DialogResult.Yes Then
                '-- Save unsaved changes.
                mniFileSaveAs_Click(sender, e)
                ' A cancelled Save As leaves the changes unsaved, so the form stays open.
                If mblnChanged Then
                    e.Cancel = True
                    Return
                End If
            ElseIf result = DialogResult.Cancel Then
                e.Cancel = True
                Return
            End If
        End If

        ' Reached only when the close goes ahead. It hides the palette editor and blocks redraws
        ' from events raised during teardown.
        Call HidePaletteEditor()

        '-- Supress image redraws from this point on.
        mblnSupressRedrawFlag = True
    End Sub

    ''' <summary>
    ''' The AnmFile exists only from here on, so suppression is lifted only after it is created. The
    ''' first redraw finds nothing selected or checked and hides the picture.
    ''' </summary>
    Private Sub Form_Load(ByVal sender As Object, ByVal e As EventArgs) _
            Handles Me.Load
        mobjAnmFile = New AnmFile()
        mblnSupressRedrawFlag = False

        RedrawImages()
    End Sub

    ''' <summary>
    ''' Index 0 means compressed and 1 uncompressed, matching how the load routines set the box.
    ''' Changes made while suppressed are ignored, so loading a file does not mark it changed.
    ''' </summary>
    Private Sub cboCompressed_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) _
            Handles cboCompressed.SelectedIndexChanged
        If Not mblnSupressRedrawFlag Then
            mobjAnmFile.Compressed = (cboCompressed.SelectedIndex = 0)
            SetChanged(True)
        End If
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the check state changes, so e.NewValue gives the new state. Checking
    ''' appends the name to lstCheckedFrames and shows its position. Unchecking removes the name and
    ''' renumbers every checked item. For example, with A [1], B [2], C [3], unchecking B leaves A
    ''' [1] and C [2].
    ''' </summary>
    Private Sub lstFrames_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs) _
            Handles lstFrames.ItemCheck
        Dim intFrameNumber As Integer
        Dim intIndex1 As Integer
        Dim intIndex2 As Integer

        If e.NewValue = CheckState.Checked Then
            '-- Add to checked list.
            lstCheckedFrames.Items.Add(lstFrameNames.Items(e.Index).ToString())
            ' The display text gets two spaces and the check position, for example "walk (002)
            ' [3]". The plain name stays in lstFrameNames.
            lstFrames.Items(e.Index) = String.Format(CultureInfo.InvariantCulture, "{0}  [{1}]", lstFrameNames.Items(e.Index).ToString(), lstCheckedFrames.Items.Count)
        Else
            For intIndex1 = 0 To lstCheckedFrames.Items.Count - 1
                If lstCheckedFrames.Items(intIndex1).ToString().Equals(lstFrameNames.Items(e.Index).ToString()) Then
                    '-- Remove from checked list.
                    lstCheckedFrames.Items.RemoveAt(intIndex1)
                    Exit For
                End If
            Next

            '-- Update check indices.
            For intIndex1 = 0 To lstFrames.Items.Count - 1
                intFrameNumber = 0
                If lstFrames.GetItemChecked(intIndex1) Then
                    For intIndex2 = 0 To lstCheckedFrames.Items.Count - 1
                        If lstFrameNames.Items(intIndex1).ToString().Equals(lstCheckedFrames.Items(intIndex2).ToString()) Then
                            intFrameNumber = intIndex2 + 1
                            Exit For
                        End If
                    Next
                End If
                If intFrameNumber > 0 Then
                    lstFrames.Items(intIndex1) = String.Format(CultureInfo.InvariantCulture, "{0}  [{1}]", lstFrameNames.Items(intIndex1).ToString(), intFrameNumber)
                Else
                    lstFrames.Items(intIndex1) = lstFrameNames.Items(intIndex1).ToString()
                End If
            Next
        End If

        ' The single-frame view does not depend on check marks. RedrawCheckedImages also returns
        ' at once while suppressed, so checks changed by move, remove and replace do not draw
        ' midway.
        If Not optShowSelectedOnly.Checked Then
            '-- Redraw image.
            Call RedrawCheckedImages()
        End If
    End Sub

    Private Sub lstFrames_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) _
            Handles lstFrames.SelectedIndexChanged
        If lstFrames.SelectedIndex >= 0 Then
            '-- Show frame settins.
            ' The stored offsets are read first: a lower Maximum can lower the Value still shown
            ' and fire ValueChanged, which writes it into this frame until its own is set back.
            Dim intLeft As Integer = mobjAnmFile.FrameHorizontalOffset(lstFrames.SelectedIndex)
            Dim intTop As Integer = mobjAnmFile.FrameVerticalOffset(lstFrames.SelectedIndex)
            ' Loading the offsets below is no user edit, so redraws are suppressed meanwhile.
            Dim blnSupressRedrawFlag As Boolean = mblnSupressRedrawFlag
            mblnSupressRedrawFlag = True
            ' The largest offset keeps the frame inside the file, for example a 64-wide file and a
            ' 40-wide frame give 0 to 24. A frame as wide as the file gets a maximum of 0, and its
            ' box is made read-only.
            updFrameLeft.Maximum = mobjAnmFile.Width - mobjAnmFile.FrameWidth(lstFrames.SelectedIndex)
            updFrameLeft.Value = intLeft
            updFrameLeft.ReadOnly = (updFrameLeft.Maximum = Decimal.Zero)
            updFrameTop.Maximum = mobjAnmFile.Height - mobjAnmFile.FrameHeight(lstFrames.SelectedIndex)
            updFrameTop.Value = intTop
            updFrameTop.ReadOnly = (updFrameTop.Maximum = Decimal.Zero)
            ' The earlier value is restored rather than cleared. Callers such as InsertFrame may
            ' already be suppressing, and clearing here would let redraws run in the middle of
            ' their batch.
            mblnSupressRedrawFlag = blnSupressRedrawFlag
            txtFrameWidth.Text = mobjAnmFile.FrameWidth(lstFrames.SelectedIndex).ToString(CultureInfo.CurrentUICulture)
            txtFrameHeight.Text = mobjAnmFile.FrameHeight(lstFrames.SelectedIndex).ToString(CultureInfo.CurrentUICulture)
            grpFrame.Visible = True

            ' The composite view does not depend on which frame is selected, so only the
            ' single-frame view redraws.
            If optShowSelectedOnly.Checked Then
                RedrawSelectedImage()
            End If
        Else
            grpFrame.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Save and Save As both refuse an empty file, so they are greyed out when there are no frames.
    ''' </summary>
    Private Sub mniFile_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniFile.DropDownOpening
        mniFileSave.Enabled = (mobjAnmFile.FrameCount > 0)
        mniFileSaveAs.Enabled = (mobjAnmFile.FrameCount > 0)
    End Sub

    Private Sub mniFileExit_Click(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniFileExit.Click
        Me.Close()
    End Sub

    Private Sub mniFileNew_Click(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniFileNew.Click
        AddFrame(True)
    End Sub

    ''' <summary>
    ''' Replaces the whole document with an ANM file or a single image. It first offers to save
    ''' unsaved changes, then clears the lists and loads into the existing AnmFile. If loading
    ''' fails, the form returns to its empty state. The error is reported after the redraw.
    ''' </summary>
    Private Sub mniFileOpen_Click(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniFileOpen.Click
        Dim dlgResult As DialogResult
        Dim strErrorMessage As String
        Dim strFileFormat As String
        Dim strFileName As String
        Dim strRawFileName As String

        strErrorMessage = Nothing

        ' Yes runs Save As. The open goes ahead only if that saved the file.
        If mblnChanged AndAlso (mobjAnmFile.FrameCount > 0) Then
            dlgResult = MessageBox.Show("The current ANM file has changed." + vbCrLf + vbCrLf + "Do you want to save the changes?", "Unsaved Changes Made", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            If dlgResult = DialogResult.Yes Then
                '-- Save unsaved changes.
                mniFileSaveAs_Click(sender, e)
                If mblnChanged Then Return
            ElseIf dlgResult = DialogResult.Cancel Then
                Return
            End If
        End If

        ' The dialog starts with the last file's base name.
        ofdOpenAnm.FileName = Path.GetFileNameWithoutExtension(mstrLastFileName)
        strFileName = GetFileName(ofdOpenAnm)

        If strFileName IsNot Nothing Then
            Me.Cursor = Cursors.WaitCursor
            mblnSupressRedrawFlag = True

            '-- Clear file lists.
            lstFrameNames.Items.Clear()
            lstFrames.Items.Clear()
            lstCheckedFrames.Items.Clear()

            strFileFormat = Path.GetExtension(strFileName)
            Try
                If strFileFormat.Equals(".ANM", StringComparison.OrdinalIgnoreCase) Then
                    '-- Read frames from ANM file.
                    mobjAnmFile.OpenFile(strFileName)
                Else
                    mobjAnmFile.Initialize(Image.FromFile(strFileName, True))
                End If
            Catch objException As IOException
                strErrorMessage = objException.Message
            Catch objException2 As OutOfMemoryException
                strErrorMessage = "Invalid image file."
            End Try

            If strErrorMessage Is Nothing Then
                strRawFileName = Path.GetFileNameWithoutExtension(strFileName)

                '-- Set main form caption.
                Me.Text = My.Application.Info.ProductName + " - " + strRawFileName

                '-- Remember file name.
                If strFileFormat.Equals(".ANM", StringComparison.OrdinalIgnoreCase) Then
                    mstrLastFileName = strFileName
                Else
                    '-- Default to ANM file type.
                    mstrLastFileName = strFileName.Substring(0, strFileName.Length - strFileFormat.Length) + ".anm"
                End If

                '-- File no longer has unsaved changes.
                Call SetChanged(False)

                ' Frames are named the same way as in InsertFrame: a plain name for one frame,
                ' numbered names for several.
                If mobjAnmFile.FrameCount = 1 Then
                    '-- Add frame to list of frames.
                    lstFrameNames.Items.Add(strRawFileName)
                    lstFrames.Items.Add(strRawFileName, False)
                Else
                    '-- Add frames to list of frames.
                    For intIndex As Integer = 0 To mobjAnmFile.FrameCount - 1
                        lstFrameNames.Items.Add(String.Format(CultureInfo.InvariantCulture, FRAME_NAME_FORMAT, strRawFileName, intIndex + 1))
                        lstFrames.Items.Add(String.Format(CultureInfo.InvariantCulture, FRAME_NAME_FORMAT, strRawFileName, intIndex + 1), False)
                    Next
                End If

                txtWidth.Text = mobjAnmFile.Width.ToString(CultureInfo.CurrentUICulture)
                txtHeight.Text = mobjAnmFile.Height.ToString(CultureInfo.CurrentUICulture)
                ' Runs while suppressed, so the cboCompressed handler does not mark the freshly
                ' loaded file as changed.
                If mobjAnmFile.Compressed Then
                    cboCompressed.SelectedIndex = 0
                Else
                    cboCompressed.SelectedIndex = 1
                End If

                EditPaletteForm.Palette = mobjAnmFile.GetPalette
                mniPalette.Enabled = ((mobjAnmFile.FrameCount > 0) AndAlso (Not EditPaletteForm.Visible))
                grpAnm.Visible = True
                If (lstFrames.SelectedIndex < 0) Then
                    Try
                        lstFrames.SelectedIndex = 0
                    Catch objException As ArgumentOutOfRangeException
                    End Try
                End If
                grpFrame.Visible = True
            Else
                Call HidePaletteEditor()
                grpAnm.Visible = False
                grpFrame.Visible = False
                Me.Text = My.Application.Info.ProductName
                mstrLastFileName = Nothing
                Call SetChanged(False)
            End If

            mblnSupressRedrawFlag = False
            Call RedrawImages()

            '-- Reset cursor.
            Me.Cursor = Cursors.Default

            If strErrorMessage IsNot Nothing Then
                '-- Report error message.
                MessageBox.Show("Invalid ANM Format:" + vbCrLf + vbCrLf + strErrorMessage, "ANM Format Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes straight to mstrLastFileName with no dialog. For a document started from an image,
    ''' that is the derived .anm path.
    ''' </summary>
    Private Sub mniFileSave_Click(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniFileSave.Click
        If mobjAnmFile.FrameCount = 0 Then
            MessageBox.Show("No frames in file.", "Invalid Operation", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Me.Cursor = Cursors.WaitCursor

        mobjAnmFile.SaveFile(mstrLastFileName)

        SetChanged(False)

        '-- Reset cursor.
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Asks for a path and saves there. That path becomes the new target for Save and the caption
    ''' name. On cancel nothing changes and mblnChanged stays set, which the close and open handlers
    ''' check.
    ''' </summary>
    Private Sub mniFileSaveAs_Click(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniFileSaveAs.Click
        Dim strFileName As String

        If mobjAnmFile.FrameCount = 0 Then
            MessageBox.Show("No frames in file.", "Invalid Operation", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        sfdSaveAnm.FileName = Path.GetFileNameWithoutExtension(mstrLastFileName)
        strFileName = GetFileName(sfdSaveAnm)

        If strFileName IsNot Nothing Then
            Me.Cursor = Cursors.WaitCursor

            mobjAnmFile.SaveFile(strFileName)

            mstrLastFileName = strFileName
            Me.Text = My.Application.Info.ProductName + " - " + Path.GetFileNameWithoutExtension(strFileName)

            SetChanged(False)

            '-- Reset cursor.
            Me.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Sets each Frame item's state just before the menu opens. Save As needs a selected frame in
    ''' single view, or at least one check in composite view. Move Up needs a frame above the
    ''' selection, and Move Down a frame below it.
    ''' </summary>
    Private Sub mniFrame_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniFrame.DropDownOpening
        If optShowSelectedOnly.Checked Then
            mniFrameSaveAs.Enabled = ((mobjAnmFile.FrameCount > 0) AndAlso (lstFrames.SelectedIndex >= 0))
        Else
            mniFrameSaveAs.Enabled = ((mobjAnmFile.FrameCount > 0) AndAlso (lstFrames.CheckedIndices.Count > 0))
        End If
        mniFrameSaveAll.Enabled = ((mobjAnmFile.FrameCount > 0))
        mniFrameInsert.Enabled = ((mobjAnmFile.FrameCount > 0) AndAlso (lstFrames.SelectedIndex >= 0))
        mniFrameReplace.Enabled = ((mobjAnmFile.FrameCount > 0) AndAlso (lstFrames.SelectedIndex >= 0))
        mniFrameRemove.Enabled = ((mobjAnmFile.FrameCount > 0) AndAlso (lstFrames.SelectedIndex >= 0))
        mniFrameMoveUp.Enabled = ((mobjAnmFile.FrameCount > 0) AndAlso (lstFrames.SelectedIndex > 0))
        mniFrameMoveDown.Enabled = ((mobjAnmFile.FrameCount > 0) AndAlso (lstFrames.SelectedIndex >= 0) AndAlso (lstFrames.SelectedIndex < (lstFrames.Items.Count - 1)))
    End Sub

    ''' <summary>
    ''' With no document started, Add starts a new file instead of appending.
    ''' </summary>
    Private Sub mniFrameAdd_Click(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniFrameAdd.Click
        AddFrame(mstrLastFileName Is Nothing)
    End Sub

    ''' <summary>
    ''' Inserting at the selected index places the new frames before it and pushes the selected
    ''' frame down.
    ''' </summary>
    Private Sub mniFrameInsert_Click(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniFrameInsert.Click
        '-- Insert frame into frame list box before selected item.
        InsertFrame(mstrLastFileName Is Nothing, False, lstFrames.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Swaps the selected frame with the one below it in the file and in both lists, then moves the
    ''' selection with it. Redraws are held until the end.
    ''' </summary>
    Private Sub mniFrameMoveDown_Click(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniFrameMoveDown.Click
        Dim strFrameName As String

        If lstFrames.SelectedIndex < 0 Then
            MessageBox.Show("No frame is currently selected.", "Invalid Operation", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        If lstFrames.SelectedIndex = (lstFrames.Items.Count - 1) Then
            MessageBox.Show("Can't move the last frame any lower.", "Invalid Operation", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        mblnSupressRedrawFlag = True

        ' Both frames are unchecked before the swap. Through ItemCheck this drops their names from
        ' lstCheckedFrames and resets their text to plain names, so the swapped texts carry no
        ' check-order suffix.
        lstFrames.SetItemChecked(lstFrames.SelectedIndex, False)
        lstFrames.SetItemChecked(lstFrames.SelectedIndex + 1, False)

        ' The file is changed first, while the list indices still point at the same two frames.
        mobjAnmFile.MoveDown(lstFrames.SelectedIndex)

        strFrameName = lstFrames.Items(lstFrames.SelectedIndex).ToString()
        lstFrames.Items(lstFrames.SelectedIndex) = lstFrames.Items(lstFrames.SelectedIndex + 1).ToString()
        lstFrames.Items(lstFrames.SelectedIndex + 1) = strFrameName

        strFrameName = lstFrameNames.Items(lstFrames.SelectedIndex).ToString()
        lstFrameNames.Items(lstFrames.SelectedIndex) = lstFrameNames.Items(lstFrames.SelectedIndex + 1).ToString()
        lstFrameNames.Items(lstFrames.SelectedIndex + 1) = strFrameName

        ' The selection follows the moved frame. The SelectedIndexChanged raised here loads that
        ' frame's offsets while suppressed.
        lstFrames.SelectedIndex += 1
        SetChanged(True)

        mblnSupressRedrawFlag = False
        RedrawImages()
    End Sub

    ''' <summary>
    ''' Mirror of Move Down: swaps the selected frame with the one above it. It unchecks both first
    ''' for the same reason, and the selection follows the frame.
    ''' </summary>
    Private Sub mniFrameMoveUp_Click(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniFrameMoveUp.Click
        Dim strFrameName As String

        If lstFrames.SelectedIndex < 0 Then
            MessageBox.Show("No frame is currently selected.", "Invalid Operation", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        If lstFrames.SelectedIndex = 0 Then
            MessageBox.Show("Can't move the first frame any higher.", "Invalid Operation", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        mblnSupressRedrawFlag = True

        lstFrames.SetItemChecked(lstFrames.SelectedIndex, False)
        lstFrames.SetItemChecked(lstFrames.SelectedIndex - 1, False)

        mobjAnmFile.MoveUp(lstFrames.SelectedIndex)

        strFrameName = lstFrames.Items(lstFrames.SelectedIndex).ToString()
        lstFrames.Items(lstFrames.SelectedIndex) = lstFrames.Items(lstFrames.SelectedIndex - 1).ToString()
        lstFrames.Items(lstFrames.SelectedIndex - 1) = strFrameName

        strFrameName = lstFrameNames.Items(lstFrames.SelectedIndex).ToString()
        lstFrameNames.Items(lstFrames.SelectedIndex) = lstFrameNames.Items(lstFrames.SelectedIndex - 1).ToString()
        lstFrameNames.Items(lstFrames.SelectedIndex - 1) = strFrameName

        lstFrames.SelectedIndex -= 1
        SetChanged(True)

        mblnSupressRedrawFlag = False
        RedrawImages()
    End Sub

    ''' <summary>
    ''' Removes the selected frame from the file and both lists. It unchecks the frame first, while
    ''' its lstFrameNames entry still exists for the ItemCheck handler. When the last frame goes,
    ''' the palette editor and file settings are hidden. Otherwise the file size is shown again,
    ''' since it may have changed.
    ''' </summary>
    Private Sub mniFrameRemove_Click(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniFrameRemove.Click
        If lstFrames.SelectedIndex < 0 Then
            MessageBox.Show("No frame is currently selected.", "Invalid Operation", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        mblnSupressRedrawFlag = True

        lstFrames.SetItemChecked(lstFrames.SelectedIndex, False)

        mobjAnmFile.Remove(lstFrames.SelectedIndex)

        lstFrameNames.Items.RemoveAt(lstFrames.SelectedIndex)
        lstFrames.Items.RemoveAt(lstFrames.SelectedIndex)

        ' Removing the selected item leaves no frame settings to show, so the group is hidden
        ' until a new selection.
        grpFrame.Visible = False
        If (mobjAnmFile.FrameCount = 0) Then
            Call HidePaletteEditor()
            grpAnm.Visible = False
        Else
            txtWidth.Text = mobjAnmFile.Width.ToString(CultureInfo.CurrentUICulture)
            txtHeight.Text = mobjAnmFile.Height.ToString(CultureInfo.CurrentUICulture)
        End If
        SetChanged(True)

        mblnSupressRedrawFlag = False
        RedrawImages()
    End Sub

    Private Sub mniFrameReplace_Click(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniFrameReplace.Click
        ReplaceFrame(mstrLastFileName Is Nothing, lstFrames.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Writes every frame to its own file. Each file is named after the chosen path without its
    ''' extension, plus a three-digit number. The format comes from the dialog's filter index, or
    ''' from the typed extension for the remaining filter. For example, C:\out\walk.png with the PNG
    ''' filter gives C:\out\walk(001).png, C:\out\walk(002).png and so on.
    ''' </summary>
    Private Sub mniFrameSaveAll_Click(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniFrameSaveAll.Click
        Dim anmFile As AnmFile
        Dim fileExtension As String
        Dim fileName As String
        Dim rawFileName As String
        Dim saveFile As Image

        If mobjAnmFile.FrameCount = 0 Then
            MessageBox.Show("No frames in file.", "Invalid Operation", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        sfdSaveAllFrames.FileName = Path.GetFileNameWithoutExtension(mstrLastFileName)
        fileName = GetFileName(sfdSaveAllFrames)

        If Not (fileName Is Nothing) Then
            Me.Cursor = Cursors.WaitCursor

            ' The typed extension, upper-cased, is what the detect branch below chooses by.
            fileExtension = Path.GetExtension(fileName).ToUpper(CultureInfo.InvariantCulture)
            rawFileName = fileName.Substring(0, fileName.Length - Path.GetExtension(fileName).Length)
            For intIndex As Integer = 0 To mobjAnmFile.FrameCount - 1
                fileName = rawFileName + String.Format(CultureInfo.InvariantCulture, "({0:000})", intIndex + 1)
                saveFile = mobjAnmFile.FrameImage(intIndex)

                '-- Save frame by extension based on file dialog selection.
                Select Case sfdSaveAllFrames.FilterIndex
                    Case 2 'bmp
                        If Not (fileName.EndsWith(".BMP", StringComparison.OrdinalIgnoreCase)) Then
                            fileName = fileName + ".bmp"
                        End If
                        saveFile.Save(fileName, Imaging.ImageFormat.Bmp)

                    Case 3 'gif
                        If Not (fileName.EndsWith(".GIF", StringComparison.OrdinalIgnoreCase)) Then
                            fileName = fileName + ".gif"
                        End If
                        saveFile.Save(fileName, Imaging.ImageFormat.Gif)

                    Case 4 'jpg and jpeg
                        If Not fileName.EndsWith(".JPG", StringComparison.OrdinalIgnoreCase) AndAlso _
                           Not fileName.EndsWith(".JPEG", StringComparison.OrdinalIgnoreCase) AndAlso _
                           Not fileName.EndsWith(".JPE", StringComparison.OrdinalIgnoreCase) AndAlso _
                           Not fileName.EndsWith(".JFIF", StringComparison.OrdinalIgnoreCase) Then
                            fileName = fileName + ".jpg"
                        End If
                        saveFile.Save(fileName, Imaging.ImageFormat.Jpeg)

                    Case 5 'png
                        If Not (fileName.EndsWith(".PNG", StringComparison.OrdinalIgnoreCase)) Then
                            fileName = fileName + ".png"
                        End If
                        saveFile.Save(fileName, Imaging.ImageFormat.Png)

                    Case 6 'anm
                        If Not (fileName.EndsWith(".ANM", StringComparison.OrdinalIgnoreCase)) Then
                            fileName = fileName + ".anm"
                        End If
                        ' An ANM target gets one single-frame AnmFile per frame, built from the
                        ' frame image.
                        anmFile = New AnmFile(saveFile)
                        anmFile.SaveFile(fileName)

                    Case 7 'tif and tiff
                        If Not fileName.EndsWith(".TIF", StringComparison.OrdinalIgnoreCase) AndAlso _
                           Not fileName.EndsWith(".TIFF", StringComparison.OrdinalIgnoreCase) Then
                            fileName = fileName + ".tif"
                        End If
                        saveFile.Save(fileName, Imaging.ImageFormat.Tiff)

                    Case Else 'detect
                        ' The detect branch puts the typed extension back after the number. An
                        ' unknown extension is swapped for PNG, so walk(001).xyz becomes
                        ' walk(001).png.
                        fileName = fileName + Path.GetExtension(sfdSaveAllFrames.FileName)
                        Select Case fileExtension
                            Case ".ANM"
                                anmFile = New AnmFile(saveFile)
                                anmFile.SaveFile(fileName)

                            Case ".BMP"
                                saveFile.Save(fileName, Imaging.ImageFormat.Bmp)

                            Case ".GIF"
                                saveFile.Save(fileName, Imaging.ImageFormat.Gif)

                            Case ".JPG", ".JPE", ".JPEG", ".JFIF"
                                saveFile.Save(fileName, Imaging.ImageFormat.Jpeg)

                            Case ".PNG"
                                saveFile.Save(fileName, Imaging.ImageFormat.Png)

                            Case ".TIF", ".TIFF"
                                saveFile.Save(fileName, Imaging.ImageFormat.Tiff)

                            Case Else
                                fileName = Path.ChangeExtension(fileName, ".png")
                                saveFile.Save(fileName, Imaging.ImageFormat.Png)
                        End Select
                End Select
            Next

            '-- Reset cursor.
            Me.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Saves what the preview shows: the selected frame in single view, or the composite of checked
    ''' frames in composite view. The default name is the selected frame's plain name. The format
    ''' follows the same filter-index and extension rules as Save All.
    ''' </summary>
    Private Sub mniFrameSaveAs_Click(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniFrameSaveAs.Click
        Dim anmFile As AnmFile
        Dim fileExtension As String
        Dim fileName As String
        Dim saveFile As Image

        If lstFrames.SelectedIndex < 0 Then
            MessageBox.Show("No frame is currently selected.", "Invalid Operation", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        sfdSaveFrame.FileName = lstFrameNames.Items(lstFrames.SelectedIndex).ToString()
        fileName = GetFileName(sfdSaveFrame)

        If Not (fileName Is Nothing) Then
            Me.Cursor = Cursors.WaitCursor

            fileExtension = Path.GetExtension(fileName).ToUpper(CultureInfo.InvariantCulture)
            If optShowSelectedOnly.Checked Then
                saveFile = mobjAnmFile.FrameImage(lstFrames.SelectedIndex)
            Else
                ' GetComposedBitmap builds a new bitmap for this call, so it is disposed after
                ' saving. The single-frame image came from mobjAnmFile and is not.
                saveFile = GetComposedBitmap
            End If

            '-- Save frame by extension based on file dialog selection.
            Select Case sfdSaveFrame.FilterIndex
                Case 2 'bmp
                    If Not (fileName.EndsWith(".BMP", StringComparison.OrdinalIgnoreCase)) Then
                        fileName = fileName + ".bmp"
                    End If
                    saveFile.Save(fileName, Imaging.ImageFormat.Bmp)

                Case 3 'gif
                    If Not (fileName.EndsWith(".GIF", StringComparison.OrdinalIgnoreCase)) Then
                        fileName = fileName + ".gif"
                    End If
                    saveFile.Save(fileName, Imaging.ImageFormat.Gif)

                Case 4 'jpg and jpeg
                    If Not fileName.EndsWith(".JPG", StringComparison.OrdinalIgnoreCase) AndAlso _
                       Not fileName.EndsWith(".JPEG", StringComparison.OrdinalIgnoreCase) AndAlso _
                       Not fileName.EndsWith(".JPE", StringComparison.OrdinalIgnoreCase) AndAlso _
                       Not fileName.EndsWith(".JFIF", StringComparison.OrdinalIgnoreCase) Then
                        fileName = fileName + ".jpg"
                    End If
                    saveFile.Save(fileName, Imaging.ImageFormat.Jpeg)

                Case 5 'png
                    If Not (fileName.EndsWith(".PNG", StringComparison.OrdinalIgnoreCase)) Then
                        fileName = fileName + ".png"
                    End If
                    saveFile.Save(fileName, Imaging.ImageFormat.Png)

                Case 6 'anm
                    If Not (fileName.EndsWith(".ANM", StringComparison.OrdinalIgnoreCase)) Then
                        fileName = fileName + ".anm"
                    End If
                    anmFile = New AnmFile(saveFile)
                    anmFile.SaveFile(fileName)

                Case 7 'tif and tiff
                    If Not fileName.EndsWith(".TIF", StringComparison.OrdinalIgnoreCase) AndAlso _
                       Not fileName.EndsWith(".TIFF", StringComparison.OrdinalIgnoreCase) Then
                        fileName = fileName + ".tif"
                    End If
                    saveFile.Save(fileName, Imaging.ImageFormat.Tiff)

                Case Else 'detect
                    ' The detect branch uses the typed extension. An unknown or missing one gets
                    ' .png appended, so "frame.xyz" is saved as "frame.xyz.png".
                    Select Case fileExtension
                        Case ".ANM"
                            anmFile = New AnmFile(saveFile)
                            anmFile.SaveFile(fileName)

                        Case ".BMP"
                            saveFile.Save(fileName, Imaging.ImageFormat.Bmp)

                        Case ".GIF"
                            saveFile.Save(fileName, Imaging.ImageFormat.Gif)

                        Case ".JPG", ".JPE", ".JPEG", ".JFIF"
                            saveFile.Save(fileName, Imaging.ImageFormat.Jpeg)

                        Case ".PNG"
                            saveFile.Save(fileName, Imaging.ImageFormat.Png)

                        Case ".TIF", ".TIFF"
                            saveFile.Save(fileName, Imaging.ImageFormat.Tiff)

                        Case Else
                            fileName = fileName + ".png"
                            saveFile.Save(fileName, Imaging.ImageFormat.Png)
                    End Select
            End Select
            If optShowAllCheckedImages.Checked Then
                saveFile.Dispose()
            End If

            '-- Reset cursor.
            Me.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Opens the palette editor modeless and owned by this form, loaded with the current palette.
    ''' It disables the menu so only one editor is open. HidePaletteEditor re-enables it.
    ''' </summary>
    Private Sub mniPalette_Click(ByVal sender As Object, ByVal e As EventArgs) _
            Handles mniPalette.Click
        mniPalette.Enabled = False
        EditPaletteForm.Palette = mobjAnmFile.GetPalette
        EditPaletteForm.ParentMainForm = Me
        EditPaletteForm.Show(Me)
    End Sub

    ''' <summary>
    ''' Switching the view mode re-renders with the newly chosen renderer.
    ''' </summary>
    Private Sub optShowSelectedOnly_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
            Handles optShowSelectedOnly.CheckedChanged
        RedrawImages()
    End Sub

    Private Sub optShowAllCheckedImages_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
            Handles optShowAllCheckedImages.CheckedChanged
        RedrawImages()
    End Sub

    ''' <summary>
    ''' Applies the same centering and scroll rule as the renderers, using the picture's current
    ''' size. A hidden picture has nothing to place.
    ''' </summary>
    Private Sub pnlImage_Resize(ByVal sender As Object, ByVal e As EventArgs) _
            Handles pnlImage.Resize
        If picImage.Visible Then
            '-- Center the image in the panel.
            If picImage.Width >= pnlImage.Width Then
                picImage.Left = 0
            Else
                picImage.Left = (pnlImage.Width - picImage.Width) \ 2
            End If
            If picImage.Height >= pnlImage.Height Then
                picImage.Top = 0
            Else
                picImage.Top = (pnlImage.Height - picImage.Height) \ 2
            End If

            pnlImage.AutoScroll = ((picImage.Width > pnlImage.Width) Or (picImage.Height > pnlImage.Height))
            pnlImage.TabStop = pnlImage.AutoScroll
        End If
    End Sub

    Private Sub updFrameLeft_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) _
            Handles updFrameLeft.ValueChanged
        ' Also fires when a selection loads the stored offset, which writes the same value back
        ' while redraws are suppressed. Otherwise the user moved the frame.
        mobjAnmFile.FrameHorizontalOffset(lstFrames.SelectedIndex) = Convert.ToInt32(updFrameLeft.Value)
        If Not mblnSupressRedrawFlag Then
            SetChanged(True)
            RedrawImages()
        End If
    End Sub

    Private Sub updFrameTop_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) _
            Handles updFrameTop.ValueChanged
        ' Same as the horizontal handler. The offset is always stored, but the document is marked
        ' changed and redrawn only when the change did not come from loading a selection.
        mobjAnmFile.FrameVerticalOffset(lstFrames.SelectedIndex) = Convert.ToInt32(updFrameTop.Value)
        If Not mblnSupressRedrawFlag Then
            SetChanged(True)
            RedrawImages()
        End If
    End Sub

#End Region

End Class
