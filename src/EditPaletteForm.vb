Option Explicit On
Option Strict On

Imports System.Drawing.Imaging
Imports System.Globalization

Public Class EditPaletteForm


    ''' <summary>
    ''' Arguments 0 to 2 are used twice, first in hex then in decimal; R 255, G 128, B 0 gives
    ''' "#FF8000  (R: 255, G: 128, B: 0)".
    ''' </summary>
    Const TOOLTIP_FORMAT As String = "#{0:X2}{1:X2}{2:X2}  (R: {0}, G: {1}, B: {2})"


    Private mobjPalette As ColorPalette
    Private mpnlColor(255) As Panel
    Private mfrmParentMainForm As MainForm


    Public Sub New()

        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        ' create palette color cells
        Dim intCellIndex As Integer
        For intCellIndex = 0 To 255

            mpnlColor(intCellIndex) = New Panel()
            With mpnlColor(intCellIndex)
                ' The click handler reads this tag back as the palette index.
                .Tag = intCellIndex
                .BorderStyle = BorderStyle.Fixed3D
                ' Cells sit on a 16-column grid with a 24-pixel pitch and an 8-pixel margin; entry
                ' 17 lands at (32, 32) and entry 255 at (368, 368), ending at 388 inside the
                ' 396-pixel client area.
                .Left = (intCellIndex Mod 16) * 24 + 8
                .Top = (intCellIndex \ 16) * 24 + 8
                .Width = 20
                .Height = 20
                .Visible = True
                AddHandler .Click, AddressOf Me.pnlColor_Click
            End With
            Me.Controls.Add(mpnlColor(intCellIndex))

        Next intCellIndex

    End Sub


    Public Property Palette() As ColorPalette
        Get
            ' return reference to given color palette
            Return Me.mobjPalette
        End Get

        Set(ByVal Value As ColorPalette)

            ' set palette to the new reference
            If Value Is Nothing Then
                Throw New ArgumentNullException("value")
            ElseIf Value.Entries.Length <> 256 Then
                ' Exactly 256 entries are required because every cell index from 0 to 255 is read.
                Throw New ArgumentException("Specified palette does not contain 256 entries.")
            Else
                mobjPalette = Value
            End If

            ' setup the palette cells
            Dim colorCurrent As Color
            Dim intCellIndex As Integer
            ' OR-ing in &HFF000000 forces alpha to 255 so transparent entries still show their
            ' RGB; &H00FF0000 becomes &HFFFF0000.
            For intCellIndex = 0 To 255

                ' calculate solid palette color
                colorCurrent = Color.FromArgb(mobjPalette.Entries(intCellIndex).ToArgb() Or &HFF000000)

                ' apply to palette cell
                mpnlColor(intCellIndex).BackColor = colorCurrent

                ' apply tool tip
                tipColorValue.SetToolTip(mpnlColor(intCellIndex), String.Format(CultureInfo.InvariantCulture, TOOLTIP_FORMAT, colorCurrent.R, colorCurrent.G, colorCurrent.B))

            Next intCellIndex

        End Set

    End Property


    Public Property ParentMainForm() As MainForm
        Get

            ' return the current parent
            Return Me.mfrmParentMainForm

        End Get

        Set(ByVal Value As MainForm)

            ' set the parent
            mfrmParentMainForm = Value

        End Set
    End Property


    Private Sub Form_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed

        ' if we are closing, notify the parent
        If Me.mfrmParentMainForm IsNot Nothing Then
            Me.mfrmParentMainForm.HidePaletteEditor()
        End If

    End Sub


    Private Sub pnlColor_Click(ByVal sender As Object, ByVal e As EventArgs)

        Dim pnlSender As Panel
        Dim intEntryIndex As Integer
        Dim colorOriginal As Color
        Dim colorPicked As Color

        ' get the palette entry index
        pnlSender = CType(sender, Panel)
        intEntryIndex = Convert.ToInt32(pnlSender.Tag, CultureInfo.InvariantCulture)

        ' get the original color at the selected palette entry
        colorOriginal = Color.FromArgb(mobjPalette.Entries(intEntryIndex).ToArgb() Or &HFF000000)

        ' disallow editing of standard entries (black, white, transparent)
        If intEntryIndex = 10 Then
            ' Entries 10, 11 and 12 are rejected before the dialog opens, so they are never
            ' written.
            MessageBox.Show("The standard black palette entry can not be changed.", "Immutable Palette Entry", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        ElseIf intEntryIndex = 11 Then
            MessageBox.Show("The standard white palette entry can not be changed.", "Immutable Palette Entry", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        ElseIf intEntryIndex = 12 Then
            MessageBox.Show("The transparent palette entry can not be changed.", "Immutable Palette Entry", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' pop-up the colour picker
        Me.cdColorPicker.Color = colorOriginal
        If Me.cdColorPicker.ShowDialog(Me) = DialogResult.OK Then

            ' calculate solid palette color
            colorPicked = Color.FromArgb(Me.cdColorPicker.Color.ToArgb() Or &HFF000000)

            ' exit if color not changed
            If colorPicked.ToArgb() = colorOriginal.ToArgb() Then
                ' Both colours are opaque, so comparing ToArgb values checks RGB only; an
                ' unchanged pick leaves the palette and parent untouched.
                Exit Sub
            End If

            ' apply to palette cell
            mpnlColor(intEntryIndex).BackColor = colorPicked

            ' apply tool tip
            tipColorValue.SetToolTip(mpnlColor(intEntryIndex), String.Format(CultureInfo.InvariantCulture, TOOLTIP_FORMAT, colorPicked.R, colorPicked.G, colorPicked.B))

            ' set palette to new color
            mobjPalette.Entries(intEntryIndex) = colorPicked

            ' apply changes (by simple re-assignment)
            If Me.mfrmParentMainForm IsNot Nothing Then
                ' The parent is notified only after the cell, tooltip and entry are updated.
                Me.mfrmParentMainForm.ApplyPaletteChanges()
            End If

        End If


    End Sub


End Class
