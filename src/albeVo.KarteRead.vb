' Reads the chart number and patient name from a separately running application and shows them in
' this form, and opens a chosen chart kind from a button. tgKarteRead first checks that the
' application's file exists. It then infers from a file lock that the application is running and
' binds to that instance over COM to read fields from its open patient form. btnOpen_Click maps
' the code in sendID to a flag and passes it to tgKarteMove.
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class albeVo
    Inherits System.Windows.Forms.Form

    'ダイナミクスが起動しているかどうかを調べる用
    'LongFilesを実行しているかを調べればＯＫ？
    Private Sub tgKarteRead()
        Dim tgErr As Boolean
        Dim tgName As String
        Dim tgPath As String
        Dim tgForm As String

        tgPath = tgFuncs.MDBPATH                    'ダイナミクスのパス
        tgForm = "患者マスター"              'ダイナミクスの開いているフォーム名（これが固定であればの話）

        '----------------------------------------------------------------------
        'ダイナミクスがインストールされていない場合でも通らない
        '----------------------------------------------------------------------
        If System.IO.File.Exists(tgPath) = False Then
            txtCode.Text = ""
            txtName.Text = "存在しない"
            MsgBox("クライアントファイルの存在が確認出来ません。" & vbCrLf & "プログラムを終了します。")
            Me.Close()
            Return
        End If

        '----------------------------------------------------------------------
        'Windows7において、「アプリケーションとして実行」で立ち上げ
        '上記module内のawaysCatは外される！
        '----------------------------------------------------------------------
        Try
            ' Opening with FileShare.None fails while another process holds the file, so an
            ' exception here is taken as the sign that the application is running.
            Dim fs As System.IO.FileStream = System.IO.File.Open( _
                tgPath, System.IO.FileMode.Open, _
                System.IO.FileAccess.Read, _
                System.IO.FileShare.None)
            fs.Close()
        Catch ex As Exception
            tgErr = True
        End Try
        ' tgErr keeps its default False only when the exclusive open succeeded, meaning nothing
        ' holds the file, so the form reports that the application is not running and closes.
        If tgErr = False Then
            txtCode.Text = ""
            txtName.Text = "起動していない"
            MsgBox("ダイナミクスが起動していません。" & vbCrLf & "先にダイナミクスを起動して下さい。")
            Me.Close()
            Return
        End If

        '--------GetObectにて、開いているフォームが取れないので、メソッド（コントロール名の一致）により取得
        Dim iCht As Long
        iCht = 0
        tgName = ""
        Dim tgApp As Object = Nothing   'アプリケーション
        Try

            Dim f As Object                 '個別フォーム
            Dim patientForm As Object       'フォーム
            ' GetObject with a file path binds to the running instance that has that file open,
            ' and its Forms collection is then used through late binding.
            tgApp = GetObject(tgPath)
            '指定の名前のフォームが開いているかを調べる
            Dim tgFlg As Boolean
            tgFlg = False

            For Each f In tgApp.Forms
                If f.Name = tgForm Then
                    tgFlg = True
                    Exit For
                End If
            Next f

            '個別のフォームが開いていない場合は、エラーへ飛ばす
            If (tgFlg = False) Then
                ' Returning here skips the final assignments, so the text boxes keep the
                ' not-opened state.
                Marshal.ReleaseComObject(tgApp)
                txtCode.Text = ""
                txtName.Text = "開かれていない"
                Return
            End If

            patientForm = tgApp.Forms(tgForm) '個別フォームを取得
            ' Val turns non-numeric text into 0, and a missing control throws into the Catch
            ' below, which releases the application.
            iCht = Val(patientForm.Controls("カルテ番号").Value) '診察券番号
            tgName = patientForm.Controls("氏名").Value '氏名
            System.Runtime.InteropServices.Marshal.ReleaseComObject(tgApp)

        Catch ex As Exception
            '初めてのカルテなど、必要なコントロールが存在しないエラーになる場合がある
            If tgApp IsNot Nothing Then Marshal.ReleaseComObject(tgApp)
        End Try
        ' The last digit of the chart number is dropped: 12345 / 10 gives 1234.5, and Int turns
        ' that into 1234. If reading failed, iCht stays 0 and tgName stays empty.
        txtCode.Text = Int(iCht / 10).ToString
        txtName.Text = tgName
    End Sub
    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        '------------任意のカルテを開く

        '開くカルテの種類をパラメータで渡す
        '(' 1=CTRL3でら（普通のカルテ） 2=CTRL２でら（PHS） 3=CTRL4でら（ミニカルテ）
        '   相対的な関係を上記の番号で伝える）
        '（渡した文字列で処理を分岐）
        Dim tgflg As Integer
        tgflg = 0
        ' Only these three exact strings set a flag; any other text leaves tgflg at 0, and no call
        ' is made.
        If Me.sendID.Text = "101" Then
            tgflg = 101     'マルチカルテ
        ElseIf Me.sendID.Text = "102" Then
            tgflg = 102     'PHSカルテ
        ElseIf Me.sendID.Text = "103" Then
            tgflg = 103     'ミニカルテ
        End If

        '                                       tgflg が0の場合は、前回のまま
        If tgflg > 0 Then    '何らかのパラメータが取得できた(ダイナミクスで通常診察モード以外の状態)
            tgKarteMove(tgflg)
        End If
    End Sub
End Class
