Public Class MainFormTests
    Implements IDisposable

    Private ReadOnly mfrmMain As MainForm = StartMainForm()

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseForms()
    End Sub

    <Fact>
    Public Sub StartShowsMainWindow()
        Dim strFilter() As String

        Assert.True(mfrmMain.Visible)
        Assert.Equal("Sogna ANM Editor", mfrmMain.Text)
        Assert.Equal({"&File", "F&rame", "&Palette"}, mfrmMain.mnsMenu.Items.Cast(Of ToolStripItem)().Select(Function(mni) mni.Text))
        Assert.False(mfrmMain.mniPalette.Enabled)
        For Each dlg As FileDialog In {mfrmMain.ofdOpenAnm, mfrmMain.ofdOpenFrame, mfrmMain.sfdSaveFrame, mfrmMain.sfdSaveAllFrames}
            strFilter = dlg.Filter.Split("|"c)
            Assert.Equal(14, strFilter.Length)
            Assert.Equal({"*.bmp", "*.gif", "*.jpg;*.jpeg;*.jpe;*.jfif", "*.png", "*.anm", "*.tif;*.tiff"}, {strFilter(3), strFilter(5), strFilter(7), strFilter(9), strFilter(11), strFilter(13)})
        Next
        Assert.Equal("*.anm", mfrmMain.ofdOpenAnm.Filter.Split("|"c)(mfrmMain.ofdOpenAnm.FilterIndex * 2 - 1))
    End Sub

End Class
