Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the editor as a user does under Xvfb: the main form is made and shown as the start
''' makes it, and the modal dialogs that a click opens are answered from a Timer, in the order
''' they appear.
''' </summary>
Friend Module UiDriver

    Friend Function StartMainForm() As MainForm
        Dim frmMain As MainForm = AnmEditor.My.MyProject.Forms.MainForm
        frmMain.Show()
        Application.DoEvents()
        Return frmMain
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
    ''' box, a Color for the colour dialog. A dialog with no answer left is cancelled. Returns the
    ''' texts of the message boxes shown.
    ''' </summary>
    Friend Function Answer(ByVal action As Action, ByVal ParamArray objAnswers() As Object) As List(Of String)
        Dim queAnswers As New Queue(Of Object)(objAnswers)
        Dim lstMessages As New List(Of String)
        Dim frmLast As Form = Nothing
        Dim tmrPoll As New Timer With {.Interval = 50}

        AddHandler tmrPoll.Tick, _
            Sub()
                For Each frmDialog As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                    If frmDialog.Modal AndAlso frmDialog.Visible AndAlso frmDialog IsNot frmLast Then
                        frmLast = frmDialog
                        AnswerDialog(frmDialog, If(queAnswers.Count > 0, queAnswers.Dequeue(), Nothing), lstMessages)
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
        Return lstMessages
    End Function

    Friend Function Click(ByVal mniItem As ToolStripItem, ByVal ParamArray objAnswers() As Object) As List(Of String)
        Return Answer(AddressOf mniItem.PerformClick, objAnswers)
    End Function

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
                frmDialog.Controls.OfType(Of ComboBox)().Last().SelectedIndex = CInt(strParts(1)) - 1
            End If
            frmDialog.ActiveControl.Text = strParts(0)
            CType(frmDialog.AcceptButton, Button).PerformClick()
        End If
    End Sub

    Private Function FindButton(ByVal frmDialog As Form, ByVal strText As String) As Button
        Return frmDialog.Controls.OfType(Of Button)().First(Function(btn) btn.Text.Replace("&", "") = strText)
    End Function

End Module
