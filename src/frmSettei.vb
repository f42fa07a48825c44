''' <summary>
''' Settings dialog for the datadyna .mdb path and external URL: values load from tgFuncs config,
''' can be browsed or opened in explorer, and are written back only by Save, which returns OK;
''' Cancel discards edits.
''' </summary>
Public Class frmSettei
    ''' <summary>
    ''' Filled on load and reused on save, with only the two edited fields overwritten before
    ''' writing.
    ''' </summary>
    Dim ci As tgFuncs.ConfigInfo

    Private Sub frmSettei_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        tgFuncs.tgGetConfigInfo(ci)
        txtDataDyna.Text = ci.datadyna
        txtURL.Text = ci.gaibuURL
    End Sub

    Private Sub cmdRef_Click(sender As Object, e As EventArgs) Handles cmdRef.Click
        OpenFileDialog1.FileName = "datadyna.mdb"
        OpenFileDialog1.Filter = _
            "mdbファイル(*.mdb)|*.mdb|すべてのファイル(*.*)|*.*"
        OpenFileDialog1.FilterIndex = 1
        OpenFileDialog1.Title = "データダイナファイルを選択してください"
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.CheckFileExists = True
        OpenFileDialog1.CheckPathExists = True
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtDataDyna.Text = OpenFileDialog1.FileName
        End If
    End Sub

    Private Sub cmdCHK_Click(sender As Object, e As EventArgs) Handles cmdCHK.Click
        Dim str As String = txtURL.Text
        If Len(str) > 0 Then
            ' Any quotes in the text are removed before it is wrapped in one pair of quotes, so
            ' explorer receives it as a single argument.
            Shell("explorer """ & Replace(str, """", "") & """", AppWinStyle.MinimizedFocus)
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ci.datadyna = txtDataDyna.Text
        ci.gaibuURL = txtURL.Text
        tgFuncs.tgSetConfigInfo(ci)
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnCan_Click(sender As Object, e As EventArgs) Handles btnCan.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
