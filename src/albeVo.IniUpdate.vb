' Reads the launcher ini, checks that a running Access instance holds the client database, then
' attaches to that Access session through the running object table and gathers the patient
' currently shown on its forms. Patient details come either from the open form's controls or, when
' DBSearch is 2, from queries against the server database keyed by the chart number taken from the
' form. Each path ends in a tgIniWrite call whose pInfo.stat tells the outcome, and once the
' Access object is obtained it is released before each later exit. The j variable records the last
' step reached so that a failure can be shown in txtCode.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices.Marshal
Imports System.Diagnostics.Process
Imports System.Data.OleDb

Partial Public Class albeVo
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes no arguments and works through class-level state: it reads tgBaseFolder and
    ''' LinkbarMSSini, may overwrite MDBPATH and dbSearch, sets iInfo.isel, and on an unexpected
    ''' error writes into txtCode and txtName.
    ''' </summary>
    Private Sub tgIniUpdate()
        Dim datadynaPath As String = ""
        Dim myPatientForm As String
        Dim myDailyForm As String
        Dim myProcess As Process
        Dim processName As String
        Dim tgExist As Boolean
        Dim accessFound As Boolean
        Dim pInfo As PcodeInfo

        ' Only the status and the string fields below are set here; pcode, jcode, address,
        ' insurance and doctor fields keep whatever a new PcodeInfo holds until a later step fills
        ' them.
        pInfo = New PcodeInfo
        ' Reset on each run so that a missing ini or a non-numeric DBSearch value leaves 0, which
        ' selects the form-control branch of the Select Case below.
        dbSearch = 0 'initialize

        pInfo.stat = 0  'status
        pInfo.pname = ""  '名前
        pInfo.pfuri = ""  'フリガナ
        pInfo.psex = ""  '性別
        pInfo.pbirth = ""  '生年月日
        pInfo.page = ""  '年齢、月齢
        pInfo.page2 = ""  '年齢
        pInfo.jdate = ""  '受診日

        ' まず設定iniの存在チェック
        If File.Exists(tgBaseFolder & LinkbarMSSini) = True Then
            ' MDBPATH is the client database that Access has open and datadynaPath is the server
            ' database. MDBPATH is not reset here, so without the ini it keeps whatever value it
            ' already had.
            MDBPATH = GetIniData(tgBaseFolder & LinkbarMSSini, "System", "ClientDB")
            datadynaPath = GetIniData(tgBaseFolder & LinkbarMSSini, "System", "ServerDB")

            Dim mystr1 As String = GetIniData(tgBaseFolder & LinkbarMSSini, "System", "DBSearch")
            If IsNumeric(mystr1) = True Then
                dbSearch = CInt(mystr1)
            End If
        End If

        ' Without the ini, datadynaPath stays empty, File.Exists returns False, and status 4 is
        ' written.
        If File.Exists(datadynaPath) = False Then
            pInfo.stat = 4

            tgIniWrite(pInfo)
            Exit Sub
        End If

        Try
            ' Opening with FileShare.None is a probe: it only succeeds when no other process has
            ' the file open. Any exception sets tgExist, including one raised because MDBPATH does
            ' not exist.
            Dim fs As FileStream = System.IO.File.Open(MDBPATH, FileMode.Open, FileAccess.Read, FileShare.None)
            fs.Close()
        Catch ex As Exception
            tgExist = True
        End Try

        ' The exclusive open succeeded, so nothing holds the client database open; status 2 is
        ' written.
        If tgExist = False Then
            pInfo.stat = 2

            tgIniWrite(pInfo)
            Exit Sub
        End If

        accessFound = False
        ' Only processes with a non-empty main window title are considered, and a match is any
        ' lower-cased process name containing "access".
        For Each myProcess In System.Diagnostics.Process.GetProcesses
            If myProcess.MainWindowTitle.Length <> 0 Then
                processName = myProcess.ProcessName
                processName = processName.ToLower
                If processName.IndexOf("access") >= 0 Then
                    accessFound = True
                    Exit For
                End If
            End If
        Next

        ' Each early exit writes a distinct status: 4, 2, 21, 24, 22, 23, 25, then 30 to 34 for
        ' database failures, 26 for any other exception, and 1 for success.
        If accessFound = False Then
            pInfo.stat = 21

            tgIniWrite(pInfo)
            Exit Sub
        End If

        ' These names are compared exactly against the names of the open Access forms.
        myPatientForm = "患者マスター"
        myDailyForm = "スタート画面"

        Dim j As Long

        Dim accessApp As Object = Nothing
        Dim patientForm As Object
        Dim dailyForm As Object

        Dim cntm As Integer
        Dim retstr As String
        Dim fnamestr As String
        Dim myEncoding As System.Text.Encoding
        Dim frm As Object
        Dim patientFormExist As Boolean
        Dim dailyFormExist As Boolean
        Dim payRate As String
        Dim isel As Long
        Dim selidx As Integer
        Dim tid As String
        Dim mySQL As String
        Dim reader As OleDbDataReader
        Dim myAge As Integer
        Dim birthEra As String
        Dim birthYear As String
        Dim birthMonth As String
        Dim birthDay As String
        Dim myGen As Integer
        Dim t1, t2 As Date
        Dim ymonth As Integer
        Dim m1, d1, m2, d2 As Integer

        ' j marks progress: 1 to 14 for main steps, 101 to 105 around the form loop, 1000 plus n
        ' for the nth form, and 10000 plus the form count once Forms.Count is read. A failure
        ' showing 10003 means three forms were counted and the error came before the loop body
        ' first ran.
        j = 0
        Try


            ' The session is found by the client database path; when it is not registered the
            ' result is Nothing and status 24 is written.
            accessApp = GetObjectFromROT(MDBPATH, False)
            If accessApp Is Nothing Then
                pInfo.stat = 24

                tgIniWrite(pInfo)
                Exit Sub
            End If

            j = 1
            ' retstr begins with the database path and gathers one line per open form for the
            ' diagnostic file written at step 2.
            retstr = MDBPATH + vbCrLf

            j = 101
            cntm = 0
            j = 102
            patientFormExist = False
            j = 103
            dailyFormExist = False
            j = 104
            j = accessApp.Forms.Count + 10000
            ' When the server path contains "tasv", the forms are not enumerated and the patient
            ' form is assumed present, so dailyFormExist stays False and the terminal lookup is
            ' skipped.
            If datadynaPath.ToLower.IndexOf("tasv") >= 0 Then
                patientFormExist = True
            Else

                For Each frm In accessApp.Forms
                    j = 105
                    cntm = cntm + 1
                    j = 1000 + cntm
                    ' For example, a second form named X adds the line "fname2=X".
                    retstr &= "fname" & cntm.ToString & "=" & frm.Name & vbCrLf
                    If frm.Name = myPatientForm Then
                        patientFormExist = True
                    End If

                    If frm.Name = myDailyForm Then
                        dailyFormExist = True
                    End If
                Next
            End If

            j = 2
            ' The diagnostic file is overwritten on every run in Shift_JIS, before the form checks
            ' decide the status.
            fnamestr = tgBaseFolder & "xxLog.ini"
            myEncoding = System.Text.Encoding.GetEncoding("shift_jis")
            System.IO.File.WriteAllText(fnamestr, retstr, myEncoding)

            j = 3
            ' Status 22 when no open form has the exact patient form name.
            If patientFormExist = False Then
                pInfo.stat = 22

                tgIniWrite(pInfo)
                ReleaseComObject(accessApp)
                Exit Sub
            End If

            j = 4

            patientForm = accessApp.Forms(myPatientForm)
            j = 5
            payRate = ""
            ' A null control value leaves payRate empty; otherwise the control's value is taken as
            ' it is.
            If (IsDBNull(patientForm.Controls("支払率表紙").Value) = True) Then
            Else
                payRate = patientForm.Controls("支払率表紙").Value
            End If
            ' A null payment rate leaves payRate empty, which IsNumeric rejects, so status 23 is
            ' written.
            If IsNumeric(payRate) = False Then
                ReleaseComObject(accessApp)
                pInfo.stat = 23
                tgIniWrite(pInfo)
                Exit Sub
            End If

            ' The chart number is the key for every later query, so a null value stops with status
            ' 25.
            If (IsDBNull(patientForm.Controls("カルテ番号").Value) = True) Then
                pInfo.stat = 25
                tgIniWrite(pInfo)
                ReleaseComObject(accessApp)
                Exit Sub

            End If
            ' Val reads the leading numeric part of the text, so "123A" gives 123.
            pInfo.pcode = Val(patientForm.Controls("カルテ番号").Value)

            j = 6
            ' Visit code and visit date are optional; when null they keep their earlier values.
            If (IsDBNull(patientForm.Controls("受診コード").Value) = False) Then
                pInfo.jcode = Val(patientForm.Controls("受診コード").Value)
            End If
            If (IsDBNull(patientForm.Controls("受診日").Value) = False) Then
                pInfo.jdate = patientForm.Controls("受診日").Value
            End If

            j = 7
            ' The daily form's terminal combo supplies the selected row; column 0 is stored as a
            ' number in iInfo.isel and column 1 goes into tid.
            If dailyFormExist = True Then
                ' 端末番号
                dailyForm = accessApp.Forms(myDailyForm)
                If (IsDBNull(dailyForm.Controls("端末番号").ListIndex) = False) Then

                    selidx = dailyForm.Controls("端末番号").ListIndex
                    If (IsDBNull(dailyForm.Controls("端末番号").Column(0, selidx)) = False) Then
                        isel = Val(dailyForm.Controls("端末番号").Column(0, selidx))
                        tid = dailyForm.Controls("端末番号").Column(1, selidx)
                        iInfo.isel = CInt(isel)
                    End If

                End If
            End If

            j = 8
            ' DBSearch 2 queries the server database, 1 adds nothing beyond the values read so
            ' far, and any other value reads the patient form's own controls.
            Select Case dbSearch
                ' With DBSearch 1 only the chart number, visit code, visit date and terminal are
                ' gathered before status 1 is written.
                Case 1

                Case 2  ' datadyna
                    mySQL = ""
                    ' MDBPATH is switched to the server path before tgOpenDB and stays switched
                    ' for the rest of the program run.
                    MDBPATH = datadynaPath
                    If Not tgOpenDB() Then
                        tgLog("datadynaが開けない。")

                        pInfo.stat = 30
                        tgIniWrite(pInfo)
                        ReleaseComObject(accessApp)
                        Exit Sub
                    End If
                    j = 9
                    'カルテ番号で夫々のエリアから情報を取出す。

                    mySQL = "Select * From [患者マスター]"
                    ' The chart number is a number from Val, so it is appended without quotes.
                    mySQL &= " Where [カルテ番号]=" & pInfo.pcode.ToString
                    Cm.CommandText = mySQL
                    Try
                        reader = Cm.ExecuteReader
                        ' Only the first matching row is read; with no match the fields stay empty
                        ' and the run still ends with status 1.
                        If reader.Read Then
                            If (IsDBNull(reader.Item("氏名")) = False) Then
                                pInfo.pname = reader("氏名")
                            End If
                            If (IsDBNull(reader.Item("フリガナ")) = False) Then
                                pInfo.pfuri = reader("フリガナ")
                            End If
                            If (IsDBNull(reader.Item("性別コード")) = False) Then
                                ' Codes 1 and 2 give a one-character sex label; any other code
                                ' leaves psex empty.
                                myGen = CInt(Val(reader.Item("性別コード")))

                                If myGen = 1 Then
                                    pInfo.psex = "男"
                                ElseIf myGen = 2 Then
                                    pInfo.psex = "女"
                                End If
                            End If

                            birthEra = ""
                            birthYear = ""
                            birthMonth = ""
                            birthDay = ""
                            ' 生年月日 --> 月齢、年齢。

                            If (IsDBNull(reader.Item("年号")) = False) Then
                                birthEra = reader.Item("年号")
                            End If
                            If (IsDBNull(reader.Item("生年")) = False) Then
                                birthYear = reader.Item("生年")
                            End If
                            If (IsDBNull(reader.Item("月")) = False) Then
                                birthMonth = reader.Item("月")
                            End If
                            If (IsDBNull(reader.Item("日")) = False) Then
                                birthDay = reader.Item("日")
                            End If

                            ' CInt of an empty string throws, so a null birth year, month or day
                            ' ends in the Catch below with status 31.
                            pInfo.pbirth = tgWatoSei(birthEra, CInt(birthYear), CInt(birthMonth), CInt(birthDay))

                            ' 年齢、月齢計算
                            myAge = 0 : ymonth = 0
                            ' When the converted birth date is not a valid date, age and months
                            ' stay 0 and page becomes "0歳0ヶ月".
                            If IsDate(pInfo.pbirth) = True Then
                                t1 = DateValue(pInfo.pbirth)
                                t2 = Now()
                                myAge = t2.Year - t1.Year
                                ' 年末で0を返すのを防ぐため、生年月日の月 * 100 + 日 を計算し、その数値が
                                ' 現在の月 * 100 + 日 で計算した数値より大きいときは、-1する(まだその年齢に達していない)
                                If (t2.Month * 100 + t2.Day) < (t1.Month * 100 + t1.Day) Then
                                    myAge -= 1
                                End If

                                m1 = t1.Month : d1 = t1.Day : m2 = t2.Month : d2 = t2.Day
                                ' Example: m1=5, d1=20, m2=3, d2=10 takes the first branch, giving
                                ' 3 + 12 - 5 - 1 = 9, so page reads "23歳9ヶ月". In the same month
                                ' with an earlier day the result is 11.
                                If m2 < m1 Then
                                    If d2 < d1 Then
                                        ymonth = m2 + 12 - m1 - 1
                                    Else
                                        ymonth = m2 + 12 - m1
                                    End If
                                Else
                                    If m2 = m1 Then
                                        If d2 < d1 Then
                                            ymonth = m2 + 12 - m1 - 1
                                        Else
                                            ymonth = m2 - m1
                                        End If
                                    Else
                                        If d2 < d1 Then
                                            ymonth = m2 - m1 - 1
                                        Else
                                            ymonth = m2 - m1
                                        End If
                                    End If
                                End If
                            End If
                            ' page holds years and months as text, while page2 holds only the
                            ' years.
                            pInfo.page = myAge.ToString & "歳" & ymonth.ToString & "ヶ月"

                            pInfo.page2 = myAge.ToString

                            If (IsDBNull(reader.Item("住所１")) = False) Then
                                pInfo.pjusho1 = reader.Item("住所１")
                            End If
                            If (IsDBNull(reader.Item("住所２")) = False) Then
                                pInfo.pjusho2 = reader.Item("住所２")
                            End If
                            If (IsDBNull(reader.Item("TEL")) = False) Then
                                pInfo.ptel = reader.Item("TEL")
                            End If
                            If (IsDBNull(reader.Item("郵便番号")) = False) Then
                                pInfo.pzip = reader.Item("郵便番号")
                            End If
                            If (IsDBNull(reader.Item("職業")) = False) Then
                                pInfo.pjob = reader.Item("職業")
                            End If

                        End If
                        reader.Close()
                    Catch ex As Exception
                        tgLog("患者マスター読込エラー：" & ex.Message)
                        tgCloseDB()

                        pInfo.stat = 31
                        tgIniWrite(pInfo)
                        ReleaseComObject(accessApp)
                        Exit Sub
                    End Try

                    j = 10
                    ' The left join keeps the patient's insurance row even when its insurance code
                    ' has no entry in the type list, in which case pHoken stays as it was.
                    mySQL = "SELECT 患者保険マスター.*,保険種類リスト.保険種類"
                    mySQL &= " FROM 患者保険マスター LEFT JOIN 保険種類リスト ON 患者保険マスター.保険コード=保険種類リスト.保険コード"
                    mySQL &= " Where [カルテ番号]=" & pInfo.pcode.ToString
                    Cm.CommandText = mySQL
                    Try
                        reader = Cm.ExecuteReader
                        If reader.Read Then
                            If (IsDBNull(reader.Item("保険コード")) = False) Then
                                pInfo.pInsCode = reader.Item("保険コード")
                            End If
                            If (IsDBNull(reader.Item("保険種類")) = False) Then
                                pInfo.pHoken = reader.Item("保険種類")
                            End If
                        End If
                        reader.Close()
                    Catch ex As Exception
                        tgLog("患者保険マスター読込エラー：" & ex.Message)
                        tgCloseDB()

                        pInfo.stat = 32
                        tgIniWrite(pInfo)
                        ReleaseComObject(accessApp)
                        Exit Sub
                    End Try

                    j = 11
                    ' Only the first row's bundle name is taken; a patient with several rows gets
                    ' the one the reader returns first.
                    mySQL = "SELECT 患者包括マスター.*, 包括リスト.包括名"
                    mySQL &= " FROM 患者包括マスター LEFT JOIN 包括リスト ON 患者包括マスター.包括コード=包括リスト.包括コード"
                    mySQL &= " Where [カルテ番号]=" & pInfo.pcode.ToString
                    Cm.CommandText = mySQL
                    Try
                        reader = Cm.ExecuteReader
                        If reader.Read Then
                            If (IsDBNull(reader.Item("包括名")) = False) Then
                                pInfo.pHoukatu = reader.Item("包括名")
                            End If
                        End If
                        reader.Close()
                    Catch ex As Exception
                        tgLog("患者包括マスター読込エラー：" & ex.Message)
                        tgCloseDB()

                        pInfo.stat = 33
                        tgIniWrite(pInfo)
                        ReleaseComObject(accessApp)
                        Exit Sub
                    End Try

                    j = 12
                    ' The doctor is found by matching 患者データ1 against the doctor list's 端末番号
                    ' column.
                    mySQL = "SELECT 患者属性追加.[カルテ番号],患者属性追加.患者データ1,医師リスト.医師名"
                    mySQL &= " FROM 患者属性追加 LEFT JOIN 医師リスト ON 患者属性追加.患者データ1=医師リスト.端末番号"
                    mySQL &= " Where [カルテ番号]=" & pInfo.pcode.ToString
                    Cm.CommandText = mySQL
                    Try
                        reader = Cm.ExecuteReader
                        If reader.Read Then
                            If (IsDBNull(reader.Item("医師名")) = False) Then
                                pInfo.pTantou = reader.Item("医師名")
                            End If
                        End If
                        reader.Close()
                    Catch ex As Exception
                        tgLog("患者属性追加読込エラー：" & ex.Message)
                        tgCloseDB()

                        pInfo.stat = 34
                        tgIniWrite(pInfo)
                        ReleaseComObject(accessApp)
                        Exit Sub
                    End Try

                    j = 13
                    ' The server database is closed before the success status is written below.
                    tgCloseDB()

                    j = 14

                ' Without a database lookup, every field is copied from the patient form's
                ' controls, skipping each control that is null.
                Case Else
                    ' 患者マスター情報
                    If (IsDBNull(patientForm.Controls("氏名").Value) = False) Then
                        pInfo.pname = patientForm.Controls("氏名").Value
                    End If
                    If (IsDBNull(patientForm.Controls("フリガナ").Value) = False) Then
                        pInfo.pfuri = patientForm.Controls("フリガナ").Value
                    End If
                    If (IsDBNull(patientForm.Controls("郵便番号").Value) = False) Then
                        pInfo.pzip = patientForm.Controls("郵便番号").Value
                    End If
                    If (IsDBNull(patientForm.Controls("住所１").Value) = False) Then
                        pInfo.pjusho1 = patientForm.Controls("住所１").Value
                    End If
                    If (IsDBNull(patientForm.Controls("住所２").Value) = False) Then
                        pInfo.pjusho2 = patientForm.Controls("住所２").Value
                    End If
                    If (IsDBNull(patientForm.Controls("TEL").Value) = False) Then
                        pInfo.ptel = patientForm.Controls("TEL").Value
                    End If
                    If (IsDBNull(patientForm.Controls("職業").Value) = False) Then
                        pInfo.pjob = patientForm.Controls("職業").Value
                    End If

                    myGen = 0
                    If (IsDBNull(patientForm.Controls("性別コード１").Value) = False) Then
                        ' CInt of a non-numeric control value throws and ends in the outer Catch
                        ' with status 26.
                        myGen = CInt(patientForm.Controls("性別コード１").Value)
                    End If
                    If myGen = 1 Then
                        pInfo.psex = "男性"
                    ElseIf myGen = 2 Then
                        pInfo.psex = "女性"
                    Else
                        pInfo.psex = ""
                    End If
                    ' And evaluates all four IsDBNull checks; the birth date is set only when era,
                    ' year, month and day are all present.
                    If (IsDBNull(patientForm.Controls("年号").Value) = False) And (IsDBNull(patientForm.Controls("生年").Value) = False) And (IsDBNull(patientForm.Controls("月").Value) = False) And (IsDBNull(patientForm.Controls("日").Value) = False) Then
                        pInfo.pbirth = tgWatoSei(patientForm.Controls("年号").Value, patientForm.Controls("生年").Value, patientForm.Controls("月").Value, patientForm.Controls("日").Value)
                    End If

                    ' Age comes from the form's own year and month controls, and page2 is set only
                    ' when both are present.
                    If (IsDBNull(patientForm.Controls("年齢").Value) = False) And (IsDBNull(patientForm.Controls("月齢").Value) = False) Then
                        pInfo.page = patientForm.Controls("年齢").Value & "歳" & patientForm.Controls("月齢").Value & "ヶ月"
                        pInfo.page2 = patientForm.Controls("年齢").Value
                    End If

                    ' The insurance type text maps 社保 to 1, 国保 to 2, 自費 to 3, and anything else to
                    ' 0; tid is reused here to hold that text.
                    If (IsDBNull(patientForm.Controls("保険種類").Value) = False) Then
                        tid = patientForm.Controls("保険種類").Value
                        pInfo.pHoken = tid
                        If tid = "社保" Then
                            pInfo.pInsCode = 1
                        ElseIf tid = "国保" Then
                            pInfo.pInsCode = 2
                        ElseIf tid = "自費" Then
                            pInfo.pInsCode = 3
                        Else
                            pInfo.pInsCode = 0
                        End If
                    End If

                    If (IsDBNull(patientForm.Controls("包括名").Value) = False) Then
                        pInfo.pHoukatu = patientForm.Controls("包括名").Value
                    End If

                    ' Column(1) without a row index reads the second column of the combo's current
                    ' row.
                    If (IsDBNull(patientForm.Controls("端末番号").Column(1)) = False) Then
                        pInfo.pTantou = patientForm.Controls("端末番号").Column(1)
                    End If

            End Select

            ' Every branch of the Select Case that finishes normally reaches here and writes
            ' status 1.
            pInfo.stat = 1
            tgIniWrite(pInfo)

            j = 13
            ReleaseComObject(accessApp)

            j = 14
        Catch ex As Exception
            ' The failed step and its message appear in txtCode and txtName, the running object is
            ' released, and status 26 is written.
            tgLog("その他のエラー：" & ex.Message & vbCrLf)
            ' Exceptions not handled above show the last step code and the message on the form,
            ' release the Access object if one was obtained, and write status 26.
            txtCode.Text = j.ToString
            txtName.Text = ex.Message
            If accessApp IsNot Nothing Then ReleaseComObject(accessApp)
            pInfo.stat = 26
            tgIniWrite(pInfo)
        End Try

    End Sub

End Class
