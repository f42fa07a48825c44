' Lets the user edit an external URL kept in the config info, open it through explorer, and store
' it back. Load copies the config into ci, puts its URL in the text box, and restores window
' placement from an ini file next to the executable. FormClosing writes that placement back.
' btnCan_Click writes the edited URL into the same ci and saves it, so Load must have filled ci
' first.
Imports albeVo.tgFuncs

Public Class frmURL

    ''' <summary>
    ''' Holds the config read in Load. btnCan_Click changes only gaibuURL before saving, so every
    ''' other field is written back with the value it had at load.
    ''' </summary>
    Dim ci As ConfigInfo

    Private Sub frmURL_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        '----------------------------------------
        '   初期設定ファイル取得
        '----------------------------------------
        tgGetConfigInfo(ci)
        '----------------------------------------
        '   初期データを設定
        '----------------------------------------
        txtURL.Text = ci.gaibuURL
        '----------------------------------------
        '   ウィンドウサイズを再設定
        '----------------------------------------
        tgReadIni()
    End Sub

    Private Sub frmURL_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        '----------------------------------------
        '   ウィンドウサイズをiniファイルへ
        '----------------------------------------
        tgWriteIni()
      
    End Sub

    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '処理名称   :   ウィンドウサイズをiniファイルから読み込む
    '------------------------------------------------------------------------------------------------------------------------------
    '機能       :   ウィンドウサイズをiniファイルから読み込む
    '------------------------------------------------------------------------------------------------------------------------------
    '戻り値     :   なし
    '------------------------------------------------------------------------------------------------------------------------------
    Private Sub tgReadIni()

        Dim txtFileName As String
        Dim dataSection As String
        Dim wl As Long
        Dim wt As Long
        Dim wh As Long
        Dim ww As Long

        ' The ini path comes from the assembly path, so C:\app\tool.exe becomes
        ' C:\app\toolWin.ini.
        txtFileName = System.Reflection.Assembly.GetExecutingAssembly().Location.Replace(".exe", "Win.ini")

        ' With no ini file yet, the form keeps its designer placement and state.
        If Not System.IO.File.Exists(txtFileName) Then
            Exit Sub
        End If

        dataSection = "Window"  'データＩＮＩセクション

        ' A missing key, a non-numeric value or an unknown state name jumps to ErrorHandler, which
        ' maximizes the form.
        On Error GoTo ErrorHandler
        With Me
            wl = CType(tgIni関係.GetIniData(txtFileName, dataSection, "WinLeft"), Long)
            wt = CType(tgIni関係.GetIniData(txtFileName, dataSection, "WinTop"), Long)
            ww = CType(tgIni関係.GetIniData(txtFileName, dataSection, "WinWidth"), Long)
            wh = CType(tgIni関係.GetIniData(txtFileName, dataSection, "WinHeight"), Long)

            ' Bounds are applied while the form is still Normal, and the saved state is set
            ' afterwards. A window saved as maximized therefore still gets its stored bounds for
            ' when it is restored.
            If .WindowState = FormWindowState.Normal Then
                .Location = New Point(wl, wt)
                .Size = New Size(ww, wh)

            End If

            ' tgWriteIni stores the state as integer text. Enum.Parse accepts that form too, so
            ' "2" becomes Maximized.
            .WindowState = CType(System.Enum.Parse(GetType(System.Windows.Forms.FormWindowState), tgIni関係.GetIniData(txtFileName, dataSection, "WindowState"), True), System.Windows.Forms.FormWindowState)

        End With
        On Error GoTo 0
        Exit Sub

ErrorHandler:
        Me.WindowState = FormWindowState.Maximized  ' 自動調整無効

    End Sub

    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '処理名称   :   ウィンドウサイズを保存
    '------------------------------------------------------------------------------------------------------------------------------
    '機能       :   ウィンドウサイズを保存
    '------------------------------------------------------------------------------------------------------------------------------
    '戻り値     :   なし
    '------------------------------------------------------------------------------------------------------------------------------
    Private Sub tgWriteIni()

        Dim txtFileName As String
        Dim dataSection As String

        txtFileName = System.Reflection.Assembly.GetExecutingAssembly().Location.Replace(".exe", "Win.ini")
        dataSection = "Window"

        ' CBOX is written before the minimized check, so it is saved even when the form closes
        ' minimized.
        If Me.MaximizeBox = False Then
            tgIni関係.SetIniData(txtFileName, dataSection, "CBOX", "1")
        Else
            tgIni関係.SetIniData(txtFileName, dataSection, "CBOX", "0")
        End If

        With Me
            ' When minimized, the remaining keys keep the values from an earlier session.
            If .WindowState = FormWindowState.Minimized Then
                Exit Sub    ' 最小化の場合は処理を行わない
            End If

            tgIni関係.SetIniData(txtFileName, dataSection, "WindowState", CStr(CInt(.WindowState)))
            tgIni関係.SetIniData(txtFileName, dataSection, "WinLeft", CStr(.Left))
            tgIni関係.SetIniData(txtFileName, dataSection, "WinTop", CStr(.Top))

            ' 通常サイズの場合に登録する   
            If .WindowState = FormWindowState.Normal Then
                tgIni関係.SetIniData(txtFileName, dataSection, "WinWidth", CStr(.Width))
                tgIni関係.SetIniData(txtFileName, dataSection, "WinHeight", CStr(.Height))
            End If

        End With

    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click

        Dim strURL As String

        strURL = txtURL.Text
        If Len(strURL) > 0 Then
            ' Quotes are removed so the address stays one quoted argument. The browser starts
            ' minimized with focus, and empty text opens nothing.
            Shell("explorer """ & strURL.Replace("""", "") & """", AppWinStyle.MinimizedFocus)
        End If

    End Sub

    Private Sub btnCan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCan.Click
        '---------------------------------------------------------
        '  URLの保存
        '---------------------------------------------------------
        ci.gaibuURL = txtURL.Text
        tgSetConfigInfo(ci)
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

    ''' <summary>
    ''' Double-click fills in a fixed template URL. It is stored only if btnCan is clicked
    ''' afterwards.
    ''' </summary>
    Private Sub txtURL_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtURL.DoubleClick
        txtURL.Text = "http://203.0.113.10:81/exec/exec.php?url=http://203.0.113.10/iReporter/report_call.cgi?PID=XXXX&USER=user01&ACTION=WRITE"
    End Sub
End Class
