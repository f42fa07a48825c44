Option Explicit On
Imports System.IO
Imports System.IO.Directory
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports System.Text
Imports System.Data.OleDb

Partial Public Class albeVo
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs one command, chosen by cmdFlg, against the Access application that has tgFuncs.MDBPATH
    ''' open. 1 runs the insurance check, 101 to 103 requery the reception form or run macros, and
    ''' 201 to 204 issue receipts and prescriptions. 211 to 214 open the reception forms, 301 and
    ''' 2001 print barcode labels, 205, 311 to 313, 401 to 404 and 501 to 503 rename and import
    ''' images, and 1001 and 1002 open forms. The file must exist, another process must hold it
    ''' open, and the 患者マスター form must be open, or nothing is run.
    ''' </summary>
    Private Sub tgKarteMove(ByVal cmdFlg As Integer)

        ' mdbPath keeps the client database path that the shared MDBPATH held on entry. Several
        ' branches below point tgFuncs.MDBPATH at other files, so this local copy is what
        ' GetObject, the 201 memo query and the 204 Explorer call use.
        Dim mdbPath As String
        ' frmName is the single form that every patient-reading branch goes through. It serves
        ' both the open-form check below and the openApp.Forms(frmName) reads in 1, 201, 202, 301
        ' and 2001.
        Dim frmName As String

        '実行中のアプリケーションのパス
        mdbPath = tgFuncs.MDBPATH

        frmName = "患者マスター"

        ' Without the client file there is nothing to automate, so the form closes right away.
        If File.Exists(mdbPath) = False Then
            ' tgIniWrite fills the code and name boxes with the patient number and name. Here they
            ' double as a status display: the code box is cleared and the name box says why
            ' nothing ran.
            txtCode.Text = ""
            txtName.Text = "存在しない"
            ' The message says the client file cannot be found and that the program will end.
            MsgBox("クライアントファイルの存在が確認出来ません。" & vbCrLf & "プログラムを終了します。")
            ' Close does not end the running method, so the Exit Sub on the next line is what
            ' stops the rest of the command from running against a missing file.
            Me.Close()
            Exit Sub
        End If

        '使用中のアプリケーションファイルのオープンロックチェックをする
        Dim fileStream As System.IO.FileStream
        ' flgLock becomes True only when the exclusive open below throws, and True is the state
        ' that lets the command go on.
        Dim flgLock As Boolean
        flgLock = False
        Try
            ' Opening with FileShare.None succeeds only when no other process has the file open. A
            ' successful open therefore means Access is not running it, and a thrown exception
            ' (flgLock = True) is the required state for continuing.
            fileStream = System.IO.File.Open(mdbPath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
            ' Closing right away releases the exclusive handle, so the check itself never keeps
            ' Access from opening the file.
            fileStream.Close()
        Catch ex As System.Exception
            ' Any exception sets the flag, not only a sharing violation. An access-denied or other
            ' I/O error on the open is therefore also taken to mean the file is in use.
            flgLock = True
        End Try

        ' The file opened exclusively without error, which means Access is not running it, so the
        ' program closes.
        If flgLock = False Then
            ' This is the same status display as for the missing file, now reporting that the
            ' application is not running.
            txtCode.Text = ""
            txtName.Text = "起動していない"
            ' The message asks the user to start the application first, and the form then closes
            ' as in the missing-file case.
            MsgBox("ダイナミクスが起動していません。" & vbCrLf & "先にダイナミクスを起動して下さい。")
            Me.Close()
            Exit Sub
        End If

        ' patientID starts at 0 and is overwritten only in the image branches, which load it from
        ' the KarteNoBranch key of the patient INI that tgIniWrite maintains.
        Dim patientID As Long
        Dim patientName As String
        patientID = 0
        patientName = ""

        ' openApp is declared outside the Try and starts as Nothing, so the Finally can tell
        ' whether GetObject returned an object before releasing one.
        Dim openApp As Object = Nothing
        Try

            'Accessの場合
            openApp = GetObject(mdbPath)
            ' The scan of open forms sets flgfrm, and flgfrm decides whether any command runs at
            ' all.
            Dim flgfrm As Boolean
            flgfrm = False
            ' Access lists only open forms in Forms, so this checks that the patient master form
            ' is open before any control is read.
            For Each eachForms In openApp.Forms
                ' The form is found by an exact string comparison, so frmName must match the
                ' Access form name character for character.
                If eachForms.Name = frmName Then
                    flgfrm = True
                    Exit For
                End If
            Next
            If flgfrm = False Then
                ' The code box is cleared and the name box shows the not-open status text.
                txtCode.Text = ""
                txtName.Text = "開かれていない"
                ' A missing form ends the command with only the status text and no message box.
                Exit Sub
            End If

            ' DoCmd is fetched once here. Command 1 uses it to reopen the patient master, and 1001
            ' and 1002 use it to open their forms.
            Dim doCmd As Object = openApp.DoCmd
            ' frm and frmFlg are shared by 101, 1001 and 1002, and each of those branches resets
            ' frmFlg to False before its own form scan.
            Dim frm As Object
            Dim frmFlg As Boolean
            ' Only command 1 uses these four number strings. It reads them from the patient master
            ' controls and passes the non-null ones to HKKAKUNIN.
            Dim strHokensho As String
            Dim strRoujin As String
            Dim strKohi As String
            Dim strKohi2 As String

            ' Command 1 reads every field after the filtered OpenForm, so the values passed on
            ' come from the record the form shows after reopening.
            If cmdFlg = 1 Then
                ' Inside this With, each leading-dot member is late-bound against the live Access
                ' form, so every value is read at the moment its line runs.
                With openApp.Forms(frmName)

                    ' This reopens the patient master filtered to the number typed in sendID. Val
                    ' turns non-numeric input into 0.
                    doCmd.OpenForm(frmName, , "SELECT カルテ番号 FROM Q_患者マスター WHERE カルテ番号=" & Val(sendID.Text).ToString)

                    ' strHokensho is read even when the field is null, but it reaches HKKAKUNIN
                    ' only in the branches where the insurer number is not null.
                    strHokensho = .Controls("保険者番号").Value.ToString

                    ' Converting a DBNull control value to String raises an invalid cast, so the
                    ' null test comes before the assignment and a null gives "".
                    If IsDBNull(.Controls("老人市番号").Value) Then
                        strRoujin = ""
                    Else
                        ' This assigns the control itself, not its Value. The late-bound
                        ' conversion to String goes through the control's default property to get
                        ' the text.
                        strRoujin = .Controls("老人市番号")
                    End If

                    ' Both 公費 numbers are read once here. The nested tests below read the control
                    ' values again each time they branch instead of testing these strings.
                    strKohi = .Controls("公費負担者番号").Value.ToString
                    strKohi2 = .Controls("第２公費負担者番号").Value.ToString

                    ' The nesting passes DBNull.Value, not the strings read above, for each null
                    ' field. Calling ToString on a DBNull gives "", so the strings alone cannot
                    ' tell HKKAKUNIN the difference between a null and an empty number. Argument
                    ' order is insurer, 老人市, first 公費, second 公費, chart number, 本人コード.
                    If IsDBNull(.Controls("保険者番号").Value) Then
                        ' Under a null insurer, this level splits on 老人市番号 and the two levels
                        ' below split on the first and second 公費 numbers. The same three-level
                        ' split repeats under a present insurer, which gives sixteen HKKAKUNIN
                        ' calls in all, one for each null pattern.
                        If IsDBNull(.Controls("老人市番号").Value) Then
                            If IsDBNull(.Controls("公費負担者番号").Value) Then
                                If IsDBNull(.Controls("第２公費負担者番号").Value) Then
                                    ' With all four numbers null, HKKAKUNIN gets four DBNull
                                    ' values followed by the chart number and 本人コード, each
                                    ' converted with Val.
                                    openApp.Run("HKKAKUNIN", DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                Else
                                    ' Only the second 公費 number is present, so it is the only
                                    ' string argument.
                                    openApp.Run("HKKAKUNIN", DBNull.Value, DBNull.Value, DBNull.Value, strKohi2, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                End If
                            Else
                                If IsDBNull(.Controls("第２公費負担者番号").Value) Then
                                    openApp.Run("HKKAKUNIN", DBNull.Value, DBNull.Value, strKohi, DBNull.Value, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                Else
                                    ' The insurer and 老人市 numbers are null and both 公費 numbers are
                                    ' present.
                                    openApp.Run("HKKAKUNIN", DBNull.Value, DBNull.Value, strKohi, strKohi2, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                End If
                            End If
                        Else
                            '次に公費負担者番号と第２公費負担者番号をチェック
                            If IsDBNull(.Controls("公費負担者番号").Value) Then
                                If IsDBNull(.Controls("第２公費負担者番号").Value) Then
                                    ' Only strRoujin is passed as a string, and the other three
                                    ' number slots get DBNull.Value.
                                    openApp.Run("HKKAKUNIN", DBNull.Value, strRoujin, DBNull.Value, DBNull.Value, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                Else
                                    openApp.Run("HKKAKUNIN", DBNull.Value, strRoujin, DBNull.Value, strKohi2, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                End If
                            Else
                                If IsDBNull(.Controls("第２公費負担者番号").Value) Then
                                    openApp.Run("HKKAKUNIN", DBNull.Value, strRoujin, strKohi, DBNull.Value, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                Else
                                    ' The insurer is null and the other three numbers are present.
                                    openApp.Run("HKKAKUNIN", DBNull.Value, strRoujin, strKohi, strKohi2, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                End If
                            End If
                        End If
                    Else
                        ' With the insurer present, strHokensho fills the first argument of every
                        ' call below. The other three numbers are tested in the same order as in
                        ' the null-insurer half.
                        If IsDBNull(.Controls("老人市番号").Value) Then
                            If IsDBNull(.Controls("公費負担者番号").Value) Then
                                If IsDBNull(.Controls("第２公費負担者番号").Value) Then
                                    ' Only the insurer number is present.
                                    openApp.Run("HKKAKUNIN", strHokensho, DBNull.Value, DBNull.Value, DBNull.Value, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                Else
                                    openApp.Run("HKKAKUNIN", strHokensho, DBNull.Value, DBNull.Value, strKohi2, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                End If
                            Else
                                If IsDBNull(.Controls("第２公費負担者番号").Value) Then
                                    openApp.Run("HKKAKUNIN", strHokensho, DBNull.Value, strKohi, DBNull.Value, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                Else
                                    openApp.Run("HKKAKUNIN", strHokensho, DBNull.Value, strKohi, strKohi2, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                End If
                            End If
                        Else
                            If IsDBNull(.Controls("公費負担者番号").Value) Then
                                If IsDBNull(.Controls("第２公費負担者番号").Value) Then
                                    openApp.Run("HKKAKUNIN", strHokensho, strRoujin, DBNull.Value, DBNull.Value, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                Else
                                    openApp.Run("HKKAKUNIN", strHokensho, strRoujin, DBNull.Value, strKohi2, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                End If
                            Else
                                If IsDBNull(.Controls("第２公費負担者番号").Value) Then
                                    openApp.Run("HKKAKUNIN", strHokensho, strRoujin, strKohi, DBNull.Value, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                Else
                                    ' All four numbers are present, so each string read above is
                                    ' passed as it stands.
                                    openApp.Run("HKKAKUNIN", strHokensho, strRoujin, strKohi, strKohi2, Val(.Controls("カルテ番号").Value), Val(.Controls("本人コード").Value))
                                End If
                            End If
                        End If
                    End If
                End With
            ElseIf cmdFlg = 101 Then
                ' frmFlg is shared with 1001 and 1002, so it is reset before this scan.
                frmFlg = False
                For Each eachForms In openApp.Forms
                    If eachForms.Name = "受付" Then
                        frmFlg = True
                        Exit For
                    End If
                Next

                ' 101 only requeries 受付 when it is open and does nothing otherwise.
                If frmFlg = True Then
                    frm = openApp.Forms("受付")
                    ' Requery makes the 受付 form, which is already open, reload its records in
                    ' place.
                    frm.Requery()
                End If

            ElseIf cmdFlg = 102 Then
                ' Run calls a procedure in the open database by name, with no arguments. If the
                ' call raises an error, that error reaches the outer Catch, which shows its
                ' message.
                openApp.Run("NYUURYOKU")

            ElseIf cmdFlg = 103 Then
                ' 103 runs HYOUSHI the same way as 102, with no arguments and no check beforehand.
                openApp.Run("HYOUSHI")

            ElseIf cmdFlg = 201 Then
                'テレフォニークライアントでの領収書発行
                Dim ryousyuDate As String

                ' Val returns a Double, which is rounded to the nearest whole number when it is
                ' stored in these Long variables.
                Dim PxCode As Long
                Dim ryousyuKingaku As Long
                Dim ryousyuName As String

                ' ryousyuDate starts as "", so a null 受診日 leaves it empty and IsDate below rejects
                ' it.
                ryousyuDate = ""

                With openApp.Forms(frmName)

                    If IsDBNull(.Controls("カルテ番号").Value) Then
                        ' -99999999 marks a null field. A receipt is issued only when both the
                        ' chart number and the collected amount were present.
                        PxCode = -99999999
                    Else
                        ' Val reads the leading number and stops at the first character it cannot
                        ' parse. For example, "123abc" gives 123.
                        PxCode = Val(.Controls("カルテ番号").Value)
                    End If

                    If IsDBNull(.Controls("徴収金額").Value) Then
                        ryousyuKingaku = -99999999
                    Else
                        ' The collected amount decides the path. A null amount ends the command
                        ' silently, zero goes on to issue, and any other value shows a message.
                        ryousyuKingaku = Val(.Controls("徴収金額").Value)
                    End If

                    If IsDBNull(.Controls("氏名").Value) Then
                    Else
                        ' ryousyuName is declared without a value, so it stays Nothing when the
                        ' name is null, and string concatenation treats that Nothing as "".
                        ryousyuName = .Controls("氏名").Value
                    End If
                    '非天引き徴収の場合
                    If PxCode <> -99999999 And ryousyuKingaku <> -99999999 Then
                        '非天引きの場合
                        If Not ryousyuKingaku = 0 Then
                            ' The message says the amount is not zero and so no receipt is issued.
                            ' Nothing is written or launched.
                            MsgBox("領収金額がゼロ円ではありませんので発行しません。", , "確認")
                            Exit Sub
                        Else
                            Dim PvCode As Long

                            If IsDBNull(.Controls("受診コード").Value) Then
                            Else
                                PvCode = Val(.Controls("受診コード").Value)
                            End If

                            If IsDBNull(.Controls("受診日").Value) Then
                            Else
                                ' 受診日 is copied as text so that IsDate can check it before
                                ' DateValue converts it. DateValue throws on text that is not a
                                ' date.
                                ryousyuDate = .Controls("受診日").Value
                            End If
                            ' A missing or unparsable visit date, or a 受診コード that is null or below
                            ' 1 (PvCode stays 0 when null), ends the command with no message.
                            If IsDate(ryousyuDate) = False Then
                                Exit Sub
                            End If
                            If PvCode < 1 Then Exit Sub
                            Dim visitDate As Date
                            ' DateValue keeps only the date part, so a visit date stored with a
                            ' time still compares equal to Today on the same day.
                            visitDate = DateValue(ryousyuDate)
                            '受診日が本日と一致しない場合
                            If visitDate <> Today() Then
                                ' Any answer other than Yes stops here, before the memo query runs
                                ' and before the receipt file is written.
                                If MsgBox("本日の受診ではありませんが発行しますか？", MsgBoxStyle.YesNo, "確認") <> MsgBoxResult.Yes Then
                                    Exit Sub
                                End If
                            End If

                            Dim ryousyuLabel As String
                            ' The last digit of the chart number is shown as a branch. For
                            ' example, 12345 gives "カルテ番号(1234-5)".
                            ryousyuLabel = "カルテ番号(" & Format(Int(PxCode / 10), "0") & "-" & Format(PxCode Mod 10, "0") & ")"
                            Dim ryousyuComment As String
                            ' ryousyuComment collects the flagged memo lines. It stays "" when
                            ' none is found, which leaves the fifth line of the receipt file
                            ' blank.
                            ryousyuComment = ""

                            Dim ryousyuKusuriName As String
                            ' ryousyuKusuriName starts as "" so that the Length test below still
                            ' works when the subform's drug name is null.
                            ryousyuKusuriName = ""
                            ' The drug name comes from the subform's current record. When it is
                            ' non-empty, the fourth line of the receipt file is "＋"; otherwise
                            ' that line is blank.
                            If IsDBNull(.Controls("受診投薬サブフォーム")("薬名").Value) = False Then ryousyuKusuriName = .Controls("受診投薬サブフォーム")("薬名").Value
                            Dim ryousyuPlus As String
                            ryousyuPlus = ""
                            If ryousyuKusuriName.Length > 0 Then
                                ryousyuPlus = "＋"
                            End If

                            ' dbPx reads the memo query, which runs through the shared tgFuncs
                            ' connection rather than through the Access automation object.
                            Dim dbPx As OleDb.OleDbDataReader
                            Dim strSQL As String
                            strSQL = ""
                            ' This points the shared OLE DB helper at the same file Access holds
                            ' open, so the memo query runs while Access stays running.
                            tgFuncs.MDBPATH = mdbPath
                            ' If the connection does not open, the command ends with no message
                            ' and no receipt file.
                            If Not tgFuncs.tgOpenDB() Then
                                Exit Sub
                            End If
                            strSQL = "Select * From [受診メモ]"
                            ' PxCode is a Long, so the number added to the query holds only digits
                            ' and an optional sign.
                            strSQL = strSQL & " Where [カルテ番号]=" & PxCode.ToString
                            ' Access date literals take the #yyyy/MM/dd# form, so the visit date
                            ' is formatted to match only that day's memos.
                            strSQL = strSQL & " And [日付]=#" & Format(visitDate, "yyyy/MM/dd") & "#"
                            ' Cm is the shared command object of tgFuncs, and setting CommandText
                            ' replaces whatever an earlier query left there.
                            tgFuncs.Cm.CommandText = strSQL
                            Try
                                ' If the query fails, it is logged, the connection is closed and
                                ' the command ends, so no receipt is produced.
                                dbPx = tgFuncs.Cm.ExecuteReader()
                            Catch ex As Exception
                                tgFuncs.tgLog(ex.Message)
                                tgFuncs.tgCloseDB()
                                Exit Sub
                            End Try
                            ' Every matching memo row is read in the order the reader returns it,
                            ' and each flagged row becomes one line of the comment block.
                            While dbPx.Read()
                                Dim strComment As String
                                strComment = ""
                                If Not IsDBNull(dbPx("コメント")) Then
                                    ' A null comment stays "" and cannot contain the marker, so it
                                    ' adds nothing.
                                    strComment = dbPx("コメント")
                                End If
                                ' Only memos containing "***" go on the receipt, with the marker
                                ' removed and one memo per line. For example, "***再来院" becomes
                                ' "再来院".
                                If strComment.IndexOf("***") >= 0 Then
                                    ' A line break goes in only before the second and later
                                    ' entries, so the block has no leading empty line. For
                                    ' example, "***A" and "***B" give "A", a line break and "B".
                                    If Len(ryousyuComment) > 0 Then ryousyuComment = ryousyuComment & vbCrLf
                                    ryousyuComment = ryousyuComment & Replace(strComment, "***", "")
                                End If
                            End While
                            dbPx.Close()
                            tgFuncs.tgCloseDB()

                            ' The receipt file has five lines in a fixed order: chart label, name,
                            ' visit date, drug marker and memo comments. A null name gives an
                            ' empty second line.
                            Dim ryousyuText As String
                            ryousyuText = ryousyuLabel & vbCrLf
                            ryousyuText = ryousyuText & ryousyuName & vbCrLf
                            ryousyuText = ryousyuText & Format(visitDate, "yyyy/MM/dd") & vbCrLf
                            ryousyuText = ryousyuText & ryousyuPlus & vbCrLf
                            ryousyuText = ryousyuText & ryousyuComment & vbCrLf
                            ' The receipt file has a fixed path and name, and each issue
                            ' overwrites the previous file rather than adding to it.
                            Dim strText As String
                            strText = "C:\lorrevex\2-4受付番号発行システムR\kawatazero.txt"
                            ' Shift_JIS is requested by name, so the Japanese text of names and
                            ' memos is written in that code page for the receipt tool to read.
                            Dim enc As Encoding = Encoding.GetEncoding("shift_jis")
                            ' The file is overwritten on every issue in Shift_JIS, and the
                            ' launched receipt tool reads it. Shell does not wait, so the file
                            ' must be complete before the tool starts.
                            File.WriteAllText(strText, ryousyuText, enc)

                            ' The tool path contains no spaces, so Shell receives it unquoted,
                            ' with the one argument after a single space.
                            Dim ryousyuExe As String
                            ryousyuExe = "C:\lorrevex\2-4受付番号発行システムR\lorrevexUkeMachi.exe"
                            ryousyuExe = ryousyuExe & " DormeliaZero"
                            ' Shell returns as soon as the process starts, so tgHakkoSumi runs in
                            ' Access without waiting for the receipt tool to finish.
                            Shell(ryousyuExe, AppWinStyle.MinimizedFocus)
                            ' tgHakkoSumi runs in Access after the receipt tool is launched. It
                            ' gets 2 here and in 204, and 1 after SHOHOU in 203.
                            openApp.Run("tgHakkoSumi", 2)
                        End If
                    End If
                End With

            ElseIf cmdFlg = 202 Then
                'テレフォニークライアントでの200円領収書発行
                Dim ryousyuDate As String

                ' 202 uses the same -99999999 null marker for the chart number, but it reads no
                ' amount, 受診コード, drug or memo.
                Dim PxCode As Long
                Dim ryousyuName As String

                ryousyuDate = ""

                With openApp.Forms(frmName)

                    If IsDBNull(.Controls("カルテ番号").Value) Then
                        PxCode = -99999999
                    Else
                        PxCode = Val(.Controls("カルテ番号").Value)
                    End If

                    If IsDBNull(.Controls("氏名").Value) Then
                    Else
                        ryousyuName = .Controls("氏名").Value
                    End If
                    ' 202 requires only a present chart number and a parseable visit date. It does
                    ' not check that the visit is today.
                    If PxCode <> -99999999 Then
                        If IsDBNull(.Controls("受診日").Value) Then
                        Else
                            ryousyuDate = .Controls("受診日").Value
                        End If
                        If IsDate(ryousyuDate) = False Then
                            Exit Sub
                        End If
                        Dim visitDate As Date
                        ' visitDate is formatted as yyyy/MM/dd for the third line of the file.
                        visitDate = DateValue(ryousyuDate)
                        Dim ryousyuLabel As String
                        ryousyuLabel = "カルテ番号(" & Format(Int(PxCode / 10), "0") & "-" & Format(PxCode Mod 10, "0") & ")"

                        ' The first line written for this receipt is the plain chart number, for
                        ' example "12345", with the last digit kept.
                        ryousyuLabel = PxCode.ToString

                        Dim ryousyuText As String
                        ryousyuText = ryousyuLabel & vbCrLf
                        ryousyuText = ryousyuText & ryousyuName & vbCrLf
                        ryousyuText = ryousyuText & Format(visitDate, "yyyy/MM/dd") & vbCrLf

                        Dim strText As String
                        strText = "C:\lorrevex\2-4受付番号発行システムR\dormelia200en.txt"
                        Dim enc As Encoding = Encoding.GetEncoding("shift_jis")
                        ' 202 writes its own three-line file: number, name and date. It starts the
                        ' same tool with the argument "Dormelia200en" instead of "DormeliaZero".
                        File.WriteAllText(strText, ryousyuText, enc)

                        Dim ryousyuExe As String
                        ryousyuExe = "C:\lorrevex\2-4受付番号発行システムR\lorrevexUkeMachi.exe"
                        ryousyuExe = ryousyuExe & " Dormelia200en"
                        ' Unlike 201, 202 does not call tgHakkoSumi after launching the tool.
                        Shell(ryousyuExe, AppWinStyle.MinimizedFocus)
                    End If
                End With

            ElseIf cmdFlg = 203 Then
                ' SHOHOU runs first. If it raises an error, the jump to the outer Catch means
                ' tgHakkoSumi is never called.
                openApp.Run("SHOHOU")
                openApp.Run("tgHakkoSumi", 1)

            ElseIf cmdFlg = 204 Then
                ' Process.Start does not wait for Explorer, so tgRyoshu and tgHakkoSumi run right
                ' after Explorer starts.
                Process.Start("EXPLORER.EXE", mdbPath)
                openApp.Run("tgRyoshu")
                openApp.Run("tgHakkoSumi", 2)
            ElseIf cmdFlg >= 211 And cmdFlg <= 214 Then
                Dim StrFrmName As String
                ' 211 to 214 open "_■受付1" to "_■受付4".
                StrFrmName = "_■受付" & Format(cmdFlg - 210, "0")
                ' tgOpenUketsuke receives the form name as its only argument. For example, 213
                ' passes "_■受付3".
                openApp.Run("tgOpenUketsuke", StrFrmName)

            ElseIf cmdFlg = 301 Then
                Dim ryousyuDate As String

                Dim PxCode As Long
                Dim ryousyuName As String

                ryousyuDate = ""

                With openApp.Forms(frmName)

                    If IsDBNull(.Controls("カルテ番号").Value) Then
                        PxCode = -99999999
                    Else
                        PxCode = Val(.Controls("カルテ番号").Value)
                    End If

                    If IsDBNull(.Controls("氏名").Value) Then
                    Else
                        ryousyuName = .Controls("氏名").Value
                    End If
                    ' A null chart number ends 301 silently, and nothing is written or printed.
                    If PxCode <> -99999999 Then
                        Dim bcPxCode As String
                        Dim strText As String
                        ' The label gets the chart number without its last digit and no padding:
                        ' 12345 gives "1234". 2001 instead pads to four digits.
                        bcPxCode = Format(Int(PxCode / 10), "0")
                        Dim expSPC10 As String
                        ' The SPC10 path under Program Files (x86) is tried first, then the SPC9
                        ' 3.7 path under Program Files. Without either, a message is shown and no
                        ' label is printed.
                        expSPC10 = "C:\Program Files (x86)\KING JIM\TEPRA SPC10\SPC10.exe"
                        If File.Exists(expSPC10) = False Then
                            expSPC10 = "C:\Program Files\KING JIM\PCﾗﾍﾞﾙｼｽﾃﾑ SPC9 3.7\SPC9V37.exe"
                            If File.Exists(expSPC10) = False Then
                                expSPC10 = ""
                            End If
                        End If

                        If expSPC10 = "" Then
                            MsgBox("テプラ印刷用ソフトウェアをインストールして下さい。", , "確認")
                            Exit Sub
                        End If

                        ' The CSV holds only the shortened chart number, with no header and no
                        ' line break, and each print overwrites it.
                        strText = "c:\lorrevex\lorrevexBarcode\msb.csv"
                        Dim enc As Encoding = Encoding.GetEncoding("shift_jis")
                        File.WriteAllText(strText, bcPxCode, enc)
                        Dim bcStr As String
                        ' The template, the CSV and the count are joined by commas and wrapped in
                        ' quotes, so the space-containing paths reach the label tool as one /p
                        ' argument.
                        bcStr = expSPC10 & " /p " & """" & "c:\lorrevex\lorrevexBarcode\lorrevexBarcode.tpc,c:\lorrevex\lorrevexBarcode\msb.csv,1" & """"
                        ' Shell starts the label tool and returns at once, so the CSV has to be
                        ' written before this line, as it is.
                        Shell(bcStr, AppWinStyle.MinimizedFocus)
                    End If
                End With

            ElseIf (cmdFlg = 205) Or (cmdFlg >= 311 And cmdFlg <= 313) Then
                'SimpleScan.exeの起動
                Dim pidBaseFile As String
                Dim sectionName As String
                pidBaseFile = tgBaseFolder & PatientIDiniName
                ' This is the section that tgIniWrite fills. Outside dbSearch 1 mode, tgIniWrite
                ' writes KarteNoBranch there. In that mode it writes KarteNoSet instead, and
                ' tgIshiIniWrite seeds an empty KarteNoBranch with "-1", which leads to the
                ' message branch below.
                sectionName = "Patient.Info"
                ' Val turns a missing or non-numeric KarteNoBranch into 0, which passes the >= 0
                ' test. The "診療入力画面が開かれていません" message therefore appears only for a negative value.
                patientID = Val(tgIni関係.GetIniData(pidBaseFile, sectionName, "KarteNoBranch"))
                If patientID >= 0 Then
                    Dim strKarute As String
                    ' strKarute becomes the prefix of every file renamed in this branch.
                    strKarute = Format(Int(patientID / 10), "0")
                    Dim strGazou As String
                    strGazou = ""
                    Dim strFolder As String
                    strFolder = ""
                    Dim strScan As String
                    strScan = ""
                    Dim strHandExe As String
                    strHandExe = ""
                    Dim strExtension As String
                    strExtension = ""
                    Dim strOpen As String
                    strOpen = ""
                    Dim groupID As Integer
                    groupID = 0
                    Dim cateID As Integer
                    cateID = 0

                    ' 312 uses the same folder key with the alternate drawing tool key
                    ' (pAExeFreeDrawing2). 313 uses the alternate folder key (pAPathFreeDrawing2).
                    ' 205 and 311 share the defaults and group 2.
                    If cmdFlg = 312 Then
                        strOpen = "pAPathFreeDrawing"
                        strHandExe = "pAExeFreeDrawing2"
                        groupID = 6
                        cateID = 1
                    ElseIf cmdFlg = 313 Then
                        strOpen = "pAPathFreeDrawing2"
                        strHandExe = "pAExeFreeDrawing"
                        groupID = 6
                        cateID = 1
                    Else
                        strOpen = "pAPathFreeDrawing"
                        strHandExe = "pAExeFreeDrawing"
                        groupID = 2
                        cateID = 1
                    End If

                    ' MDBPATH is not restored at the end of the branch, so it keeps pointing at
                    ' the settings database until other code sets it again.
                    tgFuncs.MDBPATH = "C:\lorrevex\1-99リンクバーMSS\環境設定.mdb"
                    If Not tgFuncs.tgOpenDB() Then
                        ' The message says the settings cannot be opened. Nothing has been renamed
                        ' or started yet at this point.
                        MsgBox("環境設定を開くことが出来ません。", , "確認")
                        Exit Sub
                    End If

                    Dim strSQL As String
                    Dim dbID As OleDb.OleDbDataReader

                    'EvalueはExeのパスの読み込み
                    strSQL = "Select * From [_■環境設定]"
                    ' Each setting is a separate query on EKey. If several rows share a key, the
                    ' last non-null EValue read wins, and a missing or null row leaves the
                    ' variable as it was.
                    strSQL = strSQL & " Where [EKey]='pAExeImageImport'"
                    tgFuncs.Cm.CommandText = strSQL
                    Try
                        dbID = tgFuncs.Cm.ExecuteReader()
                        While dbID.Read()
                            If Not IsDBNull(dbID("EValue")) Then
                                strGazou = dbID("EValue")
                            End If
                        End While
                        ' A failed query is only logged, and the variable keeps its start value.
                        ' For 311 to 313, an empty import path makes File.Exists return False, so
                        ' the not-found message appears after renaming.
                        dbID.Close()
                    Catch ex As Exception
                        tgFuncs.tgLog(ex.Message)
                    End Try

                    'EValueは開かれるフォルダーのパスの読み込み
                    strSQL = "Select * From [_■環境設定]"
                    ' strOpen, chosen above, names the folder setting. 313 therefore reads a
                    ' different folder key from 205, 311 and 312.
                    strSQL = strSQL & " Where [EKey]='" & strOpen & "'"
                    tgFuncs.Cm.CommandText = strSQL
                    Try
                        dbID = tgFuncs.Cm.ExecuteReader()
                        While dbID.Read()
                            If Not IsDBNull(dbID("EValue")) Then
                                strFolder = dbID("EValue")
                            End If
                        End While
                        dbID.Close()
                    Catch ex As Exception
                        tgFuncs.tgLog(ex.Message)
                    End Try

                    'EValueは開かれるExeのパスの読み込み
                    strSQL = "Select * From [_■環境設定]"
                    ' strHandExe serves here as the key for the drawing tool path. It is reused
                    ' below to hold the pFootSwitch value.
                    strSQL = strSQL & " Where [EKey]='" & strHandExe & "'"
                    tgFuncs.Cm.CommandText = strSQL
                    Try
                        dbID = tgFuncs.Cm.ExecuteReader()
                        While dbID.Read()
                            If Not IsDBNull(dbID("EValue")) Then
                                strScan = dbID("EValue")
                            End If
                        End While
                        dbID.Close()
                    Catch ex As Exception
                        tgFuncs.tgLog(ex.Message)
                    End Try

                    strSQL = "Select * From [_■環境設定]"
                    strSQL = strSQL & " Where [EKey]='pFootSwitch'"
                    tgFuncs.Cm.CommandText = strSQL
                    Try
                        dbID = tgFuncs.Cm.ExecuteReader()
                        While dbID.Read()
                            If Not IsDBNull(dbID("EValue")) Then
                                ' From here on strHandExe holds the foot switch setting. When the
                                ' pFootSwitch row is missing or null, it keeps the key name, which
                                ' never equals "true", so no Explorer window opens.
                                strHandExe = dbID("EValue")
                            End If
                        End While
                        dbID.Close()
                    Catch ex As Exception
                        tgFuncs.tgLog(ex.Message)
                    End Try

                    strSQL = "Select * From [_■環境設定]"
                    strSQL = strSQL & " Where [EKey]='pFileFDExtension'"
                    tgFuncs.Cm.CommandText = strSQL
                    Try
                        dbID = tgFuncs.Cm.ExecuteReader()
                        While dbID.Read()
                            If Not IsDBNull(dbID("EValue")) Then
                                ' Split does not trim, so each extension entry keeps any spaces it
                                ' was stored with, and IndexOf then looks for those spaces too.
                                strExtension = dbID("EValue")
                            End If
                        End While
                        dbID.Close()
                    Catch ex As Exception
                        tgFuncs.tgLog(ex.Message)
                    End Try
                    ' The settings connection is closed before any outside process starts, so it
                    ' is not held open while the user draws or imports.
                    tgFuncs.tgCloseDB()

                    ' The comparison uses the lowercased value, so "True" or "TRUE" also opens the
                    ' folder. Shell does not wait for Explorer.
                    If strHandExe.ToLower = "true" Then
                        Shell("explorer """ & strFolder & """", AppWinStyle.MinimizedFocus)
                    End If

                    ' 205 ignores the configured import tool and always uses the fixed
                    ' imgImport.exe path. 313 starts no drawing tool. Every other code runs the
                    ' configured tool and waits for it to exit, so the files it saves exist before
                    ' the rename loop scans the folder.
                    If cmdFlg = 205 Then
                        strGazou = "C:\lorrevex\ImgViewCap\imgImport.exe"
                    Else
                        If cmdFlg = 313 Then
                        Else
                            ' A missing or empty drawing tool path skips the tool silently. The
                            ' branch then goes straight on to rename whatever is already in the
                            ' folder.
                            If File.Exists(strScan) Then
                                Dim ScanProcess As Process
                                ScanProcess = Process.Start(strScan)
                                ' WaitForExit blocks the calling thread until the drawing tool
                                ' closes.
                                ScanProcess.WaitForExit()
                            End If
                        End If
                    End If

                    Dim extArray() As String
                    ' Each comma-separated entry is matched with IndexOf anywhere in the
                    ' lowercased full path, not only at its end. An empty pFileFDExtension splits
                    ' into one empty entry, and that entry matches every file in the folder.
                    extArray = strExtension.Split(",")
                    Dim allFiles() As String
                    ' If the folder key is missing or null, strFolder stays "" and GetFiles
                    ' throws. The outer Catch then shows the exception message and nothing is
                    ' renamed or imported.
                    allFiles = Directory.GetFiles(strFolder, "*")
                    Dim fbFileName As String
                    Dim fbExtension As String
                    Dim fileCnt As Integer
                    fbFileName = ""
                    ' fileCnt counts renamed files across the whole folder, so the first rename
                    ' gets 0001, the second 0002, and so on.
                    fileCnt = 0
                    For Each fbTPath As String In allFiles
                        For Each fbEx As String In extArray
                            ' Lowercasing both sides makes the match ignore case, so a path
                            ' containing ".PNG" matches the entry ".png".
                            fbFileName = fbTPath.ToLower
                            fbExtension = fbEx.ToLower
                            If fbFileName.IndexOf(fbExtension) >= 0 Then
                                fileCnt = fileCnt + 1
                                Dim FBNames As String
                                ' The new name is <chart number without last
                                ' digit>_<yyyyMMddHHmmss>_<4-digit counter>_fd<extension entry as
                                ' lowercased>. For example, chart 12345 with entry ".png" gives
                                ' "1234_..._0001_fd.png". The counter keeps names apart when
                                ' several files are renamed within the same second.
                                FBNames = Path.GetDirectoryName(fbTPath) & "\" & strKarute & "_" & Format(Now(), "yyyyMMddHHmmss") & "_" & Format(fileCnt, "0000") & "_fd" & fbExtension
                                ' File.Move throws when a file with the new name already exists.
                                ' That exception goes to the outer Catch, like any other here, and
                                ' stops the branch before the import.
                                File.Move(fbTPath, FBNames)
                            End If
                        Next
                    Next

                    ' For 205 this checks the fixed import path, and for 311 to 313 it checks the
                    ' pAExeImageImport setting. Either way, the renames above have already been
                    ' done.
                    If File.Exists(strGazou) Then
                        If cmdFlg = 205 Then
                            Dim gzProcess As Process
                            Dim frmCount As Integer
                            Dim gzProcStr As String
                            Dim gzFileName As String
                            ' 205 runs the import tool once with argument "1", which goes with
                            ' imgImport.ini, and writes no GroupID or CategoryID beforehand.
                            For frmCount = 1 To 1
                                gzProcStr = ""
                                gzFileName = ""
                                If frmCount = 1 Then
                                    gzProcStr = gzProcStr & "1"
                                    gzFileName = Path.GetDirectoryName(strGazou) & "\imgImport.ini"
                                Else
                                    gzProcStr = gzProcStr & "1,imgImport" & frmCount.ToString & ".ini"
                                    gzFileName = Path.GetDirectoryName(strGazou) & "\imgImport" & frmCount.ToString & ".ini"
                                End If
                                gzProcess = Process.Start(strGazou, gzProcStr)
                                ' WaitForExit blocks until the import tool ends, so the command
                                ' does not return while the tool is running.
                                gzProcess.WaitForExit()
                            Next
                        ElseIf cmdFlg = 313 Then
                            Dim gzProcess As Process
                            Dim frmCount As Integer
                            Dim gzProcStr As String
                            Dim gzFileName As String
                            ' 313 runs only the third setting: argument "1,imgImport3.ini". It
                            ' does not write GroupID or CategoryID into that ini first.
                            For frmCount = 3 To 3
                                gzProcStr = ""
                                gzFileName = ""
                                If frmCount = 1 Then
                                    gzProcStr = gzProcStr & "1"
                                    gzFileName = Path.GetDirectoryName(strGazou) & "\imgImport.ini"
                                Else
                                    gzProcStr = gzProcStr & "1,imgImport" & frmCount.ToString & ".ini"
                                    gzFileName = Path.GetDirectoryName(strGazou) & "\imgImport" & frmCount.ToString & ".ini"
                                End If
                                gzProcess = Process.Start(strGazou, gzProcStr)
                                gzProcess.WaitForExit()
                            Next
                        Else
                            Dim gzProcess As Process
                            Dim frmCount As Integer
                            Dim gzProcStr As String
                            Dim gzFileName As String
                            ' Two imports run in sequence: first argument "1" with imgImport.ini,
                            ' then "1,imgImport2.ini" with imgImport2.ini. WaitForExit keeps the
                            ' second from starting before the first ends.
                            For frmCount = 1 To 2
                                gzProcStr = ""
                                gzFileName = ""
                                If frmCount = 1 Then
                                    gzProcStr = gzProcStr & "1"
                                    gzFileName = Path.GetDirectoryName(strGazou) & "\imgImport.ini"
                                Else
                                    gzProcStr = gzProcStr & "1,imgImport" & frmCount.ToString & ".ini"
                                    gzFileName = Path.GetDirectoryName(strGazou) & "\imgImport" & frmCount.ToString & ".ini"
                                End If

                                ' The group and category are written into that run's ini before
                                ' the process starts, so the import tool reads the values chosen
                                ' above. 311 writes group 2, while 312 and 313 write group 6, each
                                ' with category 1.
                                tgIni関係.SetIniData(gzFileName, "Section1", "GroupID", groupID.ToString)
                                tgIni関係.SetIniData(gzFileName, "Section1", "CategoryID", cateID.ToString)

                                gzProcess = Process.Start(strGazou, gzProcStr)
                                gzProcess.WaitForExit()
                            Next
                        End If
                    Else
                        ' Renaming is already done when this message appears, so the files keep
                        ' their new names without being imported.
                        MsgBox("imgImport.exeが見つかりません。", , "確認")
                    End If
                Else
                    ' This is reached only when KarteNoBranch reads as a negative number, such as
                    ' the "-1" that tgIshiIniWrite seeds.
                    MsgBox("診療入力画面が開かれていません。", , "確認")
                End If
            ElseIf cmdFlg >= 401 And cmdFlg <= 404 Then
                Dim pidBaseFile As String
                Dim sectionName As String
                pidBaseFile = tgBaseFolder & PatientIDiniName
                sectionName = "Patient.Info"
                ' The same KarteNoBranch rule as in the 205 branch applies. A missing or
                ' non-numeric value reads as 0 and passes, and only a negative value shows the
                ' message.
                patientID = Val(tgIni関係.GetIniData(pidBaseFile, sectionName, "KarteNoBranch"))
                If patientID >= 0 Then
                    Dim strKarute As String
                    strKarute = Format(Int(patientID / 10), "0")
                    Dim strGazou As String
                    strGazou = ""
                    Dim strFolder As String
                    strFolder = ""
                    Dim strScan As String
                    strScan = ""
                    Dim strHandExe As String
                    strHandExe = ""
                    Dim strExtension As String
                    strExtension = ""
                    Dim strOpen As String
                    strOpen = ""
                    Dim groupID As Integer
                    groupID = 0
                    Dim cateID As Integer
                    cateID = 0

                    ' 401 to 404 all use group 7, and the category is cmdFlg - 400: 401 gives 1
                    ' and 404 gives 4. This branch starts no drawing tool and opens no Explorer
                    ' window; it only renames files already in the folder and imports them.
                    If cmdFlg = 401 Then
                        strOpen = "pAPathFreeDrawing"
                        strHandExe = "pAExeFreeDrawing"
                        groupID = 7
                        cateID = 1
                    ElseIf cmdFlg = 402 Then
                        strOpen = "pAPathFreeDrawing"
                        strHandExe = "pAExeFreeDrawing"
                        groupID = 7
                        cateID = 2
                    ElseIf cmdFlg = 403 Then
                        strOpen = "pAPathFreeDrawing"
                        strHandExe = "pAExeFreeDrawing"
                        groupID = 7
                        cateID = 3
                    Else
                        strOpen = "pAPathFreeDrawing"
                        strHandExe = "pAExeFreeDrawing"
                        groupID = 7
                        cateID = 4
                    End If

                    ' This branch reads the same five settings from the same database, with the
                    ' same rules: the last row wins, and a failed read leaves the start value.
                    tgFuncs.MDBPATH = "C:\lorrevex\1-99リンクバーMSS\環境設定.mdb"
                    If Not tgFuncs.tgOpenDB() Then
                        MsgBox("環境設定を開くことが出来ません。", , "確認")
                        Exit Sub
                    End If

                    Dim strSQL As String
                    Dim dbID As OleDb.OleDbDataReader

                    'EvalueはExeのパスの読み込み
                    strSQL = "Select * From [_■環境設定]"
                    ' Here the import tool path comes from the setting and is kept, not replaced
                    ' by a fixed path as in 205 and 501 to 503.
                    strSQL = strSQL & " Where [EKey]='pAExeImageImport'"
                    tgFuncs.Cm.CommandText = strSQL
                    Try
                        dbID = tgFuncs.Cm.ExecuteReader()
                        While dbID.Read()
                            If Not IsDBNull(dbID("EValue")) Then
                                strGazou = dbID("EValue")
                            End If
                        End While
                        dbID.Close()
                    Catch ex As Exception
                        tgFuncs.tgLog(ex.Message)
                    End Try

                    'EValueは開かれるフォルダーのパスの読み込み
                    strSQL = "Select * From [_■環境設定]"
                    strSQL = strSQL & " Where [EKey]='" & strOpen & "'"
                    tgFuncs.Cm.CommandText = strSQL
                    Try
                        dbID = tgFuncs.Cm.ExecuteReader()
                        While dbID.Read()
                            If Not IsDBNull(dbID("EValue")) Then
                                strFolder = dbID("EValue")
                            End If
                        End While
                        dbID.Close()
                    Catch ex As Exception
                        tgFuncs.tgLog(ex.Message)
                    End Try

                    'EValueは開かれるExeのパスの読み込み
                    strSQL = "Select * From [_■環境設定]"
                    strSQL = strSQL & " Where [EKey]='" & strHandExe & "'"
                    tgFuncs.Cm.CommandText = strSQL
                    Try
                        dbID = tgFuncs.Cm.ExecuteReader()
                        While dbID.Read()
                            If Not IsDBNull(dbID("EValue")) Then
                                strScan = dbID("EValue")
                            End If
                        End While
                        dbID.Close()
                    Catch ex As Exception
                        tgFuncs.tgLog(ex.Message)
                    End Try

                    strSQL = "Select * From [_■環境設定]"
                    strSQL = strSQL & " Where [EKey]='pFootSwitch'"
                    tgFuncs.Cm.CommandText = strSQL
                    Try
                        dbID = tgFuncs.Cm.ExecuteReader()
                        While dbID.Read()
                            If Not IsDBNull(dbID("EValue")) Then
                                strHandExe = dbID("EValue")
                            End If
                        End While
                        dbID.Close()
                    Catch ex As Exception
                        tgFuncs.tgLog(ex.Message)
                    End Try

                    strSQL = "Select * From [_■環境設定]"
                    strSQL = strSQL & " Where [EKey]='pFileFDExtension'"
                    tgFuncs.Cm.CommandText = strSQL
                    Try
                        dbID = tgFuncs.Cm.ExecuteReader()
                        While dbID.Read()
                            If Not IsDBNull(dbID("EValue")) Then
                                strExtension = dbID("EValue")
                            End If
                        End While
                        dbID.Close()
                    Catch ex As Exception
                        tgFuncs.tgLog(ex.Message)
                    End Try
                    tgFuncs.tgCloseDB()

                    Dim extArray() As String
                    extArray = strExtension.Split(",")
                    Dim allFiles() As String
                    ' As in the 205 branch, an empty folder setting makes GetFiles throw into the
                    ' outer Catch before any file is renamed.
                    allFiles = Directory.GetFiles(strFolder, "*")
                    Dim fbFileName As String
                    Dim fbExtension As String
                    Dim fileCnt As Integer
                    fbFileName = ""
                    fileCnt = 0
                    For Each fbTPath As String In allFiles
                        For Each fbEx As String In extArray
                            fbFileName = fbTPath.ToLower
                            fbExtension = fbEx.ToLower
                            ' Renaming follows the same rules as the 205 branch: a
                            ' case-insensitive match anywhere in the path, one counter for the
                            ' whole folder, and the strKarute prefix.
                            If fbFileName.IndexOf(fbExtension) >= 0 Then
                                fileCnt = fileCnt + 1
                                Dim FBNames As String
                                FBNames = Path.GetDirectoryName(fbTPath) & "\" & strKarute & "_" & Format(Now(), "yyyyMMddHHmmss") & "_" & Format(fileCnt, "0000") & "_fd" & fbExtension
                                File.Move(fbTPath, FBNames)
                            End If
                        Next
                    Next

                    ' Renaming has already happened when this test runs, so a missing import tool
                    ' leaves files that are renamed but not imported.
                    If File.Exists(strGazou) Then
                        If cmdFlg = 205 Then
                        ElseIf cmdFlg = 313 Then
                        Else
                            Dim gzProcess As Process
                            Dim frmCount As Integer
                            Dim gzProcStr As String
                            Dim gzFileName As String
                            ' Only the second and third settings run here: "1,imgImport2.ini" and
                            ' "1,imgImport3.ini". Each ini gets group 7 and this command's
                            ' category before its run.
                            For frmCount = 2 To 3
                                gzProcStr = ""
                                gzFileName = ""
                                If frmCount = 1 Then
                                    gzProcStr = gzProcStr & "1"
                                    gzFileName = Path.GetDirectoryName(strGazou) & "\imgImport.ini"
                                Else
                                    gzProcStr = gzProcStr & "1,imgImport" & frmCount.ToString & ".ini"
                                    gzFileName = Path.GetDirectoryName(strGazou) & "\imgImport" & frmCount.ToString & ".ini"
                                End If

                                ' Both ini files get group 7 and category cmdFlg minus 400 before
                                ' their run. For example, 403 writes category 3.
                                tgIni関係.SetIniData(gzFileName, "Section1", "GroupID", groupID.ToString)
                                tgIni関係.SetIniData(gzFileName, "Section1", "CategoryID", cateID.ToString)

                                gzProcess = Process.Start(strGazou, gzProcStr)
                                ' Each run is waited on, so imgImport3.ini is not used until the
                                ' imgImport2.ini run has ended.
                                gzProcess.WaitForExit()
                            Next
                        End If
                    Else
                        MsgBox("imgImport.exeが見つかりません。", , "確認")
                    End If
                Else
                    MsgBox("診療入力画面が開かれていません。", , "確認")
                End If

            ElseIf cmdFlg >= 501 And cmdFlg <= 503 Then
                Dim pidBaseFile As String
                Dim sectionName As String
                pidBaseFile = tgBaseFolder & PatientIDiniName
                sectionName = "Patient.Info"
                patientID = Val(tgIni関係.GetIniData(pidBaseFile, sectionName, "KarteNoBranch"))
                If patientID >= 0 Then
                    Dim strKarute As String
                    strKarute = Format(Int(patientID / 10), "0")
                    Dim strGazou As String
                    strGazou = ""
                    Dim strFolder As String
                    strFolder = ""
                    Dim strScan As String
                    strScan = ""
                    Dim strHandExe As String
                    strHandExe = ""
                    Dim strExtension As String
                    strExtension = ""
                    Dim strOpen As String
                    strOpen = ""
                    Dim groupID As Integer
                    groupID = 0
                    Dim cateID As Integer
                    cateID = 0
                    ' 501 to 503 all use group 4, with category 1, 2 or 3 for 501, 502 or 503.
                    If cmdFlg = 502 Then
                        strOpen = "pAPathFreeDrawing"
                        strHandExe = "pAExeFreeDrawing"
                        groupID = 4
                        cateID = 2
                    ElseIf cmdFlg = 503 Then
                        strOpen = "pAPathFreeDrawing"
                        strHandExe = "pAExeFreeDrawing"
                        groupID = 4
                        cateID = 3
                    Else
                        strOpen = "pAPathFreeDrawing"
                        strHandExe = "pAExeFreeDrawing"
                        groupID = 4
                        cateID = 1
                    End If

                    ' The settings lookups here match the other image branches, but the import
                    ' path that is read first is discarded just below.
                    tgFuncs.MDBPATH = "C:\lorrevex\1-99リンクバーMSS\環境設定.mdb"
                    If Not tgFuncs.tgOpenDB() Then
                        MsgBox("環境設定を開くことが出来ません。", , "確認")
                        Exit Sub
                    End If

                    Dim strSQL As String
                    Dim dbID As OleDb.OleDbDataReader

                    'EvalueはExeのパスの読み込み
                    strSQL = "Select * From [_■環境設定]"
                    strSQL = strSQL & " Where [EKey]='pAExeImageImport'"
                    tgFuncs.Cm.CommandText = strSQL
                    Try
                        dbID = tgFuncs.Cm.ExecuteReader()
                        While dbID.Read()
                            If Not IsDBNull(dbID("EValue")) Then
                                strGazou = dbID("EValue")
                            End If
                        End While
                        dbID.Close()
                    Catch ex As Exception
                        tgFuncs.tgLog(ex.Message)
                    End Try

                    ' This replaces the pAExeImageImport value just read, so 501 to 503 always
                    ' import with the fixed imgView path.
                    strGazou = "C:\lorrevex\imgView\imgImport.exe"

                    'EValueは開かれるフォルダーのパスの読み込み
                    strSQL = "Select * From [_■環境設定]"
                    strSQL = strSQL & " Where [EKey]='" & strOpen & "'"
                    tgFuncs.Cm.CommandText = strSQL
                    Try
                        dbID = tgFuncs.Cm.ExecuteReader()
                        While dbID.Read()
                            If Not IsDBNull(dbID("EValue")) Then
                                strFolder = dbID("EValue")
                            End If
                        End While
                        dbID.Close()
                    Catch ex As Exception
                        tgFuncs.tgLog(ex.Message)
                    End Try

                    'EValueは開かれるExeのパスの読み込み
                    strSQL = "Select * From [_■環境設定]"
                    ' Unlike 401 to 404, this branch starts the drawing tool read here before
                    ' renaming, and it waits for that tool.
                    strSQL = strSQL & " Where [EKey]='" & strHandExe & "'"
                    tgFuncs.Cm.CommandText = strSQL
                    Try
                        dbID = tgFuncs.Cm.ExecuteReader()
                        While dbID.Read()
                            If Not IsDBNull(dbID("EValue")) Then
                                strScan = dbID("EValue")
                            End If
                        End While
                        dbID.Close()
                    Catch ex As Exception
                        tgFuncs.tgLog(ex.Message)
                    End Try

                    strSQL = "Select * From [_■環境設定]"
                    ' The foot switch setting is honoured here as in 205 and 311 to 313. When it
                    ' reads "true", the folder opens in Explorer.
                    strSQL = strSQL & " Where [EKey]='pFootSwitch'"
                    tgFuncs.Cm.CommandText = strSQL
                    Try
                        dbID = tgFuncs.Cm.ExecuteReader()
                        While dbID.Read()
                            If Not IsDBNull(dbID("EValue")) Then
                                strHandExe = dbID("EValue")
                            End If
                        End While
                        dbID.Close()
                    Catch ex As Exception
                        tgFuncs.tgLog(ex.Message)
                    End Try

                    strSQL = "Select * From [_■環境設定]"
                    strSQL = strSQL & " Where [EKey]='pFileFDExtension'"
                    tgFuncs.Cm.CommandText = strSQL
                    Try
                        dbID = tgFuncs.Cm.ExecuteReader()
                        While dbID.Read()
                            If Not IsDBNull(dbID("EValue")) Then
                                strExtension = dbID("EValue")
                            End If
                        End While
                        dbID.Close()
                    Catch ex As Exception
                        tgFuncs.tgLog(ex.Message)
                    End Try
                    tgFuncs.tgCloseDB()

                    If strHandExe.ToLower = "true" Then
                        Shell("explorer """ & strFolder & """", AppWinStyle.MinimizedFocus)
                    End If

                    ' Inside 501 to 503 only Case Else can match, so the configured drawing tool
                    ' always runs and is waited on when it exists.
                    Select Case cmdFlg
                        Case 205
                        Case 313
                        Case Else
                            If File.Exists(strScan) Then
                                Dim ScanProcess As Process
                                ScanProcess = Process.Start(strScan)
                                ScanProcess.WaitForExit()
                            End If
                    End Select

                    Dim extArray() As String
                    extArray = strExtension.Split(",")
                    Dim allFiles() As String
                    ' Files saved by the drawing tool are in the folder by now, so this scan
                    ' includes them and renames them.
                    allFiles = Directory.GetFiles(strFolder, "*")
                    Dim fbFileName As String
                    Dim fbExtension As String
                    Dim fileCnt As Integer
                    fbFileName = ""
                    fileCnt = 0
                    For Each fbTPath As String In allFiles
                        For Each fbEx As String In extArray
                            fbFileName = fbTPath.ToLower
                            fbExtension = fbEx.ToLower
                            If fbFileName.IndexOf(fbExtension) >= 0 Then
                                fileCnt = fileCnt + 1
                                Dim FBNames As String
                                FBNames = Path.GetDirectoryName(fbTPath) & "\" & strKarute & "_" & Format(Now(), "yyyyMMddHHmmss") & "_" & Format(fileCnt, "0000") & "_fd" & fbExtension
                                File.Move(fbTPath, FBNames)
                            End If
                        Next
                    Next

                    If File.Exists(strGazou) Then
                        If cmdFlg = 205 Then
                        ElseIf cmdFlg = 313 Then
                        Else
                            Dim gzProcess As Process
                            Dim frmCount As Integer
                            Dim gzProcStr As String
                            Dim gzFileName As String
                            ' Two runs follow, as in 311 and 312. The first uses argument "1" with
                            ' imgImport.ini and the second "1,imgImport2.ini" with imgImport2.ini,
                            ' both next to the fixed imgView executable.
                            For frmCount = 1 To 2
                                gzProcStr = ""
                                gzFileName = ""
                                If frmCount = 1 Then
                                    gzProcStr = gzProcStr & "1"
                                    gzFileName = Path.GetDirectoryName(strGazou) & "\imgImport.ini"
                                Else
                                    gzProcStr = gzProcStr & "1,imgImport" & frmCount.ToString & ".ini"
                                    gzFileName = Path.GetDirectoryName(strGazou) & "\imgImport" & frmCount.ToString & ".ini"
                                End If

                                ' Each ini gets group 4 and this command's category before its
                                ' run. For example, 502 writes category 2.
                                tgIni関係.SetIniData(gzFileName, "Section1", "GroupID", groupID.ToString)
                                tgIni関係.SetIniData(gzFileName, "Section1", "CategoryID", cateID.ToString)

                                gzProcess = Process.Start(strGazou, gzProcStr)
                                ' Waiting here keeps the second run from starting before the first
                                ' has finished.
                                gzProcess.WaitForExit()
                            Next
                        End If
                    Else
                        ' Because strGazou is the fixed path, this message means that fixed
                        ' executable is missing. The renames have already been done.
                        MsgBox("imgImport.exeが見つかりません。", , "確認")
                    End If
                Else
                    MsgBox("診療入力画面が開かれていません。", , "確認")
                End If

            ElseIf cmdFlg = 1001 Then
                ' 1001 and 1002 requery the form when it is already open; otherwise they open it
                ' in normal view.
                frmFlg = False
                Dim strFrm As String
                ' The form name includes the ■ prefix and has to match the Access form name
                ' exactly for the scan below to find it.
                strFrm = "_■業務日誌"
                For Each eachForms In openApp.Forms
                    If eachForms.Name = strFrm Then
                        frmFlg = True
                        Exit For
                    End If
                Next

                If frmFlg = True Then
                    frm = openApp.Forms(strFrm)
                    frm.Requery()
                Else
                    ' When the scan found the form closed, OpenForm with acViewNormal opens it for
                    ' normal use.
                    doCmd.OpenForm(strFrm, acViewNormal)
                End If

            ElseIf cmdFlg = 1002 Then
                Dim strFrm As String
                ' 1002 follows the same requery-or-open rule as 1001, with its own form name.
                strFrm = "_■カウンセリング情報"
                frmFlg = False
                For Each eachForms In openApp.Forms
                    If eachForms.Name = strFrm Then
                        frmFlg = True
                        Exit For
                    End If
                Next

                If frmFlg = True Then
                    frm = openApp.Forms(strFrm)
                    frm.Requery()
                Else
                    doCmd.OpenForm(strFrm, acViewNormal)
                End If

            ElseIf cmdFlg = 2001 Then
                Dim ryousyuDate As String

                Dim PxCode As Long
                Dim ryousyuName As String

                ryousyuDate = ""

                With openApp.Forms(frmName)

                    If IsDBNull(.Controls("カルテ番号").Value) Then
                        ' 2001 needs only the chart number, and a null one ends the command with
                        ' nothing written.
                        PxCode = -99999999
                    Else
                        PxCode = Val(.Controls("カルテ番号").Value)
                    End If

                    If IsDBNull(.Controls("氏名").Value) Then
                    Else
                        ryousyuName = .Controls("氏名").Value
                    End If
                    If PxCode <> -99999999 Then
                        Dim bcPxCode As String
                        Dim strText As String
                        ' The four-digit pad gives 123 → "0012" and 12345 → "1234"; longer numbers
                        ' are not cut.
                        bcPxCode = Format(Int(PxCode / 10), "0000")
                        Dim expSPC10 As String
                        ' 2001 looks for SPC10 under both Program Files folders and uses its own
                        ' template and CSV folder.
                        expSPC10 = "C:\Program Files (x86)\KING JIM\TEPRA SPC10\SPC10.exe"
                        If File.Exists(expSPC10) = False Then
                            ' Unlike 301, the fallback here is the same label program under
                            ' Program Files, not a different version of it.
                            expSPC10 = "C:\Program Files\KING JIM\TEPRA SPC10\SPC10.exe"
                            If File.Exists(expSPC10) = False Then
                                expSPC10 = ""
                            End If
                        End If

                        ' Without the label program, the message appears and no CSV is written.
                        If expSPC10 = "" Then
                            MsgBox("テプラ印刷用ソフトウェアをインストールして下さい。", , "確認")
                            Exit Sub
                        End If

                        ' 2001 writes its own CSV and uses its own template, so 301 and 2001
                        ' labels never share a file.
                        strText = "c:\lorrevex\2-20バーコード受付\msb.csv"
                        Dim enc As Encoding = Encoding.GetEncoding("shift_jis")
                        File.WriteAllText(strText, bcPxCode, enc)
                        Dim bcStr As String
                        bcStr = expSPC10 & " /p " & """" & "c:\lorrevex\2-20バーコード受付\lorrevexBarcode.tpc,c:\lorrevex\2-20バーコード受付\msb.csv,1" & """"
                        ' Shell does not wait, and the label tool reads the CSV written just
                        ' above.
                        Shell(bcStr, AppWinStyle.MinimizedFocus)
                    End If
                End With

            End If

        Catch ex As Exception
            ' Any error from the late-bound Access calls, GetFiles, File.Move, Process.Start or
            ' file writing ends up here. Its message is shown in a message box and the command
            ' ends.
            MsgBox(ex.Message)
        Finally
            ' Every exit of the command, early or by an exception, releases the application.
            If openApp IsNot Nothing Then Marshal.ReleaseComObject(openApp)
        End Try

    End Sub
End Class
