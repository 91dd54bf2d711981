Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the editor as a user does under Xvfb: the main form is made and shown as the start
''' makes it, and the modal dialogs that a click opens are answered from a Timer, in the order
''' they appear.
''' </summary>
Friend Module UiDriver

    Friend Function StartMainForm(ByVal strFolder As String) As MainForm
        Dim frmMain As MainForm = AnmEditor.My.MyProject.Forms.MainForm
        ' Mono's file dialogs start in the folder used last and refuse a name while that folder
        ' is gone, so they start where the user keeps the files.
        For Each dlg As FileDialog In {frmMain.ofdOpenAnm, frmMain.ofdOpenFrame, frmMain.sfdSaveAnm, frmMain.sfdSaveFrame, frmMain.sfdSaveAllFrames}
            dlg.InitialDirectory = strFolder
        Next
        frmMain.Show()
        Application.DoEvents()
        Return frmMain
    End Function

    ''' <summary>
    ''' The folder the tests write their files to, emptied.
    ''' </summary>
    Friend Function EmptyTestFolder() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "AnmEditorTests")
        Directory.CreateDirectory(strFolder)
        For Each strFile As String In Directory.GetFiles(strFolder)
            File.Delete(strFile)
        Next
        Return strFolder
    End Function

    ''' <summary>
    ''' Disposes the default instances, so that the next test starts as the program does.
    ''' </summary>
    Friend Sub CloseForms()
        AnmEditor.My.MyProject.Forms.EditPaletteForm = Nothing
        AnmEditor.My.MyProject.Forms.MainForm = Nothing
    End Sub

    ''' <summary>
    ''' Runs the action while the dialogs it opens take the answers in order: a path for a file
    ''' dialog (with the index of the file type picked after a "|"), a button's text for a message
    ''' box, a Color for the colour dialog. A dialog with no answer left is cancelled, and fails the
    ''' test. Returns the texts of the message boxes shown.
    ''' </summary>
    Friend Function Answer(ByVal action As Action, ByVal ParamArray objAnswers() As Object) As List(Of String)
        Dim queAnswers As New Queue(Of Object)(objAnswers)
        Dim lstMessages As New List(Of String)
        Dim lstUnanswered As New List(Of String)
        Dim frmLast As Form = Nothing
        Dim frmShown As Form = Nothing
        Dim swShown As New Stopwatch()
        Dim tmrPoll As New Timer With {.Interval = 50}

        AddHandler tmrPoll.Tick, _
            Sub()
                For Each frmDialog As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                    If frmDialog.Modal AndAlso frmDialog.Visible AndAlso frmDialog IsNot frmLast Then
                        ' Mono's file dialog reads its folder on another thread for a moment after
                        ' it shows, and hangs when it closes meanwhile, so the answer waits.
                        If frmDialog IsNot frmShown Then
                            frmShown = frmDialog
                            swShown.Restart()
                        ElseIf swShown.ElapsedMilliseconds >= 300 Then
                            frmLast = frmDialog
                            If queAnswers.Count = 0 Then lstUnanswered.Add(frmDialog.Text)
                            Dim objAnswer As Object = If(queAnswers.Count > 0, queAnswers.Dequeue(), Nothing)
                            ' Answered after the tick returns, so that the Timer ticks in a dialog
                            ' that the answer opens.
                            frmDialog.BeginInvoke(Sub() AnswerDialog(frmDialog, objAnswer, lstMessages))
                        End If
                        Exit For
                    End If
                Next
            End Sub

        tmrPoll.Start()
        Try
            action()
        Finally
            tmrPoll.Dispose()
        End Try
        Application.DoEvents()
        Assert.Empty(queAnswers)
        Assert.Empty(lstUnanswered)

        Return lstMessages
    End Function

    Friend Function Click(ByVal mniItem As ToolStripItem, ByVal ParamArray objAnswers() As Object) As List(Of String)
        Return Answer(AddressOf mniItem.PerformClick, objAnswers)
    End Function

    ''' <summary>
    ''' Clicks a control that has no PerformClick, such as a palette cell.
    ''' </summary>
    Friend Sub ClickControl(ByVal ctl As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctl, {EventArgs.Empty})
    End Sub

    Private Sub AnswerDialog(ByVal frmDialog As Form, ByVal objAnswer As Object, ByVal lstMessages As List(Of String))
        Dim fldText As FieldInfo = frmDialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim strParts() As String

        If fldText IsNot Nothing Then
            lstMessages.Add(CStr(fldText.GetValue(frmDialog)))
        End If
        If objAnswer Is Nothing Then
            frmDialog.DialogResult = DialogResult.Cancel
        ElseIf TypeOf objAnswer Is Color Then
            AnmEditor.My.MyProject.Forms.EditPaletteForm.cdColorPicker.Color = CType(objAnswer, Color)
            FindButton(frmDialog, "OK").PerformClick()
        ElseIf fldText IsNot Nothing Then
            FindButton(frmDialog, CStr(objAnswer)).PerformClick()
        Else
            strParts = CStr(objAnswer).Split("|"c)
            If strParts.Length > 1 Then
                frmDialog.Controls.OfType(Of ComboBox)().First(Function(cbo) cbo IsNot frmDialog.ActiveControl).SelectedIndex = CInt(strParts(1)) - 1
            End If
            frmDialog.ActiveControl.Text = strParts(0)
            CType(frmDialog.AcceptButton, Button).PerformClick()
        End If
    End Sub

    Private Function FindButton(ByVal frmDialog As Form, ByVal strText As String) As Button
        Return frmDialog.Controls.OfType(Of Button)().First(Function(btn) btn.Text.Replace("&", "") = strText)
    End Function

End Module
