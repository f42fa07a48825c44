' Keeps a patient-ID ini file in step with the form's current patient, doctor list and screen
' layout. tgIniWrite reads the Patient.Info keys, counts those that differ from a PcodeInfo, and
' only when at least one differs rewrites Status, Update and the changed keys; when a debug.mdb
' sits in the base folder it also logs an inistate row. tgIshiUpdate loads the doctor list from
' the server database into iInfo once, guarded by flgShokaiRead, then calls tgIshiIniWrite, which
' writes the Doctor section once, guarded by flgShokaiWrite. dbSearch picks a reduced key set in
' two of these methods, and MDBPATH is repointed before each tgOpenDB call.
Imports System.Drawing

Imports System.Data.OleDb
Imports System.IO

Imports tgFuncs
Imports tgIni関係

Partial Public Class albeVo
    Inherits System.Windows.Forms.Form

    Private Sub tgIniWrite(pi As PcodeInfo)
        Dim i As Integer
        Dim cnt As Integer
        ' One slot per tracked key, indexed 0 (Update) to 23 (Doctor Select). In the compare pass
        ' 0 marks a differing key and -999999 an unchanged one. The write pass then replaces
        ' differing slots with the SetIniData return value. Slots a branch never assigns keep
        ' their default 0.
        Dim rec(23) As Integer
        Dim inifile As String
        Dim inisection As String
        Dim sjKarteNo As String
        Dim sjKarteNoBranch As String
        Dim sjUpdate As String
        Dim sjStatus As String
        Dim sjBranch As String
        Dim sjName As String
        Dim sjKana As String
        Dim sjSex As String
        Dim sjBirth As String
        Dim sjAge As String
        Dim sjJDate As String
        Dim sjJCode As String
        Dim sjAge2 As String
        Dim sjPostal As String
        Dim sjAddress As String
        Dim sjAddress1 As String
        Dim sjAddress2 As String
        Dim sjTel As String
        Dim sjJob As String
        Dim sjInsCode As String
        Dim sjHoken As String
        Dim sjHoukatu As String
        Dim sjTantou As String
        Dim sjIDoctor As String

        ' Every read and write below targets this one file. The doctor selection is the only value
        ' kept outside the Patient.Info section.
        inifile = tgBaseFolder & PatientIDiniName
        inisection = "Patient.Info"

        ' Every value starts empty, so keys that the dbSearch = 1 branch never reads are still
        ' defined strings when the later code uses them.
        sjUpdate = ""
        sjStatus = ""
        sjBranch = ""
        sjKarteNo = ""
        sjKarteNoBranch = ""
        sjName = ""
        sjKana = ""
        sjSex = ""
        sjBirth = ""
        sjAge = ""
        sjJDate = ""
        sjJCode = ""
        sjPostal = ""
        sjAddress = ""
        sjAddress1 = ""
        sjAddress2 = ""
        sjTel = ""
        sjJob = ""
        sjAge2 = ""
        sjInsCode = ""
        sjHoken = ""
        sjHoukatu = ""
        sjTantou = ""
        sjIDoctor = ""

        ' In dbSearch = 1 mode only five keys are read, and the full code comes from KarteNoSet
        ' rather than KarteNoBranch. The name, address and doctor keys are left alone in this
        ' mode.
        If Me.dbSearch = 1 Then
            sjUpdate = GetIniData(inifile, inisection, "Update")
            sjStatus = GetIniData(inifile, inisection, "Status")
            sjKarteNoBranch = GetIniData(inifile, inisection, "KarteNoSet")
            sjJDate = GetIniData(inifile, inisection, "JDate")
            sjJCode = GetIniData(inifile, inisection, "JCode")
        Else
            sjUpdate = GetIniData(inifile, inisection, "Update")
            sjStatus = GetIniData(inifile, inisection, "Status")
            sjKarteNo = GetIniData(inifile, inisection, "KarteNo")
            sjKarteNoBranch = GetIniData(inifile, inisection, "KarteNoBranch")
            sjBranch = GetIniData(inifile, inisection, "Branch")
            sjName = GetIniData(inifile, inisection, "Name")
            sjKana = GetIniData(inifile, inisection, "Kana")
            sjSex = GetIniData(inifile, inisection, "Sex")
            sjBirth = GetIniData(inifile, inisection, "Birth")
            sjAge = GetIniData(inifile, inisection, "Age")
            sjJDate = GetIniData(inifile, inisection, "JDate")
            sjJCode = GetIniData(inifile, inisection, "JCode")
            sjPostal = GetIniData(inifile, inisection, "Postal")
            sjAddress = GetIniData(inifile, inisection, "Address")
            sjAddress1 = GetIniData(inifile, inisection, "Address1")
            sjAddress2 = GetIniData(inifile, inisection, "Address2")
            sjTel = GetIniData(inifile, inisection, "Tel")
            sjJob = GetIniData(inifile, inisection, "Job")
            sjAge2 = GetIniData(inifile, inisection, "Age2")
            sjInsCode = GetIniData(inifile, inisection, "InsCode")
            sjHoken = GetIniData(inifile, inisection, "Hoken")
            sjHoukatu = GetIniData(inifile, inisection, "Houkatu")
            sjTantou = GetIniData(inifile, inisection, "Tantou")
            ' Read from the Doctor section, key Select, and compared later with iInfo.isel rather
            ' than with a PcodeInfo field.
            sjIDoctor = GetIniData(inifile, "Doctor", "Select")
        End If

        ' Counts keys whose stored text differs from the new value. When it stays 0, the write
        ' pass and the debug log are both skipped.
        cnt = 0

        If Me.dbSearch = 1 Then
            ' A missing Update stamp is written at once, even if no other key differs and cnt
            ' stays 0.
            If (sjUpdate.Length < 1) Then rec(0) = SetIniData(inifile, inisection, "Update", Format(DateAndTime.Now, "yyyy/MM/dd HH:mm:ss"))

            If (sjStatus <> pi.stat.ToString()) Then
                rec(1) = 0
                cnt += 1
            Else
                rec(1) = -999999
            End If

            ' pcode is written whole, so pcode 12345 compares against "12345".
            If (sjKarteNoBranch <> Format(pi.pcode, "0")) Then
                rec(3) = 0
                cnt += 1
            Else
                rec(3) = -999999
            End If
            If (sjJDate <> pi.jdate) Then
                rec(10) = 0
                cnt += 1
            Else
                rec(10) = -999999
            End If
            If (sjJCode <> pi.jcode.ToString()) Then
                rec(11) = 0
                cnt += 1
            Else
                rec(11) = -999999
            End If

        Else
            ' pi→カルテ番号.iniへ
            If (sjUpdate.Length < 1) Then rec(0) = SetIniData(inifile, inisection, "Update", Format(DateAndTime.Now, "yyyy/MM/dd HH:mm:ss"))
            If (sjStatus <> pi.stat.ToString()) Then
                rec(1) = 0
                cnt += 1
            Else
                rec(1) = -999999
            End If

            ' The card number is pcode without its last digit. For example, 12345 / 10 = 1234.5,
            ' Int gives 1234, and that is compared as "1234".
            If (sjKarteNo <> Format(Int(pi.pcode / 10), "0")) Then
                rec(2) = 0
                cnt += 1
            Else
                rec(2) = -999999
            End If

            If (sjKarteNoBranch <> Format(pi.pcode, "0")) Then
                rec(3) = 0
                cnt += 1
            Else
                rec(3) = -999999
            End If
            ' The branch is the last digit of pcode: 12345 Mod 10 = 5, compared as "5".
            If (sjBranch <> Format(Int(pi.pcode Mod 10), "0")) Then
                rec(4) = 0
                cnt += 1
            Else
                rec(4) = -999999
            End If
            If (sjName <> pi.pname) Then
                rec(5) = 0
                cnt += 1
            Else
                rec(5) = -999999
            End If
            If (sjKana <> pi.pfuri) Then
                rec(6) = 0
                cnt += 1
            Else
                rec(6) = -999999
            End If
            If (sjSex <> pi.psex) Then
                rec(7) = 0
                cnt += 1
            Else
                rec(7) = -999999
            End If
            If (sjBirth <> pi.pbirth) Then
                rec(8) = 0
                cnt += 1
            Else
                rec(8) = -999999
            End If
            If (sjAge <> pi.page) Then
                rec(9) = 0
                cnt += 1
            Else
                rec(9) = -999999
            End If
            If (sjJDate <> pi.jdate) Then
                rec(10) = 0
                cnt += 1
            Else
                rec(10) = -999999
            End If

            If (sjJCode <> pi.jcode.ToString()) Then
                rec(11) = 0
                cnt += 1
            Else
                rec(11) = -999999
            End If
            If (sjPostal <> pi.pzip) Then
                rec(12) = 0
                cnt += 1
            Else
                rec(12) = -999999
            End If
            ' Address holds the two address parts joined with no separator. For example, "A" and
            ' "B" give "AB".
            If (sjAddress <> pi.pjusho1 & pi.pjusho2) Then
                rec(13) = 0
                cnt += 1
            Else
                rec(13) = -999999
            End If
            If (sjAddress1 <> pi.pjusho1) Then
                rec(14) = 0
                cnt += 1
            Else
                rec(14) = -999999
            End If
            If (sjAddress2 <> pi.pjusho2) Then
                rec(15) = 0
                cnt += 1
            Else
                rec(15) = -999999
            End If
            If (sjTel <> pi.ptel) Then
                rec(16) = 0
                cnt += 1
            Else
                rec(16) = -999999
            End If
            If (sjJob <> pi.pjob) Then
                rec(17) = 0
                cnt += 1
            Else
                rec(17) = -999999
            End If
            If (sjAge2 <> pi.page2) Then
                rec(18) = 0
                cnt += 1
            Else
                rec(18) = -999999
            End If

            If (sjInsCode <> pi.pInsCode) Then
                rec(19) = 0
                cnt += 1
            Else
                rec(19) = -999999
            End If

            If (sjHoken <> pi.pHoken) Then
                rec(20) = 0
                cnt += 1
            Else
                rec(20) = -999999
            End If

            If (sjHoukatu <> pi.pHoukatu) Then
                rec(21) = 0
                cnt += 1
            Else
                rec(21) = -999999
            End If

            If (sjTantou <> pi.pTantou) Then
                rec(22) = 0
                cnt += 1
            Else
                rec(22) = -999999
            End If

            ' Only this check uses form state instead of pi, so a change of selected doctor alone
            ' is enough to trigger a rewrite.
            If (sjIDoctor <> Me.iInfo.isel.ToString()) Then
                rec(23) = 0
                cnt += 1
            Else
                rec(23) = -999999
            End If
        End If

        If (cnt > 0) Then

            If Me.dbSearch = 1 Then
                ' Status is set to "0" before any other key is rewritten and set to the real
                ' status only at the end. Status therefore holds "0" while the rewrite is in
                ' progress. rec(1) ends with the result of the final Status write.
                rec(1) = SetIniData(inifile, inisection, "Status", "0")
                ' Whenever anything changed, Update is restamped with the current time, even if it
                ' was already set.
                rec(0) = SetIniData(inifile, inisection, "Update", Format(DateAndTime.Now, "yyyy/MM/dd HH:mm:ss"))

                ' These conditions repeat the compare pass on values that have not changed since,
                ' so exactly the keys counted in cnt are written.
                If (sjKarteNoBranch <> Format(pi.pcode, "0")) Then
                    rec(3) = SetIniData(inifile, inisection, "KarteNoSet", Format(pi.pcode, "0"))
                End If

                If (sjJDate <> pi.jdate) Then
                    rec(10) = SetIniData(inifile, inisection, "JDate", pi.jdate)
                End If
                If (sjJCode <> pi.jcode.ToString()) Then
                    rec(11) = SetIniData(inifile, inisection, "JCode", pi.jcode.ToString())
                End If

                rec(1) = SetIniData(inifile, inisection, "Status", pi.stat.ToString())

            Else
                ' Same ordering as the dbSearch = 1 branch: Status "0" first, then Update, then
                ' the changed keys, then the real Status last.
                rec(1) = SetIniData(inifile, inisection, "Status", "0")
                rec(0) = SetIniData(inifile, inisection, "Update", Format(DateAndTime.Now, "yyyy/MM/dd HH:mm:ss"))

                If (sjKarteNo <> Format(Int(pi.pcode / 10), "0")) Then
                    rec(2) = SetIniData(inifile, inisection, "KarteNo", Format(Int(pi.pcode / 10), "0"))

                End If

                If (sjKarteNoBranch <> Format(pi.pcode, "0")) Then
                    rec(3) = SetIniData(inifile, inisection, "KarteNoBranch", Format(pi.pcode, "0"))
                End If
                If (sjBranch <> Format(Int(pi.pcode Mod 10), "0")) Then
                    rec(4) = SetIniData(inifile, inisection, "Branch", Format(Int(pi.pcode Mod 10), "0"))
                End If
                If (sjName <> pi.pname) Then
                    rec(5) = SetIniData(inifile, inisection, "Name", pi.pname)
                End If
                If (sjKana <> pi.pfuri) Then
                    rec(6) = SetIniData(inifile, inisection, "Kana", pi.pfuri)
                End If
                If (sjSex <> pi.psex) Then
                    rec(7) = SetIniData(inifile, inisection, "Sex", pi.psex)
                End If
                If (sjBirth <> pi.pbirth) Then
                    rec(8) = SetIniData(inifile, inisection, "Birth", pi.pbirth)
                End If
                If (sjAge <> pi.page) Then
                    rec(9) = SetIniData(inifile, inisection, "Age", pi.page)
                End If
                If (sjJDate <> pi.jdate) Then
                    rec(10) = SetIniData(inifile, inisection, "JDate", pi.jdate)
                End If
                If (sjJCode <> pi.jcode.ToString()) Then
                    rec(11) = SetIniData(inifile, inisection, "JCode", pi.jcode.ToString())
                End If
                If (sjPostal <> pi.pzip) Then
                    rec(12) = SetIniData(inifile, inisection, "Postal", pi.pzip)
                End If
                If (sjAddress <> pi.pjusho1 & pi.pjusho2) Then
                    rec(13) = SetIniData(inifile, inisection, "Address", pi.pjusho1 & pi.pjusho2)
                End If
                If (sjAddress1 <> pi.pjusho1) Then
                    rec(14) = SetIniData(inifile, inisection, "Address1", pi.pjusho1)
                End If
                If (sjAddress2 <> pi.pjusho2) Then
                    rec(15) = SetIniData(inifile, inisection, "Address2", pi.pjusho2)
                End If
                If (sjTel <> pi.ptel) Then
                    rec(16) = SetIniData(inifile, inisection, "Tel", pi.ptel)
                End If
                If (sjJob <> pi.pjob) Then
                    rec(17) = SetIniData(inifile, inisection, "Job", pi.pjob)
                End If
                If (sjAge2 <> pi.page2) Then
                    rec(18) = SetIniData(inifile, inisection, "Age2", pi.page2)
                End If

                If (sjInsCode <> pi.pInsCode) Then
                    rec(19) = SetIniData(inifile, inisection, "InsCode", pi.pInsCode)
                End If

                If (sjHoken <> pi.pHoken) Then
                    rec(20) = SetIniData(inifile, inisection, "Hoken", pi.pHoken)
                End If

                If (sjHoukatu <> pi.pHoukatu) Then
                    rec(21) = SetIniData(inifile, inisection, "Houkatu", pi.pHoukatu)
                End If

                If (sjTantou <> pi.pTantou) Then
                    rec(22) = SetIniData(inifile, inisection, "Tantou", pi.pTantou)
                End If

                If (sjIDoctor <> Me.iInfo.isel.ToString()) Then
                    ' Written to the Doctor section, not Patient.Info.
                    rec(23) = SetIniData(inifile, "Doctor", "Select", Me.iInfo.isel.ToString())
                End If

                inisection = "Patient.Info"
                rec(1) = SetIniData(inifile, inisection, "Status", pi.stat.ToString())
            End If

            Dim sqlstr As String = ""
            Dim testfile As String

            ' Logging is switched on simply by the presence of this file in the base folder.
            ' Nothing is logged when it is absent.
            testfile = tgBaseFolder & "debug.mdb"

            If (System.IO.File.Exists(testfile)) Then
                ' MDBPATH is shared with the other database methods. It is left pointing at
                ' debug.mdb after this method returns.
                MDBPATH = testfile
                If tgOpenDB() Then
                    ' The column list has 18 dt columns, 18 st columns and cnt, 37 in all. Each
                    ' "?" appended below must line up with one of them, and the parameters must be
                    ' added in the same order. OleDb binds "?" placeholders by position, and the
                    ' parameter names are ignored.
                    sqlstr = "Insert Into inistate ("
                    sqlstr = sqlstr & "dtUpdate,dtStatus,dtKarteNo,dtKarteNoBranch,dtBranch,dtName,dtKana,dtSex,dtBirth,dtAge,dtJDate,dtJCode,dtPostal,dtAddress,dtAddress1,dtAddress2,dtTel,dtJob"
                    sqlstr = sqlstr & ",stUpdate,stStatus,stKarteNo,stKarteNoBranch,stBranch,stName,stKana,stSex,stBirth,stAge,stJDate,stJCode,stPostal,stAddress,stAddress1,stAddress2,stTel,stJob"
                    sqlstr = sqlstr & ",cnt)"
                    sqlstr = sqlstr & " Values ("
                    Cm.Parameters.Clear()
                    sqlstr = sqlstr & "?"
                    Cm.Parameters.AddWithValue("?", Format(DateAndTime.Now, "yyyy/MM/dd HH:mm:ss"))
                    sqlstr = sqlstr & ",?"
                    Cm.Parameters.AddWithValue("?", pi.stat.ToString())
                    sqlstr = sqlstr & ",?"
                    Cm.Parameters.AddWithValue("?", Format(Int(pi.pcode / 10), "0"))
                    sqlstr = sqlstr & ",?"
                    Cm.Parameters.AddWithValue("?", Format(pi.pcode, "0"))
                    sqlstr = sqlstr & ",?"
                    Cm.Parameters.AddWithValue("?", Format(Int(pi.pcode Mod 10), "0"))

                    sqlstr = sqlstr & ",?"
                    ' If(x, "") turns a Nothing field into an empty string before it is bound.
                    Cm.Parameters.AddWithValue("?", If(pi.pname, ""))
                    sqlstr = sqlstr & ",?"
                    Cm.Parameters.AddWithValue("?", If(pi.pfuri, ""))
                    sqlstr = sqlstr & ",?"
                    Cm.Parameters.AddWithValue("?", If(pi.psex, ""))
                    sqlstr = sqlstr & ",?"
                    Cm.Parameters.AddWithValue("?", If(pi.pbirth, ""))
                    sqlstr = sqlstr & ",?"
                    Cm.Parameters.AddWithValue("?", If(pi.page, ""))
                    sqlstr = sqlstr & ",?"
                    Cm.Parameters.AddWithValue("?", If(pi.jdate, ""))
                    sqlstr = sqlstr & ",?"
                    Cm.Parameters.AddWithValue("?", pi.jcode.ToString())
                    sqlstr = sqlstr & ",?"
                    Cm.Parameters.AddWithValue("?", If(pi.pzip, ""))
                    sqlstr = sqlstr & ",?"
                    ' The & operator already treats Nothing as an empty string, so the joined
                    ' address needs no If(...).
                    Cm.Parameters.AddWithValue("?", pi.pjusho1 & pi.pjusho2)
                    sqlstr = sqlstr & ",?"
                    Cm.Parameters.AddWithValue("?", If(pi.pjusho1, ""))
                    sqlstr = sqlstr & ",?"
                    Cm.Parameters.AddWithValue("?", If(pi.pjusho2, ""))
                    sqlstr = sqlstr & ",?"
                    Cm.Parameters.AddWithValue("?", If(pi.ptel, ""))
                    sqlstr = sqlstr & ",?"
                    Cm.Parameters.AddWithValue("?", If(pi.pjob, ""))

                    ' Only rec(0) to rec(17) are logged, matching the 18 st columns, so slots 18
                    ' to 23 never reach the table. Unchanged keys are logged as "" and others as
                    ' the number in the slot. Slots that the dbSearch = 1 branch never assigns are
                    ' logged as "0".
                    For i = 0 To 17
                        sqlstr = sqlstr & ",?"
                        If (rec(i) = -999999) Then
                            Cm.Parameters.AddWithValue("?", "")
                        Else
                            Cm.Parameters.AddWithValue("?", rec(i).ToString())
                        End If
                    Next
                    sqlstr = sqlstr & ",?"
                    ' cnt is the number of keys found different in the compare pass.
                    Cm.Parameters.AddWithValue("?", cnt)
                    sqlstr = sqlstr & ")"

                    Cm.CommandText = sqlstr

                    Try
                        ' Parameters are cleared on both paths so the shared command starts empty
                        ' next time. On failure the message and the SQL text are logged.
                        Cm.ExecuteNonQuery()
                        Cm.Parameters.Clear()
                    Catch ex As Exception
                        Cm.Parameters.Clear()
                        tgLog("Insert:" & ex.Message & vbCrLf & sqlstr)
                        tgCloseDB()
                    End Try

                    tgCloseDB()

                End If
            End If
        End If

        ' The code and name text boxes are refreshed on every call, whether or not the ini
        ' changed.
        Me.txtCode.Text = pi.pcode.ToString()
        Me.txtName.Text = pi.pname

    End Sub

    Private Sub tgIshiUpdate()
        Dim mdbfile As String = ""
        Dim sqlstr As String
        Dim pi As New PcodeInfo()

        ' ClientDB is read into MDBPATH, but MDBPATH is replaced by the ServerDB path below before
        ' any open.
        If (File.Exists(tgBaseFolder & albeVo.LinkbarMSSini)) Then
            MDBPATH = GetIniData(tgBaseFolder & albeVo.LinkbarMSSini, "System", "ClientDB")
            mdbfile = GetIniData(tgBaseFolder & albeVo.LinkbarMSSini, "System", "ServerDB")
        End If

        ' If the settings file is absent or ServerDB names no existing file, the method returns
        ' without touching the doctor list or the ini.
        If Not (File.Exists(mdbfile)) Then Exit Sub

        Try

            sqlstr = ""

            MDBPATH = mdbfile

            If Not tgOpenDB() Then
                Exit Sub
            End If

            ' The doctor list is read from the database once. After a successful read,
            ' flgShokaiRead skips the query on later calls.
            If (Me.flgShokaiRead = False) Then

                sqlstr = "Select * From [医師リスト]"
                Cm.CommandText = sqlstr

                Try
                    Dim sqlDR As OleDbDataReader = Cm.ExecuteReader()

                    Dim itemCnt As Integer = 0
                    Do While sqlDR.Read()
                        ' At most 100 rows are copied, into iInfo slots 0 to 99.
                        If (itemCnt >= 100) Then Exit Do

                        ' A row with a null terminal number still uses up a slot and counts toward
                        ' imax, but that slot keeps whatever it held before. A null doctor name
                        ' likewise leaves the old name in place.
                        If Not (IsDBNull(sqlDR.Item("端末番号"))) Then
                            Me.iInfo.icode(itemCnt) = CType(sqlDR.Item("端末番号"), Long)
                            If Not (IsDBNull(sqlDR.Item("医師名"))) Then
                                Me.iInfo.iname(itemCnt) = CType(sqlDR.Item("医師名"), String)
                            End If
                        End If
                        itemCnt = itemCnt + 1
                        ' imax always equals the number of rows consumed so far, so after the loop
                        ' it is the count of slots in use.
                        Me.iInfo.imax = itemCnt
                    Loop

                    sqlDR.Close()

                    Me.flgShokaiRead = True

                Catch ex As Exception
                    ' On a read error the database is closed and the method returns before
                    ' tgIshiIniWrite. flgShokaiRead stays False, so the next call queries again.
                    tgLog(ex.Message)
                    tgCloseDB()
                    Exit Sub

                End Try

            End If

            ' The connection is closed before the ini is written. tgIshiIniWrite is reached even
            ' when the list was already loaded, because it has its own once-only flag.
            tgCloseDB()

            ' pi is a fresh, empty PcodeInfo, and tgIshiIniWrite does not read it.
            Call tgIshiIniWrite(pi)

        Catch ex As Exception
            tgLog("エラー：" & ex.Message & vbCrLf)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the doctor list from iInfo into the Doctor section, one key per terminal number, once
    ''' per flgShokaiWrite lifetime. In dbSearch = 1 mode it also seeds the card-number keys.
    ''' </summary>
    Private Sub tgIshiIniWrite(pi As PcodeInfo)
        Dim i As Integer
        Dim inifile As String
        Dim inisection As String
        Dim ssKarteNo As String
        Dim ssKarteNoBranch As String

        inifile = tgBaseFolder & albeVo.PatientIDiniName

        '医師リストの書き込み
        If (Me.flgShokaiWrite = False) Then

            inisection = "Doctor"

            For i = 0 To Me.iInfo.imax - 1
                ' The key is the terminal number as text and the value is the doctor name. For
                ' example, icode 3 with name N writes 3=N.
                Call SetIniData(inifile, inisection, Format(Me.iInfo.icode(i), "0"), Me.iInfo.iname(i))
            Next

            ' Keys "1" to "11" that are not a terminal number in the list are passed Nothing, which
            ' removes them. Keys above 11 are not touched.
            For i = 0 To 10
                ' The search covers only the first imax entries. The number is converted to Long
                ' so that Array.IndexOf, which compares with Equals, can match the Long terminal
                ' numbers stored by tgIshiUpdate.
                If Array.IndexOf(Me.iInfo.icode, CLng(i + 1), 0, Me.iInfo.imax) < 0 Then Call SetIniData(inifile, inisection, Format(i + 1, "0"), Nothing)
            Next

            ' In this mode tgIniWrite never writes KarteNo or KarteNoBranch, so empty values are
            ' set to "-1" here. Existing values are left as they are.
            If (Me.dbSearch = 1) Then
                ssKarteNo = GetIniData(inifile, "Patient.Info", "KarteNo")
                ssKarteNoBranch = GetIniData(inifile, "Patient.Info", "KarteNoBranch")

                If (Len(ssKarteNo) < 1) Then
                    Call SetIniData(inifile, "Patient.Info", "KarteNo", "-1")
                End If
                If (Len(ssKarteNoBranch) < 1) Then
                    Call SetIniData(inifile, "Patient.Info", "KarteNoBranch", "-1")
                End If

            End If


            ' Set only after the whole block completes, so an exception partway through leaves the
            ' flag False.
            Me.flgShokaiWrite = True
        End If

    End Sub

    ''' <summary>
    ''' Writes the bounding rectangle of all monitors to the Screen section as left, top, width and
    ''' height.
    ''' </summary>
    Private Sub tgWindowUpdate()
        Dim sc As Screen
        Dim iscr As Integer
        Dim inifile As String
        Dim inisection As String
        Dim intLeft As Integer
        Dim intTop As Integer
        Dim intRight As Integer
        Dim intBottom As Integer

        ' Holds the bounds of each screen, in enumeration order, in slots 0 to 10.
        Dim scrR(10) As Rectangle

        ' The extremes start at 0, so the rectangle always includes the origin. left and top never
        ' rise above 0, and right and bottom never fall below 0.
        iscr = 0
        intLeft = 0
        intTop = 0
        intRight = 0
        intBottom = 0

        For Each sc In Screen.AllScreens

            scrR(iscr).X = sc.Bounds.X
            scrR(iscr).Y = sc.Bounds.Y
            scrR(iscr).Width = sc.Bounds.Width
            scrR(iscr).Height = sc.Bounds.Height

            iscr += 1

            ' For example, a monitor at (-1920, 0) sized 1920x1080 and one at (0, 0) sized
            ' 2560x1440 give left -1920, top 0, right 2560 and bottom 1440.
            If (intLeft > sc.Bounds.X) Then intLeft = sc.Bounds.X
            If (intTop > sc.Bounds.Y) Then intTop = sc.Bounds.Y

            If (intRight < sc.Bounds.X + sc.Bounds.Width) Then intRight = sc.Bounds.X + sc.Bounds.Width
            If (intBottom < sc.Bounds.Y + sc.Bounds.Height) Then intBottom = sc.Bounds.Y + sc.Bounds.Height

        Next sc

        inifile = tgBaseFolder & albeVo.PatientIDiniName
        inisection = "Screen"

        Call SetIniData(inifile, inisection, "left", intLeft)
        Call SetIniData(inifile, inisection, "top", intTop)
        ' Width and height are spans of the union. In the example above that is 2560 - (-1920) =
        ' 4480 wide and 1440 - 0 = 1440 high.
        Call SetIniData(inifile, inisection, "width", intRight - intLeft)
        Call SetIniData(inifile, inisection, "height", intBottom - intTop)

    End Sub

    ' 和暦正規化関数
    Private Function tgWatoSei(yx As String, yy As Int32, mm As Int32, dd As Int32) As String
        Dim wk8 As String
        wk8 = ""

        ' Each era adds the Gregorian year before its first year. For example, 令和 1 becomes 2019,
        ' 平成 1 becomes 1989, 昭和 1 becomes 1926, 大正 1 becomes 1912 and 明治 1 becomes 1868.
        If (yx = "令和") Then
            ' The result is zero-padded yyyy/MM/dd. For example, 平成 31, 4, 30 gives "2019/04/30".
            ' Month and day are padded but not range-checked.
            wk8 = Format(yy + 2018, "0000") & "/" & Format(mm, "00") & "/" & Format(dd, "00")
        ElseIf (yx = "平成") Then
            wk8 = Format(yy + 1988, "0000") & "/" & Format(mm, "00") & "/" & Format(dd, "00")
        ElseIf (yx = "昭和") Then
            wk8 = Format(yy + 1925, "0000") & "/" & Format(mm, "00") & "/" & Format(dd, "00")
        ElseIf (yx = "大正") Then
            wk8 = Format(yy + 1911, "0000") & "/" & Format(mm, "00") & "/" & Format(dd, "00")
        ElseIf (yx = "明治") Then
            wk8 = Format(yy + 1867, "0000") & "/" & Format(mm, "00") & "/" & Format(dd, "00")
        Else
            ' Any era name other than the five listed produces an empty string rather than an
            ' error.
            wk8 = ""
        End If

        tgWatoSei = wk8

    End Function

End Class
