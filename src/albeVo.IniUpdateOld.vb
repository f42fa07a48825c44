' Collects the current patient and visit details from a running Access database's open form and
' reports the result as a status code in the settings file. The checks run in a fixed order: the
' database path must exist, another process must hold the file, a process whose name contains
' "access" must have a window, the database object must be found among running objects, and the
' target form must be open. Only after all of these does it read the form's controls into a
' PcodeInfo record and the terminal list into iInfo. Every exit writes the record through
' tgIniWrite with its stat set.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports System.Diagnostics
Imports System.Runtime.InteropServices

Partial Public Class albeVo
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes one status to the settings file on every path: 1 done, 2 database not locked, 3
    ''' database missing, 21 no matching process, 22 form not open, 23 支払率表紙 not numeric, 24
    ''' no running object, 26 any other exception.
    ''' </summary>
    Private Sub tgIniUpdateOld()
        ' INIファイル 更新
        Dim bRunLORREVEX As Boolean
        ' These string fields start empty so that the record written on an early exit carries
        ' empty text for them rather than Nothing.
        Dim pinfo As tgFuncs.PcodeInfo
        pinfo.stat = 0
        pinfo.pname = ""
        pinfo.pfuri = ""
        pinfo.psex = ""
        pinfo.pbirth = ""
        pinfo.page = ""
        pinfo.jdate = ""

        ' MDBPATH is refreshed only when the linkbar ini exists; otherwise it keeps whatever value
        ' it already had.
        If System.IO.File.Exists(tgBaseFolder & albeVo.LinkbarMSSini) Then
            tgFuncs.MDBPATH = tgIni関係.GetIniData(tgBaseFolder & albeVo.LinkbarMSSini, "System", "ClientDB")
        End If
        ' An empty or unset path also fails this check and yields status 3.
        If System.IO.File.Exists(tgFuncs.MDBPATH) = False Then
            pinfo.stat = 3 'iniファイル異常
            tgIniWrite(pinfo)
            Exit Sub
        End If

        '排他チェック
        Dim fs As System.IO.FileStream
        Dim er As Boolean
        Try
            ' The exclusive open succeeds only when no other process has the file open, so success
            ' means the database is not in use and the run stops with status 2. Failure is the
            ' path that continues.
            fs = System.IO.File.Open(tgFuncs.MDBPATH, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
            fs.Close()
        Catch ex As Exception
            er = True
        End Try
        If er = False Then
            pinfo.stat = 2 '排他中
            tgIniWrite(pinfo)
            Exit Sub
        End If

        '動作中かのチェック
        bRunLORREVEX = False
        Dim p As System.Diagnostics.Process
        Dim pA() As System.Diagnostics.Process
        pA = System.Diagnostics.Process.GetProcesses()
        For Each p In pA
            ' Only processes with a visible main window title are considered, and the name match
            ' is case-insensitive, so "MSACCESS" matches.
            If p.MainWindowTitle.Length <> 0 Then
                Dim pn As String
                pn = p.ProcessName
                pn = pn.ToLower
                If pn.IndexOf("access") >= 0 Then
                    bRunLORREVEX = True
                    Exit For
                End If
            End If
        Next
        If bRunLORREVEX = False Then
            pinfo.stat = 21 'MSS起動していない
            tgIniWrite(pinfo)
            Exit Sub
        End If

        '-------------------------------------------------------------------

        Dim i As Integer
        Dim iU As Integer
        Dim objApp As Object = Nothing
        Dim objF As Object
        Dim objForm As Object
        Dim frmName As String
        frmName = "患者マスター"
        Dim vSex As Integer
        Dim bFind As Boolean

        Dim ss As String
        Dim payRate As String
        Dim u As String
        '------------------------------------------
        Try
            ' The lookup is keyed by the database path, so it finds the running object for that
            ' specific file.
            objApp = GetObjectFromROT(tgFuncs.MDBPATH, False)
            If objApp Is Nothing Then
                pinfo.stat = 24
                tgIniWrite(pinfo)
                Exit Sub
            End If

            ss = tgFuncs.MDBPATH & ":"
            bFind = False
            i = 0
            ' The log string lists each form name in order up to and including the match, for
            ' example "path:fname1=A:fname2=患者マスター:".
            For Each objForm In objApp.Forms
                i = i + 1
                ss = ss & ("fname" + i.ToString + "=" & objForm.Name & ":")
                If objForm.Name = frmName Then
                    bFind = True
                    Exit For
                End If
            Next
            u = tgBaseFolder & "xxLog.ini"
            tgIni関係.SetIniData(u, "LOG", "LOG", ss)

            ' The running object is released before writing status 22, as it is on the other exits
            ' after it was obtained.
            If bFind = False Then
                Marshal.ReleaseComObject(objApp)
                pinfo.stat = 22 'このアプリにはデータ収集用のフォームはまだ対応していない
                tgIniWrite(pinfo)
                Exit Sub
            End If

            objF = objApp.Forms(frmName)

            '患者マスター
            '---------------------------------------------------
            'X 支払率表紙チェック
            'X 同一フォルダにiniがあるかチェック
            'X 個別患者迄の経路
            'X iniに上書き

            payRate = ""
            ' A null value leaves payRate empty, and IsNumeric("") is False, so a blank field also
            ' yields status 23. The value itself is only validated, not stored.
            If Not IsDBNull(objF.Controls("支払率表紙").Value) Then
                payRate = objF.Controls("支払率表紙").Value
            End If
            If IsNumeric(payRate) = False Then
                Marshal.ReleaseComObject(objApp)
                pinfo.stat = 23 'payRateがみつからない
                tgIniWrite(pinfo)
                Exit Sub
            End If

            '患者コード
            If Not IsDBNull(objF.Controls("カルテ番号").Value) Then
                ' Val keeps the leading number and ignores the rest, so "123A" gives 123 and
                ' non-numeric text gives 0.
                pinfo.pcode = Val(objF.Controls("カルテ番号").Value)
            End If

            If Not IsDBNull(objF.Controls("氏名").Value) Then
                pinfo.pname = objF.Controls("氏名").Value
            End If
            If Not IsDBNull(objF.Controls("フリガナ").Value) Then
                pinfo.pfuri = objF.Controls("フリガナ").Value
            End If
            If Not IsDBNull(objF.Controls("郵便番号").Value) Then
                pinfo.pzip = objF.Controls("郵便番号").Value
            End If
            If Not IsDBNull(objF.Controls("住所１").Value) Then
                pinfo.pjusho1 = objF.Controls("住所１").Value
            End If
            If Not IsDBNull(objF.Controls("住所２").Value) Then
                pinfo.pjusho2 = objF.Controls("住所２").Value
            End If
            If Not IsDBNull(objF.Controls("TEL").Value) Then
                pinfo.ptel = objF.Controls("TEL").Value
            End If
            If Not IsDBNull(objF.Controls("職業").Value) Then
                pinfo.pjob = objF.Controls("職業").Value
            End If
            '患者性別
            vSex = 0
            If Not IsDBNull(objF.Controls("性別コード１").Value) Then
                vSex = objF.Controls("性別コード１").Value
            End If
            ' Codes other than 1 or 2, including a null field read as 0, leave the sex empty.
            If vSex = 1 Then
                pinfo.psex = "男性"
            ElseIf vSex = 2 Then
                pinfo.psex = "女性"
            Else
                pinfo.psex = ""
            End If
            '生年月日
            If Not IsDBNull(objF.Controls("年号").Value) And _
             Not IsDBNull(objF.Controls("生年").Value) And _
             Not IsDBNull(objF.Controls("月").Value) And _
             Not IsDBNull(objF.Controls("日").Value) Then
                ' The birth date is converted only when all four parts are non-null. VB's And
                ' evaluates every operand, so all four controls are read regardless.
                pinfo.pbirth = tgWatoSei(objF.Controls("年号").Value, _
                                            objF.Controls("生年").Value, _
                                            objF.Controls("月").Value, _
                                            objF.Controls("日").Value)
            End If
            '年齢
            If Not IsDBNull(objF.Controls("年齢").Value) And _
             Not IsDBNull(objF.Controls("月齢").Value) Then
                ' For example, 35 and 4 become "35歳4ヶ月".
                pinfo.page = objF.Controls("年齢").Value & "歳" _
                           & objF.Controls("月齢").Value & "ヶ月"
            End If

            '受診情報　---------------------------------------------------------
            If Not IsDBNull(objF.Controls("受診コード").Value) Then
                pinfo.jcode = Val(objF.Controls("受診コード").Value)
            End If
            If Not IsDBNull(objF.Controls("受診日").Value) Then
                pinfo.jdate = objF.Controls("受診日").Value
            End If

            If Not IsDBNull(objF.Controls("端末番号").ListCount) Then
                ' The stored count is the full ListCount, but the loop stops copying at index 99.
                ' Rows whose first column is null leave their slots unchanged.
                iInfo.imax = objF.Controls("端末番号").ListCount
                For iU = 0 To iInfo.imax - 1
                    If iU >= 100 Then Exit For
                    If Not IsDBNull(objF.Controls("端末番号").Column(0, iU)) Then
                        iInfo.icode(iU) = Val(objF.Controls("端末番号").Column(0, iU))
                        iInfo.iname(iU) = objF.Controls("端末番号").Column(1, iU)
                    End If
                Next
            End If

            '処理終了
            '---------------------------------------------------
            pinfo.stat = 1
            ' The record is written before the running object is released.
            tgIniWrite(pinfo)
            Marshal.ReleaseComObject(objApp)
        Catch ex As Exception
            ' An exception logs the message, clears the two text boxes, releases the running
            ' object and writes status 26.
            tgFuncs.tgLog("エラー：" + ex.Message + vbCrLf)
            txtCode.Text = ""
            txtName.Text = ""
            ' The check is needed because the exception may occur before objApp was assigned.
            If objApp IsNot Nothing Then Marshal.ReleaseComObject(objApp)
            pinfo.stat = 26
            tgIniWrite(pinfo)
        End Try

    End Sub
End Class
