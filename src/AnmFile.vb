Imports System.Drawing.Imaging

''' <summary>
''' Represents an .ANM graphics file.
''' </summary>
Public Class AnmFile
    ''' <summary>
    ''' 0 means not yet computed. Width and Height derive it from the frames, and every frame
    ''' addition, removal, move or image change resets it to 0.
    ''' </summary>
    Private mintWidth As Integer
    Private mintHeight As Integer
    Private mpalPalette As ColorPalette = CreatePalette()
    Private mblnCompressed As Boolean = True
    Private mintFrameCount As Integer
    ''' <summary>
    ''' Parallel per-frame arrays. Only the first mintFrameCount entries are in use, and Clear
    ''' leaves the arrays in place.
    ''' </summary>
    Private mbmpFrameImage() As Bitmap
    Private mintFrameLeft() As Integer
    Private mintFrameTop() As Integer
    ''' <summary>
    ''' Single-entry lookup cache for GetPaletteIndexForColor. -1 means empty.
    ''' </summary>
    Private mintLastArgb As Integer
    Private mintLastArgbIndex As Integer = -1
    Private mblnIsDisposed As Boolean
    ''' <summary>
    ''' Initializes an empty .ANM file.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Initializes a new .ANM file and adds a frame to it.
    ''' </summary>
    ''' <param name="img">An <see cref="Image"/> that represents a frame
    ''' to initialize this .ANM file with.</param>
    Public Sub New(ByVal img As Image)
        Initialize(img)
    End Sub
    ''' <summary>
    ''' Initializes a new .ANM file by copying another object.
    ''' </summary>
    ''' <param name="anm">An .ANM object to copy frames from.</param>
    Public Sub New(ByVal anm As AnmFile)
        Initialize(anm)
    End Sub
    ''' <summary>
    ''' Gets the number of colors used in the palette of this .ANM file.
    ''' </summary>
    Public ReadOnly Property ColorCount() As Integer
        Get
            ' Counts distinct RGB values, so entries that differ only in alpha, such as
            ' transparent and opaque blue, count once.
            Dim colors As New Dictionary(Of Integer, Integer)(256)
            Dim i As Integer
            For i = 0 To 255
                colors(mpalPalette.Entries(i).ToArgb And &HFFFFFF) = 0
            Next i
            Return colors.Count
        End Get
    End Property
    ''' <summary>
    ''' Gets or sets a <see cref="Boolean"/> value that determines whether
    ''' this <see cref="AnmFile"/> is compressed or not.
    ''' </summary>
    Public Property Compressed() As Boolean
        Get
            Return mblnCompressed
        End Get
        Set(value As Boolean)
            mblnCompressed = value
        End Set
    End Property
    ''' <summary>
    ''' Gets the number of frames contained in this ANM file.
    ''' </summary>
    Public ReadOnly Property FrameCount() As Integer
        Get
            Return mintFrameCount
        End Get
    End Property
    ''' <summary>
    ''' Gets the height of a frame.
    ''' </summary>
    ''' <param name="index">The index of the target frame.</param>
    ''' <returns>The height of the specified frame.</returns>
    Default Public ReadOnly Property FrameHeight(ByVal index As Integer) As Integer
        Get
            If index < 0 OrElse index >= mintFrameCount Then
                Throw New ArgumentOutOfRangeException("index")
            End If
            Return mbmpFrameImage(index).Height
        End Get
    End Property
    ''' <summary>
    ''' Gets or sets the X-axis offset of a frame in this ANM file.
    ''' </summary>
    ''' <param name="index">The index of the frame</param>
    ''' <returns>The X-axis offset of the specified frame.
    ''' </returns>
    Public Property FrameHorizontalOffset( _
        ByVal index As Integer) _
        As Integer

        Get
            If index < 0 OrElse index >= mintFrameCount Then
                Throw New ArgumentOutOfRangeException("index")
            End If
            Return mintFrameLeft(index)
        End Get
        Set(value As Integer)
            If index < 0 OrElse index >= mintFrameCount Then
                Throw New ArgumentOutOfRangeException("index")
            End If
            ' The offset must lie inside the current drawing area as computed by Width.
            If value < 0 OrElse value >= Width Then
                Throw New ArgumentOutOfRangeException("value")
            End If
            mintFrameLeft(index) = value
            mintWidth = 0
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets an image of a frame.
    ''' </summary>
    ''' <param name="index">The index of the target frame.</param>
    ''' <returns>A <see cref="Bitmap"/> that represents an image of the
    ''' specified frame.</returns>
    Public Property FrameImage(ByVal index As Integer) As Bitmap
        Get
            If index < 0 OrElse index >= mintFrameCount Then
                Throw New ArgumentOutOfRangeException("index")
            End If
            ' A copy is returned, so edits by the caller do not reach the stored frame.
            Return CloneBitmap(mbmpFrameImage(index))
        End Get
        Set(value As Bitmap)
            If index < 0 OrElse index >= mintFrameCount Then
                Throw New ArgumentOutOfRangeException("index")
            End If
            If value Is Nothing Then
                Throw New ArgumentNullException("value")
            End If
            ' The frame is remapped onto this file's palette, and the caller keeps ownership of
            ' value.
            mbmpFrameImage(index) = EnforcePalette(value)
            mintWidth = 0
            mintHeight = 0
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the Y-axis offset of a frame in this ANM file.
    ''' </summary>
    ''' <param name="index">The index of the frame</param>
    ''' <returns>The Y-axis offset of the specified frame.
    ''' </returns>
    Public Property FrameVerticalOffset( _
        ByVal index As Integer) _
        As Integer

        Get
            If index < 0 OrElse index >= mintFrameCount Then
                Throw New ArgumentOutOfRangeException("index")
            End If
            Return mintFrameTop(index)
        End Get
        Set(value As Integer)
            If index < 0 OrElse index >= mintFrameCount Then
                Throw New ArgumentOutOfRangeException("index")
            End If
            If value < 0 OrElse value >= Height Then
                Throw New ArgumentOutOfRangeException("value")
            End If
            mintFrameTop(index) = value
            mintHeight = 0
        End Set
    End Property
    ''' <summary>
    ''' Gets the width of a frame.
    ''' </summary>
    ''' <param name="index">The index of the target frame.</param>
    ''' <returns>The width of the specified frame.</returns>
    Public ReadOnly Property FrameWidth(ByVal index As Integer) As Integer
        Get
            If index < 0 OrElse index >= mintFrameCount Then
                Throw New ArgumentOutOfRangeException("index")
            End If
            Return mbmpFrameImage(index).Width
        End Get
    End Property
    ''' <summary>
    ''' Gets the height of the drawing area of this ANM file.
    ''' </summary>
    Public ReadOnly Property Height() As Integer
        Get
            ' Derived as the largest top + height over all frames; top 5 with height 10 gives 15.
            ' With no frames it stays 0 and is recomputed on every call.
            If mintHeight = 0 Then
                Dim i As Integer
                For i = 0 To mintFrameCount - 1
                    If mintHeight < _
                        mintFrameTop(i) + mbmpFrameImage(i).Height _
                    Then _
                        mintHeight = mintFrameTop(i) + mbmpFrameImage(i).Height
                Next i
            End If
            Return mintHeight
        End Get
    End Property
    ''' <summary>
    ''' Gets the width of the drawing area of this ANM file.
    ''' </summary>
    Public ReadOnly Property Width() As Integer
        Get
            ' Derived as the largest left + width over all frames, in the same way as Height.
            If mintWidth = 0 Then
                Dim i As Integer
                For i = 0 To mintFrameCount - 1
                    If mintWidth < _
                        mintFrameLeft(i) + mbmpFrameImage(i).Width _
                    Then _
                        mintWidth = mintFrameLeft(i) + mbmpFrameImage(i).Width
                Next i
            End If
            Return mintWidth
        End Get
    End Property
    ''' <summary>
    ''' Adds an image as a new frame at the end of the Anm file.
    ''' </summary>
    ''' <param name="img">An <see cref="Image"/> that represents a frame
    ''' to add to this .ANM file.</param>
    ''' <remarks>
    ''' All the colors used in the image may only be of the 253 colors used
    ''' in the specified image.
    ''' </remarks>
    Public Sub Add(ByVal img As Image)
        Dim fc As Integer = 1
        Dim bmp As Bitmap
        If img Is Nothing Then Throw New ArgumentNullException("img")
        ' Only the first image sets the palette. Later images are mapped onto it by
        ' EnforcePalette.
        If mintFrameCount = 0 Then
            SetPaletteFromImage(img)
        End If
        ' An animated image contributes one frame per time frame.
        If ImageAnimator.CanAnimate(img) Then
            fc = img.GetFrameCount(FrameDimension.Time)
        End If
        ReDim Preserve mbmpFrameImage(mintFrameCount + fc - 1)
        ReDim Preserve mintFrameLeft(mintFrameCount + fc - 1)
        ReDim Preserve mintFrameTop(mintFrameCount + fc - 1)
        For i = 0 To fc - 1
            If fc > 1 Then
                ' new Bitmap(img) copies the active frame, so that frame must be selected first.
                img.SelectActiveFrame(FrameDimension.Time, i)
            End If
            bmp = New Bitmap(img)
            mbmpFrameImage(mintFrameCount + i) = EnforcePalette(bmp)
            ' EnforcePalette returns a separate bitmap, so the temporary copy can be released.
            bmp.Dispose()
        Next i
        mintFrameCount += fc
        mintWidth = 0
        mintHeight = 0
    End Sub
    ''' <summary>
    ''' Copies a single <see cref="AnmFile"/> to the end of this .ANM file.
    ''' </summary>
    ''' <param name="anm">An <see cref="AnmFile"/> to copy from.</param>
    ''' <remarks>
    ''' The palette of the source is ignored if the target .ANM file already
    ''' contains at least a single frame.
    ''' </remarks>
    Public Sub Add(ByVal anm As AnmFile)
        Dim fc As Integer
        If anm Is Nothing Then Throw New ArgumentNullException("anm")
        fc = anm.mintFrameCount
        If fc > 0 Then
            ' An empty target takes over the source's palette and compression setting.
            If mintFrameCount = 0 Then
                For i = 0 To 255
                    mpalPalette.Entries(i) = anm.mpalPalette.Entries(i)
                Next i
                mblnCompressed = anm.mblnCompressed
                mintLastArgbIndex = -1
            End If
            ReDim Preserve mbmpFrameImage(mintFrameCount + fc - 1)
            ReDim Preserve mintFrameLeft(mintFrameCount + fc - 1)
            ReDim Preserve mintFrameTop(mintFrameCount + fc - 1)
            For i = 0 To fc - 1
                ' With the palette just copied the indices already match, so a clone is enough.
                ' Otherwise frames are remapped onto this palette.
                If mintFrameCount = 0 Then
                    mbmpFrameImage(mintFrameCount + i) = _
                        CloneBitmap(anm.mbmpFrameImage(i))
                Else
                    mbmpFrameImage(mintFrameCount + i) = _
                        EnforcePalette(anm.mbmpFrameImage(i))
                End If
                mintFrameLeft(mintFrameCount + i) = anm.mintFrameLeft(i)
                mintFrameTop(mintFrameCount + i) = anm.mintFrameTop(i)
            Next i
            mintFrameCount += fc
            mintWidth = 0
            mintHeight = 0
        End If
    End Sub
    ''' <summary>
    ''' Inserts an image at the specified location.
    ''' </summary>
    ''' <param name="index">The index to insert to.</param>
    ''' <param name="img">An <see cref="Image"/> that represents a frame
    ''' to add to this .ANM file.</param>
    ''' <remarks>
    ''' All the colors used in the image may only be of the 253 colors used
    ''' in the specified image.
    ''' </remarks>
    Public Sub Insert(ByVal index As Integer, ByVal img As Image)
        Dim bmp As Bitmap
        Dim fc As Integer = 1
        ' index may equal FrameCount, which appends.
        If index < 0 Or index > mintFrameCount Then Throw _
            New ArgumentOutOfRangeException("index")
        If img Is Nothing Then Throw New ArgumentNullException("img")
        If mintFrameCount = 0 Then
            SetPaletteFromImage(img)
        End If
        If ImageAnimator.CanAnimate(img) Then
            fc = img.GetFrameCount(FrameDimension.Time)
        End If
        ReDim Preserve mbmpFrameImage(mintFrameCount + fc - 1)
        ReDim Preserve mintFrameLeft(mintFrameCount + fc - 1)
        ReDim Preserve mintFrameTop(mintFrameCount + fc - 1)
        ' Existing frames shift up by fc, working from the end backwards so no slot is overwritten
        ' before it is moved.
        For i = mintFrameCount - 1 To index Step -1
            mbmpFrameImage(i + fc) = CloneBitmap(mbmpFrameImage(i))
            mintFrameLeft(i + fc) = mintFrameLeft(i)
            mintFrameTop(i + fc) = mintFrameTop(i)
        Next i
        For i = 0 To fc - 1
            If fc > 1 Then
                img.SelectActiveFrame(FrameDimension.Time, i)
            End If
            bmp = New Bitmap(img)
            mbmpFrameImage(index + i) = EnforcePalette(bmp)
            bmp.Dispose()
        Next i
        mintFrameCount += fc
        mintWidth = 0
        mintHeight = 0
    End Sub
    ''' <summary>
    ''' Inserts an <see cref="AnmFile"/> at the specified location.
    ''' </summary>
    ''' <param name="index">The index to insert to.</param>
    ''' <param name="anm">An <see cref="AnmFile"/> to copy from.</param>
    ''' <remarks>
    ''' The palette of the source is ignored if the target .ANM file already
    ''' contains at least one frame.
    ''' </remarks>
    Public Sub Insert(ByVal index As Integer, ByVal anm As AnmFile)
        Dim fc As Integer
        If index < 0 Or index > mintFrameCount Then Throw _
            New ArgumentOutOfRangeException("index")
        If anm Is Nothing Then Throw New ArgumentNullException("anm")
        fc = anm.mintFrameCount
        If fc > 0 Then
            If mintFrameCount = 0 Then
                For i = 0 To 255
                    mpalPalette.Entries(i) = anm.mpalPalette.Entries(i)
                Next i
                mblnCompressed = anm.mblnCompressed
                mintLastArgbIndex = -1
            End If
            ReDim Preserve mbmpFrameImage(mintFrameCount + fc - 1)
            ReDim Preserve mintFrameLeft(mintFrameCount + fc - 1)
            ReDim Preserve mintFrameTop(mintFrameCount + fc - 1)
            For i = mintFrameCount - 1 To index Step -1
                mbmpFrameImage(i + fc) = CloneBitmap(mbmpFrameImage(i))
                mintFrameLeft(i + fc) = mintFrameLeft(i)
                mintFrameTop(i + fc) = mintFrameTop(i)
            Next i
            For i = 0 To fc - 1
                If mintFrameCount = 0 Then
                    mbmpFrameImage(index + i) = _
                        CloneBitmap(anm.mbmpFrameImage(i))
                Else
                    mbmpFrameImage(index + i) = _
                        EnforcePalette(anm.mbmpFrameImage(i))
                End If
                mintFrameLeft(index + i) = anm.mintFrameLeft(i)
                mintFrameTop(index + i) = anm.mintFrameTop(i)
            Next i
            mintFrameCount += fc
            mintWidth = 0
            mintHeight = 0
        End If
    End Sub
    ''' <summary>
    ''' Clears all frames from the current <see cref="AnmFile"/> instance.
    ''' </summary>
    Public Sub Clear()
        ' The palette is kept. Because the count is 0, the next Add or Insert rebuilds it or takes
        ' it over from the source.
        mintFrameCount = 0
        mintWidth = 0
        mintHeight = 0
        mblnCompressed = True
        mintLastArgbIndex = -1
    End Sub
    ''' <summary>
    ''' Gets the palette of this <see cref="AnmFile"/> instance.
    ''' </summary>
    ''' <returns>A clone of the palette object of this .ANM instance.</returns>
    Public Function GetPalette() As ColorPalette
        ' A copy is returned, so changes by the caller do not alter this file.
        Dim palCopy As ColorPalette = CreatePalette()
        For i = 0 To 255
            palCopy.Entries(i) = mpalPalette.Entries(i)
        Next i
        Return palCopy
    End Function
    ''' <summary>
    ''' Initializes the <see cref="AnmFile"/> with a
    ''' <see cref="Image"/> object.
    ''' </summary>
    ''' <param name="img">An <see cref="Image"/> that represents a frame
    ''' to initialize this .ANM file with.</param>
    ''' <remarks>
    ''' All the colors used in the image may only be of the 253 colors used
    ''' in the specified image.
    ''' </remarks>
    Public Sub Initialize(ByVal img As Image)
        If img Is Nothing Then Throw New ArgumentNullException("img")
        ' Clear runs first so Add sees an empty file and takes the palette from the new source.
        Clear()
        Add(img)
    End Sub
    ''' <summary>
    ''' Initializes the <see cref="AnmFile"/> with another
    ''' <see cref="AnmFile"/> object.
    ''' </summary>
    ''' <param name="anm">An <see cref="AnmFile"/> that represents the
    ''' object to initialize from.</param>
    ''' <remarks>
    ''' The palette of the source is ignored if the target .ANM file already
    ''' contains at least one frame.
    ''' </remarks>
    Public Sub Initialize(ByVal anm As AnmFile)
        If anm Is Nothing Then Throw New ArgumentNullException("anm")
        Clear()
        Add(anm)
    End Sub
    ''' <summary>
    ''' Moves a frame down in the frame order.
    ''' </summary>
    ''' <param name="index">The index of the frame to change the order.</param>
    Public Sub MoveDown(ByVal index As Integer)
        ' index must have a following frame.
        If index < 0 OrElse index >= mintFrameCount - 1 Then _
            Throw New ArgumentOutOfRangeException("index")
        Dim bmp As Bitmap
        bmp = mbmpFrameImage(index)
        mbmpFrameImage(index) = mbmpFrameImage(index + 1)
        mbmpFrameImage(index + 1) = bmp
        Dim i As Integer = mintFrameLeft(index)
        mintFrameLeft(index) = mintFrameLeft(index + 1)
        mintFrameLeft(index + 1) = i
        i = mintFrameTop(index)
        mintFrameTop(index) = mintFrameTop(index + 1)
        mintFrameTop(index + 1) = i
    End Sub
    ''' <summary>
    ''' Moves a frame up in the frame order.
    ''' </summary>
    ''' <param name="index">The index of the frame to change the order.</param>
    Public Sub MoveUp(ByVal index As Integer)
        ' index must have a preceding frame.
        If index <= 0 OrElse index > mintFrameCount - 1 Then _
            Throw New ArgumentOutOfRangeException("index")
        Dim bmp As Bitmap
        bmp = mbmpFrameImage(index)
        mbmpFrameImage(index) = mbmpFrameImage(index - 1)
        mbmpFrameImage(index - 1) = bmp
        Dim i As Integer = mintFrameLeft(index)
        mintFrameLeft(index) = mintFrameLeft(index - 1)
        mintFrameLeft(index - 1) = i
        i = mintFrameTop(index)
        mintFrameTop(index) = mintFrameTop(index - 1)
        mintFrameTop(index - 1) = i
    End Sub
    ''' <summary>
    ''' Opens and loads the specified .ANM file.
    ''' </summary>
    ''' <param name="path">The path of the file to open.</param>
    Public Sub OpenFile(ByVal path As String)
        ' Layout read here: 256 palette triples in B, G, R order (768 bytes), a 16-bit
        ' little-endian frame count, a 16-bit flags word, and one 32-bit offset per frame. Then
        ' each frame has an 8-byte header (left, top, width, height, each 16-bit) followed by its
        ' pixel data.
        Dim byteArray() As Byte
        Dim b1 As Integer
        Dim b2 As Integer
        Dim b3 As Integer
        Dim b4 As Integer
        Dim alpha As Integer
        Dim flags As Integer
        Dim i1 As Integer
        Dim frameCount As Integer
        Dim frameSize() As Integer
        Dim frameOffset() As Integer
        Dim imagestart As Integer
        Dim w As Integer
        Dim h As Integer
        Dim frameAddress As Long
        ' Existing frames are discarded first. mintFrameCount is set only at the end, so a load
        ' that throws leaves no frames, though the palette may already be partly replaced.
        Clear()
        If path Is Nothing Then Throw New ArgumentNullException("path")
        Dim strPath As String = System.IO.Path.GetFullPath(path)
        If System.IO.File.Exists(strPath) = False Then _
            Throw New System.IO.FileNotFoundException( _
                "File not found: " & strPath)
        Dim fs As System.IO.FileStream = System.IO.File.OpenRead(strPath)
        For i1 = 0 To 255
            b1 = fs.ReadByte()
            b2 = fs.ReadByte()
            b3 = fs.ReadByte()
            If b1 < 0 OrElse b2 < 0 OrElse b3 < 0 Then _
                Throw New System.IO.EndOfStreamException( _
                    "Unexpected end of file.")
            ' Pure blue is read with alpha 0 and every other entry as opaque. The file stores no
            ' alpha.
            If b1 = 255 AndAlso b2 = 0 AndAlso b3 = 0 Then
                alpha = 0
            Else
                alpha = 255
            End If
            mpalPalette.Entries(i1) = _
                Color.FromArgb(alpha, b3, b2, b1)
        Next i1
        b1 = fs.ReadByte()
        b2 = fs.ReadByte()
        If b1 < 0 OrElse b2 < 0 Then _
            Throw New System.IO.EndOfStreamException( _
                "Unexpected end of file.")
        ' The count is little-endian: bytes 2C 01 give 012Ch = 300.
        frameCount = b1 + (b2 << 8)
        If frameCount = 0 Then _
            Throw New System.IO.IOException( _
                "Invalid frame count: " & _
                frameCount.ToString(Globalization.CultureInfo. _
                    InvariantCulture))
        b1 = fs.ReadByte()
        b2 = fs.ReadByte()
        If b1 < 0 OrElse b2 < 0 Then _
            Throw New System.IO.EndOfStreamException( _
                "Unexpected end of file.")
        flags = b1 + (b2 << 8)
        ' Only bit 15 may be set. 0 means compressed and 8000h means uncompressed, as SaveFile
        ' writes.
        If (flags And &H7FFF) <> 0 Then _
            Throw New System.IO.IOException( _
                "Invalid flags value: " & _
                flags.ToString("X4", Globalization.CultureInfo. _
                    InvariantCulture) & "h")
        ReDim mbmpFrameImage(frameCount - 1)
        ReDim mintFrameLeft(frameCount - 1)
        ReDim mintFrameTop(frameCount - 1)
        ReDim frameOffset(frameCount - 1)
        ReDim frameSize(frameCount - 1)
        ' Offsets are relative to this position, byte 772 (768 palette bytes plus 4 header bytes).
        imagestart = CInt(fs.Position)
        For i1 = 0 To frameCount - 1
            b1 = fs.ReadByte()
            b2 = fs.ReadByte()
            b3 = fs.ReadByte()
            b4 = fs.ReadByte()
            If b1 < 0 OrElse b2 < 0 OrElse _
                b3 < 0 OrElse b4 < 0 Then _
                Throw New System.IO.EndOfStreamException( _
                    "Unexpected end of file.")
            ' The offset is built as Long so one with a high top byte cannot overflow before the
            ' range check.
            frameAddress = CLng(imagestart) + b1 + (CLng(b2) << 8) + _
                (CLng(b3) << 16) + (CLng(b4) << 24)
            ' Each offset must leave room for an 8-byte header before the end of the file and lie
            ' at least 8 bytes after the previous one, so frames are stored in ascending order.
            If frameAddress < 776 + 16 * i1 OrElse _
                frameAddress > fs.Length - 8 OrElse _
                (i1 > 0 AndAlso _
                    frameAddress < CLng(frameOffset(i1 - 1)) + 8) Then _
                Throw New System.IO.IOException( _
                    "Invalid frame offset: " & _
                    frameAddress.ToString(Globalization.CultureInfo. _
                        InvariantCulture))
            frameOffset(i1) = CInt(frameAddress)
            ' A frame's data size is the gap to the next frame minus its own 8-byte header. The
            ' last frame runs to the end of the file.
            If i1 > 0 Then frameSize(i1 - 1) = _
                frameOffset(i1) - frameOffset(i1 - 1) - 8
        Next i1
        frameSize(frameCount - 1) = CInt(fs.Length) - _
            frameOffset(frameCount - 1) - 8
        ' Headers and data are read in sequence without seeking, so frames must follow the offset
        ' table back to back in table order.
        For i1 = 0 To frameCount - 1
            b1 = fs.ReadByte()
            b2 = fs.ReadByte()
            If b1 < 0 OrElse b2 < 0 Then _
                Throw New System.IO.EndOfStreamException( _
                    "Unexpected end of file.")
            mintFrameLeft(i1) = b1 + (b2 << 8)
            b1 = fs.ReadByte()
            b2 = fs.ReadByte()
            If b1 < 0 OrElse b2 < 0 Then _
                Throw New System.IO.EndOfStreamException( _
                    "Unexpected end of file.")
            mintFrameTop(i1) = b1 + (b2 << 8)
            b1 = fs.ReadByte()
            b2 = fs.ReadByte()
            If b1 < 0 OrElse b2 < 0 Then _
                Throw New System.IO.EndOfStreamException( _
                    "Unexpected end of file.")
            w = b1 + (b2 << 8)
            If w = 0 Then _
                Throw New System.IO.IOException( _
                    "Invalid frame width: " & _
                    w.ToString(Globalization.CultureInfo. _
                        InvariantCulture))
            b1 = fs.ReadByte()
            b2 = fs.ReadByte()
            If b1 < 0 OrElse b2 < 0 Then _
                Throw New System.IO.EndOfStreamException( _
                    "Unexpected end of file.")
            h = b1 + (b2 << 8)
            If h = 0 Then _
                Throw New System.IO.IOException( _
                    "Invalid frame height: " & _
                    h.ToString(Globalization.CultureInfo. _
                        InvariantCulture))
            ' Uncompressed data must be exactly width * height bytes.
            If CLng(w) * h > Integer.MaxValue OrElse _
                (flags <> 0 AndAlso CLng(w) * h <> frameSize(i1)) Then _
                Throw New System.IO.IOException( _
                    "Invalid frame size.")
            If fs.Position <> frameOffset(i1) + 8 Then _
                Throw New System.IO.IOException( _
                    "Invalid frame offset: " & _
                    frameOffset(i1).ToString(Globalization. _
                        CultureInfo.InvariantCulture))
            ReDim byteArray(frameSize(i1) - 1)
            If fs.Read(byteArray, 0, frameSize(i1)) <> _
                frameSize(i1) _
            Then
                Throw New System.IO.EndOfStreamException( _
                    "Unexpected end of file.")
            End If
            ' flags = 0 selects the compressed decoder.
            mbmpFrameImage(i1) = DecodeBitmap( _
                w, h, byteArray, flags = 0, i1, _
                frameOffset(i1) + 8)
            If mbmpFrameImage(i1) Is Nothing Then _
                Throw New System.IO.IOException( _
                    "Invalid frame image encoding.")
        Next i1
        fs.Close()
        mintWidth = 0
        mintHeight = 0
        ' Set last so a load that throws never exposes a partial frame count.
        mblnCompressed = (flags = 0)
        mintFrameCount = frameCount
    End Sub
    ''' <summary>
    ''' Removes a frame from this ANM file.
    ''' </summary>
    ''' <param name="index">The index of the frame to remove.</param>
    Public Sub Remove(ByVal index As Integer)
        If index < 0 OrElse index > mintFrameCount - 1 Then Throw _
            New ArgumentOutOfRangeException("index")
        For i = index + 1 To mintFrameCount - 1
            mbmpFrameImage(i - 1) = mbmpFrameImage(i)
            mintFrameLeft(i - 1) = mintFrameLeft(i)
            mintFrameTop(i - 1) = mintFrameTop(i)
        Next i
        mintFrameCount -= 1
        If mintFrameCount = 0 Then
            ' With no frames left the arrays are dropped. ReDim Preserve in Add or Insert
            ' recreates them.
            mbmpFrameImage = Nothing
            mintFrameLeft = Nothing
            mintFrameTop = Nothing
        Else
            ReDim Preserve mbmpFrameImage(mintFrameCount - 1)
            ReDim Preserve mintFrameLeft(mintFrameCount - 1)
            ReDim Preserve mintFrameTop(mintFrameCount - 1)
        End If
        mintWidth = 0
        mintHeight = 0
    End Sub
    ''' <summary>
    ''' Saves a .ANM image to the specified path.
    ''' </summary>
    ''' <param name="path">The path of the file to save.</param>
    Public Sub SaveFile(ByVal path As String)
        ' Writes the layout OpenFile reads. Each frame offset is patched into the table once that
        ' frame is appended.
        If path Is Nothing Then Throw New ArgumentNullException("path")
        Dim h, w, offset As Integer
        Dim dataBlock As List(Of Byte)
        Dim strPath As String = System.IO.Path.GetFullPath(path)
        ' The old file is deleted first because OpenWrite on an existing longer file would keep
        ' its trailing bytes.
        If System.IO.File.Exists(strPath) Then System. _
            IO.File.Delete(strPath)
        Dim fs As System.IO.FileStream
        fs = System.IO.File.OpenWrite(strPath)
        ' Alpha is not stored. OpenFile gives alpha 0 to pure blue only.
        For i = 0 To 255
            fs.WriteByte(mpalPalette.Entries(i).B)
            fs.WriteByte(mpalPalette.Entries(i).G)
            fs.WriteByte(mpalPalette.Entries(i).R)
        Next i
        fs.WriteByte(CByte(mintFrameCount And &HFF))
        fs.WriteByte(CByte((mintFrameCount >> 8) And &HFF))
        ' The flags word has low byte 0 and high byte 0 (compressed) or 128 (uncompressed), giving
        ' 0000h or 8000h.
        fs.WriteByte(0)
        If mblnCompressed Then
            fs.WriteByte(0)
        Else
            fs.WriteByte(128)
        End If
        ' Reserves the offset table. Each entry is filled in once its frame's position is known.
        For i = 1 To mintFrameCount * 4
            fs.WriteByte(0)
        Next i
        For i = 0 To mintFrameCount - 1
            ' The offset is relative to byte 772. With 2 frames the table ends at 780, so the
            ' first frame's offset is 8.
            offset = CInt(fs.Length) - 772
            fs.Seek(772 + i * 4, System.IO.SeekOrigin.Begin)
            fs.WriteByte(CByte(offset And &HFF))
            fs.WriteByte(CByte((offset >> 8) And &HFF))
            fs.WriteByte(CByte((offset >> 16) And &HFF))
            fs.WriteByte(CByte((offset >> 24) And &HFF))
            ' Returns to the end to append the frame header and data.
            fs.Seek(fs.Length, System.IO.SeekOrigin.Begin)
            fs.WriteByte(CByte(mintFrameLeft(i) And &HFF))
            fs.WriteByte(CByte((mintFrameLeft(i) >> 8) And &HFF))
            fs.WriteByte(CByte(mintFrameTop(i) And &HFF))
            fs.WriteByte(CByte((mintFrameTop(i) >> 8) And &HFF))
            w = mbmpFrameImage(i).Width
            ' The compressed format needs a width that is a multiple of 4, so 13 is stored as 16.
            ' EncodeBitmap fills the extra columns with blue.
            If mblnCompressed Then
                Do While w Mod 4 > 0
                    w += 1
                Loop
            End If
            fs.WriteByte(CByte(w And &HFF))
            fs.WriteByte(CByte((w >> 8) And &HFF))
            h = mbmpFrameImage(i).Height
            fs.WriteByte(CByte(h And &HFF))
            fs.WriteByte(CByte((h >> 8) And &HFF))
            dataBlock = EncodeBitmap(w, h, mbmpFrameImage(i), mblnCompressed)
            fs.Write(dataBlock.ToArray, 0, dataBlock.Count)
        Next i
        fs.Close()
    End Sub
    ''' <summary>
    ''' Sets the palette of this <see cref="AnmFile"/> instance.
    ''' </summary>
    ''' <param name="palette">The palette to set.</param>
    ''' <remarks>
    ''' If the frame(s) contained use any of the palette entries, it results
    ''' in the corruption of the frame image(s).
    ''' </remarks>
    Public Sub SetPalette(ByVal palette As ColorPalette)
        If palette Is Nothing Then _
            Throw New ArgumentNullException("palette")
        If palette.Entries.Length <> 256 Then _
            Throw New ArgumentException( _
                "Specified palette does not contain 256 entries.")
        For i = 0 To 255
            mpalPalette.Entries(i) = palette.Entries(i)
        Next i
        mintLastArgbIndex = -1
        ' Only each frame's palette is replaced. Pixel indices stay the same, so frames show the
        ' new colors at those indices.
        For i = 0 To mintFrameCount - 1
            ApplyPaletteToBitmap(mbmpFrameImage(i))
        Next i
    End Sub
    ''' <summary>
    ''' Applies this palette to the specified <see cref="Bitmap"/>.
    ''' </summary>
    ''' <param name="bmp">The <see cref="Bitmap"/> to change the palette.</param>
    Private Sub ApplyPaletteToBitmap(ByVal bmp As Bitmap)
        Dim bdt As BitmapData = bmp.LockBits( _
            New Rectangle(
                0, 0, bmp.Width, bmp.Height), _
                ImageLockMode.ReadWrite, _
                PixelFormat.Format8bppIndexed)
        bmp.Palette = mpalPalette
        bmp.UnlockBits(bdt)
    End Sub
    ''' <summary>
    ''' Clones a <see cref="Bitmap"/> object.
    ''' </summary>
    ''' <param name="bmp">The <see cref="Bitmap"/> object to clone.</param>
    ''' <returns>A clone of the specified <see cref="Bitmap"/> with
    ''' <see cref="PixelFormat.Format8bppIndexed"/> as the pixel format.
    ''' </returns>
    Private Shared Function CloneBitmap( _
        ByVal bmp As Bitmap) _
        As Bitmap

        ' The result is always 8bpp indexed.
        Return bmp.Clone( _
            New Rectangle(0, 0, bmp.Width, bmp.Height), _
            PixelFormat.Format8bppIndexed)
    End Function
    ''' <summary>
    ''' Creates a color palette.
    ''' </summary>
    ''' <returns>A <see cref="ColorPalette"/> object that can contain from 2
    ''' to 256 colors.</returns>
    ''' <remarks>The default palette contains colors that range from 2 to 256
    ''' colors, where <see cref="Color.Black"/> and <see cref="Color.White"/>
    ''' are included.</remarks>
    Private Shared Function CreatePalette() As ColorPalette
        ' ColorPalette has no public constructor, so one is taken from a temporary indexed bitmap.
        ' It has 256 entries, which every loop over the palette relies on.
        Dim bmp As Bitmap
        Dim pal As ColorPalette
        bmp = New Bitmap(1, 1, PixelFormat.Format8bppIndexed)

        pal = bmp.Palette
        bmp.Dispose()
        Return pal
    End Function
    ''' <summary>
    ''' Decodes a frame image.
    ''' </summary>
    ''' <param name="width">The width of the image, in pixels.</param>
    ''' <param name="height">The height of the image, in pixels.</param>
    ''' <param name="array">An array of bytes that represents the
    ''' raw image data, where this data can be compressed or uncompressed.
    ''' </param>
    ''' <param name="compressed">A <see cref="Boolean"/> value that determines
    ''' whether this data is compressed or uncompressed.</param>
    ''' <param name="bitmapIndex">The index of the bitmap to decode.</param>
    ''' <param name="bitmapOffset">The offset of the bitmap in the file
    ''' represented by the data.</param>
    ''' <returns>A <see cref="Bitmap"/> object that can be used as a single
    ''' frame of a .ANM instance if the file is OK, or <see langword="null"/>
    ''' if <paramref name="array"/> does not represent a bitmap encoding.
    ''' </returns>
    Private Function DecodeBitmap( _
        ByVal width As Integer, _
        ByVal height As Integer, _
        ByVal array() As Byte, _
        ByVal compressed As Boolean, _
        ByVal bitmapIndex As Integer, _
        ByVal bitmapOffset As Integer) As Bitmap
        Dim i, k As Integer
        Dim bmp As Bitmap
        Dim bdt As BitmapData
        Dim runLength As Integer
        Dim stripLeft As Integer = 0
        Dim pos As Integer = 0
        Dim row As Integer = 0
        Dim p As Integer
        Dim blnRunAllowed As Boolean
        Dim lastEncodeArr(3) As Byte
        Dim currEncodeArr(3) As Byte
        Dim imgarr(width * height - 1) As Byte
        Dim bitmapSize As Integer = width * height
        blnRunAllowed = False
        If compressed Then
            ' Compressed strips are 4 pixels wide, so width must be a multiple of 4. SaveFile pads
            ' widths to this.
            If width Mod 4 <> 0 Then Return Nothing
            Do While p < array.Length
                If p + 4 > array.Length Then Return Nothing
                currEncodeArr(0) = array(p)
                p += 1
                currEncodeArr(1) = array(p)
                p += 1
                currEncodeArr(2) = array(p)
                p += 1
                currEncodeArr(3) = array(p)
                p += 1
                ' A group that repeats the last literal group starts a run. The next byte gives 1
                ' to 255 extra rows, and a 0 byte means 256 plus the byte after it. Example: G, G,
                ' 5 writes G into 6 rows.
                If blnRunAllowed AndAlso _
                    currEncodeArr(0) = lastEncodeArr(0) AndAlso _
                    currEncodeArr(1) = lastEncodeArr(1) AndAlso _
                    currEncodeArr(2) = lastEncodeArr(2) AndAlso _
                    currEncodeArr(3) = lastEncodeArr(3) _
                Then
                    If p = array.Length Then Return Nothing
                    runLength = array(p)
                    p += 1
                    If runLength = 0 Then
                        If p = array.Length Then Return Nothing
                        runLength = 256 + array(p)
                        p += 1
                    End If
                    If runLength = 0 Then Return Nothing
                    For i = 0 To runLength - 1
                        If row = height Then
                            Return Nothing
                        End If
                        For k = 0 To 3
                            imgarr(pos) = currEncodeArr(k)
                            pos += 1
                        Next k
                        row += 1
                        ' imgarr is row-major with a row length of width, so this steps to the
                        ' same strip in the next row.
                        pos += width - 4
                    Next i
                    ' A run must be followed by a literal, so a third identical group is read as a
                    ' new literal, not as another run.
                    blnRunAllowed = False
                Else
                    If row = height Then Return Nothing
                    For k = 0 To 3
                        imgarr(pos) = currEncodeArr(k)
                        pos += 1
                    Next k
                    row += 1
                    pos += width - 4
                    lastEncodeArr(0) = currEncodeArr(0)
                    lastEncodeArr(1) = currEncodeArr(1)
                    lastEncodeArr(2) = currEncodeArr(2)
                    lastEncodeArr(3) = currEncodeArr(3)
                    blnRunAllowed = True
                End If
                ' When a strip reaches the bottom, decoding continues at row 0 of the next strip.
                ' blnRunAllowed is cleared so runs never cross strips. After the last strip row
                ' stays at height, so any extra data fails the checks above.
                If row = height Then
                    stripLeft += 4
                    pos = stripLeft
                    If stripLeft < width Then row = 0
                    blnRunAllowed = False
                End If
            Loop
            ' Data must end exactly after the last strip. Short or long data yields Nothing, which
            ' OpenFile turns into an IOException.
            If stripLeft <> width OrElse row <> height Then
                Return Nothing
            End If
        Else
            ' Uncompressed data is plain row-major palette indices, exactly width * height bytes.
            If array.Length <> bitmapSize Then Return Nothing
            For pos = 0 To bitmapSize - 1
                imgarr(pos) = array(pos)
            Next pos
        End If
        bmp = New Bitmap(width, height, PixelFormat.Format8bppIndexed)
        bmp.Palette = mpalPalette
        bdt = bmp.LockBits(New Rectangle(0, 0, width, height), _
            ImageLockMode.WriteOnly, PixelFormat.Format8bppIndexed)
        ' Each row goes to the row length that LockBits reports.
        For i = 0 To height - 1
            Runtime.InteropServices.Marshal.Copy(imgarr, i * width, _
                bdt.Scan0 + i * bdt.Stride, width)
        Next i
        bmp.UnlockBits(bdt)
        Return bmp
    End Function
    ''' <summary>
    ''' Encodes a frame image.
    ''' </summary>
    ''' <param name="width">The width of the image, in pixels.</param>
    ''' <param name="height">The height of the image, in pixels.</param>
    ''' <param name="bitmap">The bitmap image to encode.</param>
    ''' <param name="compressed">A <see cref="Boolean"/> value that determines
    ''' whether this data is compressed or uncompressed.</param>
    ''' <returns>A <see cref="List(Of T)"/> of <see cref="Byte"/> values that
    ''' represent the encoded image.</returns>
    Private Function EncodeBitmap( _
        ByVal width As Integer, _
        ByVal height As Integer, _
        ByVal bitmap As Bitmap, _
        ByVal compressed As Boolean) _
        As List(Of Byte)

        ' Produces the format DecodeBitmap reads. width may exceed bitmap.Width when it is padded
        ' to a multiple of 4 for compression.
        Dim i, j, k As Integer
        Dim bdt As BitmapData
        Dim currMatch As Integer = 0
        Dim matchSameColor As Boolean = False
        Dim blnNewLiteral As Boolean
        Dim lastEncodeArr(3) As Byte
        Dim currEncodeArr(3) As Byte
        Dim l As Integer
        Dim countByte As Integer
        Dim imgarr(width * height - 1) As Byte
        bdt = bitmap.LockBits( _
            New Rectangle(0, 0, bitmap.Width, bitmap.Height), _
            ImageLockMode.ReadWrite, PixelFormat.Format8bppIndexed)
        ' Rows are read at the row length that LockBits reports into rows of width bytes.
        For j = 0 To bitmap.Height - 1
            Runtime.InteropServices.Marshal.Copy(bdt.Scan0 + j * bdt.Stride, _
                imgarr, j * width, bitmap.Width)
        Next j
        bitmap.UnlockBits(bdt)
        If compressed Then
            Dim dataBlock As New List(Of Byte)
            Dim blueIndex As Byte
            ' Pixel positions past bitmap.Width are filled with the palette index of blue. It is
            ' looked up once per frame.
            blueIndex = GetPaletteIndexForColor(Color.Blue)
            ' Each pass encodes one 4-pixel strip from top to bottom.
            For i = 0 To width - 1 Step 4
                l = i
                For j = 0 To height - 1
                    If i < bitmap.Width AndAlso j < bitmap.Height Then
                        currEncodeArr(0) = imgarr(l)
                        l += 1
                        If i + 1 < bitmap.Width Then
                            currEncodeArr(1) = imgarr(l)
                            l += 1
                            If i + 2 < bitmap.Width Then
                                currEncodeArr(2) = imgarr(l)
                                l += 1
                                If (i + 3) < bitmap.Width Then
                                    currEncodeArr(3) = imgarr(l)
                                Else
                                    currEncodeArr(3) = blueIndex
                                End If
                                l += 1
                            Else
                                currEncodeArr(2) = blueIndex
                                currEncodeArr(3) = blueIndex
                                l += 2
                            End If
                        Else
                            For k = 1 To 3
                                currEncodeArr(k) = blueIndex
                            Next k
                            l += 3
                        End If
                        l += width - 4
                    Else
                        For k = 0 To 3
                            currEncodeArr(k) = blueIndex
                        Next k
                    End If
                    ' A row equal to the last written literal extends the run instead of being
                    ' written. A run holds at most 511 rows, so a row past that starts a new
                    ' literal.
                    If j > 0 AndAlso currMatch < 511 AndAlso _
                        currEncodeArr(0) = lastEncodeArr(0) AndAlso _
                        currEncodeArr(1) = lastEncodeArr(1) AndAlso _
                        currEncodeArr(2) = lastEncodeArr(2) AndAlso _
                        currEncodeArr(3) = lastEncodeArr(3) _
                    Then
                        ' The run is closed on the last row of the strip so it never crosses into
                        ' the next strip, as the decoder requires.
                        If j < height - 1 Then
                            matchSameColor = True
                        Else
                            matchSameColor = False
                        End If
                        currMatch += 1
                        blnNewLiteral = False
                    Else
                        matchSameColor = False
                        blnNewLiteral = True
                    End If
                    ' A finished run is flushed as the repeated group plus its count. Counts of
                    ' 256 or more are written as 0 followed by count - 256, so 300 becomes 0, 44.
                    If Not matchSameColor AndAlso currMatch > 0 Then
                        For k = 0 To 3
                            dataBlock.Add(lastEncodeArr(k))
                        Next k
                        countByte = currMatch
                        If countByte >= 256 Then
                            dataBlock.Add(0)
                            countByte -= 256
                        End If
                        dataBlock.Add(CByte(countByte))
                    End If
                    ' A row that broke the run is written as a new literal. If the run ended only
                    ' because the strip ended, that row is already in the count and is not written
                    ' again.
                    If blnNewLiteral OrElse currMatch = 0 Then
                        For k = 0 To 3
                            dataBlock.Add(currEncodeArr(k))
                        Next k
                    End If
                    ' Unless the run continues, this row becomes the group that later rows are
                    ' compared against.
                    If Not matchSameColor Then
                        For k = 0 To 3
                            lastEncodeArr(k) = currEncodeArr(k)
                        Next k
                        currMatch = 0
                    End If
                Next j
            Next i
            Return dataBlock
        Else
            Return New List(Of Byte)(imgarr)
        End If
    End Function
    ''' <summary>
    ''' Enforces the palette of this <see cref="AnmFile"/> instance
    ''' to the specified <see cref="Bitmap"/> image.
    ''' </summary>
    ''' <param name="original">The <see cref="Bitmap"/> image to enforce the
    ''' palette to.</param>
    ''' <returns>A <see cref="Bitmap"/> object which can technically use one
    ''' of the palette entries in this <see cref="AnmFile"/> instance if
    ''' <paramref name="original"/> has been modified to match this palette.
    ''' </returns>
    Private Function EnforcePalette( _
        ByVal original As Bitmap) As Bitmap

        Dim argbSize As Integer
        Dim i, j As Integer
        Dim bdt As BitmapData
        Dim area As New Rectangle(0, 0, _
            original.Width, original.Height)
        Dim arrArgb() As Byte
        Dim arrbmp() As Byte
        Dim bmpDest As Bitmap
        Dim g As Graphics
        Dim stride As Integer
        Dim size As Integer
        Dim pos As Integer = 0
        Dim idx As Integer = 0
        Dim blnSamePalette As Boolean = True

        ' blnSamePalette stays True only when the source already has 256 entries equal to this
        ' palette. In that case its indices are kept as they are.
        If (Not original.Palette Is Nothing) _
            AndAlso _
            original.Palette.Entries.Length = 256 _
        Then
            For i = 0 To 255
                If original.Palette.Entries(i).ToArgb <> _
                    mpalPalette.Entries(i).ToArgb _
                Then
                    blnSamePalette = False
                    Exit For
                End If
            Next i
            If blnSamePalette Then
                Return CloneBitmap(original)
            End If
        End If
        ' arrbmp holds the rows back to back, width bytes each. They are copied to the rows of the
        ' destination at the row length that LockBits reports.
        stride = original.Width
        size = stride * original.Height
        argbSize = size * 4
        arrArgb = New Byte(0 To argbSize - 1) {}
        arrbmp = New Byte(0 To size - 1) {}
        bmpDest = New Bitmap(original.Width, _
            original.Height, PixelFormat.Format32bppArgb)
        g = Graphics.FromImage(bmpDest)
        ' Drawing onto a 32bpp ARGB bitmap brings any source pixel format to one layout for the
        ' loop below.
        g.DrawImageUnscaled(original, 0, 0)
        g.Dispose()
        bdt = bmpDest.LockBits(area, _
            ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Runtime.InteropServices.Marshal.Copy(bdt.Scan0, arrArgb, _
            0, argbSize)
        bmpDest.UnlockBits(bdt)
        Try
            For i = 0 To original.Height - 1
                For j = 0 To original.Width - 1
                    ' Format32bppArgb stores bytes as B, G, R, A, so pos + 3 is alpha. 32bpp rows
                    ' have no padding, so pos runs on across rows.
                    arrbmp(idx) = GetPaletteIndexForColor( _
                        Color.FromArgb(arrArgb(pos + 3), arrArgb(pos + 2), arrArgb(pos + 1), arrArgb(pos)))
                    pos += 4
                    idx += 1
                Next j
            Next i
        Catch ex As IndexOutOfRangeException

        End Try
        bmpDest.Dispose()
        bmpDest = New Bitmap(original.Width, _
            original.Height, PixelFormat.Format8bppIndexed)
        bmpDest.Palette = mpalPalette
        bdt = bmpDest.LockBits(area, _
            ImageLockMode.WriteOnly, PixelFormat.Format8bppIndexed)
        For i = 0 To original.Height - 1
            Runtime.InteropServices.Marshal.Copy( _
                arrbmp, i * stride, bdt.Scan0 + i * bdt.Stride, stride)
        Next i
        bmpDest.UnlockBits(bdt)
        Return bmpDest
    End Function
    ''' <summary>
    ''' Gets the palette index of the specified color.
    ''' </summary>
    ''' <param name="color">The color to find its palette index.</param>
    ''' <returns>The palette index pointing to the specified color.</returns>
    Private Function GetPaletteIndexForColor( _
        ByVal color As Color) _
        As Byte

        ' Mostly transparent pixels map to entry 12, which SetPaletteFromImage fills with blue at
        ' alpha 0.
        If color.A < 128 Then _
            Return 12
        Dim r As Double
        Dim g As Double
        Dim b As Double
        Dim minDiff As Double = Double.MaxValue
        Dim targetIdx As Integer
        Dim currdiff As Double
        Dim currColor As Color
        ' Alpha is forced opaque so exact matches compare against opaque entries and
        ' semitransparent variants of one color share a cache key.
        Dim argb As Integer = color.ToArgb() Or &HFF000000
        Dim ndx As Integer
        ' A one-entry cache speeds up runs of the same color. Anything that changes the palette
        ' must set mintLastArgbIndex to -1, or stale indices are returned.
        If argb = mintLastArgb AndAlso mintLastArgbIndex >= 0 Then _
            Return CByte(mintLastArgbIndex)
        mintLastArgb = argb
        ' The search starts at entry 10 and wraps. i And 255 visits 10 to 255, then 0 to 9 (i =
        ' 260 gives 4), so entries from 10 upward win ties.
        For i = 10 To 10 + 255
            ndx = i And 255
            If mpalPalette.Entries(ndx).ToArgb = argb Then
                mintLastArgbIndex = ndx
                Return CByte(ndx)
            End If
        Next i
        ' Without an exact match, the nearest entry by weighted squared RGB distance is taken.
        ' Alpha is ignored here, so entries stored with alpha 0 can still be chosen.
        r = color.R
        g = color.G
        b = color.B
        For i = 10 To 10 + 255
            ndx = i And 255
            currColor = mpalPalette.Entries(ndx)
            ' Example: color (0, 0, 0) against entry (10, 0, 0) gives (10 * 0.114)^2 = 1.2996. The
            ' strict comparison below keeps the first-scanned entry on ties.
            currdiff = ((r - currColor.R) * 0.114) ^ 2 + _
                ((g - currColor.G) * 0.587) ^ 2 + _
                ((b - currColor.B) * 0.299) ^ 2
            If minDiff > currdiff Then
                minDiff = currdiff
                targetIdx = ndx
            End If
        Next i
        mintLastArgbIndex = targetIdx
        Return CByte(targetIdx)
    End Function
    ''' <summary>
    ''' Iterates through every single frame contained in the specified
    ''' image and attempts to generate the palette of this .ANM file from
    ''' these images.
    ''' </summary>
    ''' <param name="img">An <see cref="Image"/> to use as the source.
    ''' </param>
    Private Sub SetPaletteFromImage(ByVal img As Image)
        ' Counts opaque colors over every frame of img and replaces all 256 entries. Callers run
        ' it only while the file has no frames, whose indices would otherwise point at changed
        ' colors.
        Dim bmp As Bitmap
        Dim palSuggest As New Dictionary(Of Integer, Integer)
        Dim argb As Integer
        Dim colors() As Integer
        Dim count As Integer
        Dim counts() As Integer
        Dim pick As Integer
        Dim frameCount As Integer = 1
        Dim pixel As Color
        Dim sum(252) As Integer
        If ImageAnimator.CanAnimate(img) Then
            frameCount = img.GetFrameCount(FrameDimension.Time)
        End If
        For frame = 0 To frameCount - 1
            If frameCount > 1 Then
                img.SelectActiveFrame(FrameDimension.Time, frame)
            End If
            bmp = New Bitmap(img)
            For j = 0 To img.Height - 1
                For i = 0 To img.Width - 1
                    pixel = bmp.GetPixel(i, j)
                    ' Pixels below alpha 128 are left out, because they map to the transparent
                    ' entry 12 instead.
                    If pixel.A >= 128 Then
                        argb = pixel.ToArgb Or &HFF000000
                        count = 0
                        palSuggest.TryGetValue(argb, count)
                        count += 1
                        palSuggest(argb) = count
                    End If
                Next i
            Next j
            bmp.Dispose()
        Next frame
        ' Black, white and blue get fixed entries below, so they are not counted as candidates.
        palSuggest.Remove(Color.Black.ToArgb)
        palSuggest.Remove(Color.White.ToArgb)
        palSuggest.Remove(Color.Blue.ToArgb)
        ' At least 253 slots are allocated, so the passes below can read slots 0 to 252 even with
        ' fewer colors. Unused slots hold 0.
        count = Math.Max(palSuggest.Count, 253)
        ReDim colors(count - 1)
        ReDim counts(count - 1)
        pick = 0
        For Each argb In palSuggest.Keys
            colors(pick) = argb
            counts(pick) = palSuggest(argb)
            pick += 1
        Next argb
        For n = 0 To 252
            argb = colors(n)
            count = counts(n)
            For m = n + 1 To palSuggest.Count - 1
                If count < counts(m) Then
                    count = counts(m)
                    argb = colors(m)
                    counts(m) = counts(n)
                    counts(n) = count
                    colors(m) = colors(n)
                    colors(n) = argb
                End If
            Next m
            ' sum is R + G + B of the color kept in slot n, so (200, 100, 50) gives 350.
            sum(n) = (argb And &HFF) + ((argb >> 8) And &HFF) + _
                ((argb >> 16) And &HFF)
        Next n
        ' Reorders the 253 chosen colors by that sum, highest first. A zero sum is always swapped
        ' out, so black and empty slots end up last.
        For n = 0 To 251
            argb = colors(n)
            count = sum(n)
            For m = n + 1 To 252
                If count = 0 OrElse count < sum(m) Then
                    count = sum(m)
                    argb = colors(m)
                    sum(m) = sum(n)
                    sum(n) = count
                    colors(m) = colors(n)
                    colors(n) = argb
                End If
            Next m
        Next n
        ' Entries 10 to 12 are fixed as black, white, and blue with alpha 0. Entry 12 is what
        ' GetPaletteIndexForColor returns for transparent pixels, and OpenFile restores alpha 0
        ' for blue on load.
        mpalPalette.Entries(10) = Color.Black
        mpalPalette.Entries(11) = Color.White
        mpalPalette.Entries(12) = Color.FromArgb(0, 0, 0, 255)
        For n = 0 To 252
            ' The 253 other colors fill entries 13 to 255 and then wrap to 0 to 9 ((243 + 13) And
            ' 255 = 0), so every entry is replaced.
            mpalPalette.Entries((n + 13) And 255) = _
                Color.FromArgb(colors(n))
        Next n
        ' The palette changed, so the cached lookup is dropped.
        mintLastArgbIndex = -1
    End Sub

End Class
