' Implements a small window that shows a chart number and a name and runs in one of two modes
' chosen by the command line. With exactly one argument, it puts the text before the first comma
' into sendID, or quits at once when the argument is "end". With no argument, it hides itself on
' the first Timer1 tick and then polls every 500 ms through tgIniUpdate, tgIshiUpdate and
' tgWindowUpdate. Window placement is read from an "…Win.ini" file beside the executable on load
' and written back on close. A hidden diagnostic button walks the COM Running Object Table, finds
' the object registered under the configured database path, and logs its form names.
Imports System.IO
Imports System.Threading
Imports System.Runtime
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Reflection


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class albeVo
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Appended to the title bar in albeVo_Load, e.g. "albeVo Ver1.44".
    ''' </summary>
    Private Const tgVersion As String = "1.44"
    Const acViewNormal As Integer = 0
    Private ci As tgFuncs.ConfigInfo
    Private cnt As Long = 0
    Private tgBaseFolder As String = ""
    Private Const LinkbarMSSini As String = "lorrevexSystembar.ini"
    Private Const PatientIDiniName As String = "カルテ番号.ini"
    ''' <summary>
    ''' Set back to True when Timer2 ticks.
    ''' </summary>
    Private opZFlg As Boolean = True
    Private flgShokaiRead As Boolean = False
    ''' <summary>
    ''' While False, every Timer1 tick also calls tgIshiUpdate and tgWindowUpdate.
    ''' </summary>
    Private flgShokaiWrite As Boolean = False
    Private iInfo As tgFuncs.IshiInfo = New tgFuncs.IshiInfo
    Dim dbSearch As Integer = 0

    Public Sub New()
        InitializeComponent()
    End Sub

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block lets the base form dispose even if disposing the component container
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(albeVo))
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtCode = New System.Windows.Forms.TextBox()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.btnOpen = New System.Windows.Forms.Button()
        Me.sendID = New System.Windows.Forms.TextBox()
        Me.cmdNodisp = New System.Windows.Forms.Button()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.stat = New System.Windows.Forms.Label()
        Me.lblButton = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(0, 148)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 500
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.Location = New System.Drawing.Point(25, 43)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(76, 16)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "カルテ番号"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label2.Location = New System.Drawing.Point(25, 74)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(40, 16)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "氏名"
        '
        'txtCode
        '
        Me.txtCode.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtCode.Location = New System.Drawing.Point(107, 40)
        Me.txtCode.Name = "txtCode"
        Me.txtCode.Size = New System.Drawing.Size(78, 23)
        Me.txtCode.TabIndex = 3
        Me.txtCode.TabStop = False
        Me.txtCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtName
        '
        Me.txtName.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtName.Location = New System.Drawing.Point(107, 71)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(150, 23)
        Me.txtName.TabIndex = 4
        Me.txtName.TabStop = False
        '
        'btnOpen
        '
        Me.btnOpen.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnOpen.Location = New System.Drawing.Point(182, 118)
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(75, 31)
        Me.btnOpen.TabIndex = 5
        Me.btnOpen.Text = "開く"
        Me.btnOpen.UseVisualStyleBackColor = True
        '
        'sendID
        '
        Me.sendID.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.sendID.Location = New System.Drawing.Point(79, 122)
        Me.sendID.Name = "sendID"
        Me.sendID.Size = New System.Drawing.Size(78, 23)
        Me.sendID.TabIndex = 7
        Me.sendID.TabStop = False
        Me.sendID.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'cmdNodisp
        '
        Me.cmdNodisp.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.cmdNodisp.Location = New System.Drawing.Point(106, 116)
        Me.cmdNodisp.Name = "cmdNodisp"
        Me.cmdNodisp.Size = New System.Drawing.Size(75, 31)
        Me.cmdNodisp.TabIndex = 8
        Me.cmdNodisp.Text = "非表示"
        Me.cmdNodisp.UseVisualStyleBackColor = True
        Me.cmdNodisp.Visible = False
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "lorrevexSoftWare"
        Me.NotifyIcon1.Visible = True
        '
        'Timer2
        '
        '
        'stat
        '
        Me.stat.Location = New System.Drawing.Point(26, 24)
        Me.stat.Name = "stat"
        Me.stat.Size = New System.Drawing.Size(250, 13)
        Me.stat.TabIndex = 9
        Me.stat.Text = "."
        Me.stat.Visible = False
        '
        'lblButton
        '
        Me.lblButton.Location = New System.Drawing.Point(230, 148)
        Me.lblButton.Name = "lblButton"
        Me.lblButton.Size = New System.Drawing.Size(57, 23)
        Me.lblButton.TabIndex = 10
        Me.lblButton.Text = "."
        Me.lblButton.TextAlign = System.Drawing.ContentAlignment.BottomRight
        '
        'albeVo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(287, 171)
        Me.Controls.Add(Me.lblButton)
        Me.Controls.Add(Me.stat)
        Me.Controls.Add(Me.cmdNodisp)
        Me.Controls.Add(Me.sendID)
        Me.Controls.Add(Me.btnOpen)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.txtCode)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "albeVo"
        Me.Text = "albeVo"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtCode As System.Windows.Forms.TextBox
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents btnOpen As System.Windows.Forms.Button
    Friend WithEvents sendID As System.Windows.Forms.TextBox
    Friend WithEvents cmdNodisp As System.Windows.Forms.Button
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents stat As System.Windows.Forms.Label
    Friend WithEvents lblButton As System.Windows.Forms.Label

    Private Sub albeVo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Text = "albeVo Ver" & tgVersion
        ' The directory comes from the running assembly, so both ini files are looked up beside
        ' the executable.
        tgBaseFolder = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        ' Adds a trailing backslash so later concatenations such as tgBaseFolder & LinkbarMSSini
        ' form a full path, e.g. "C:\App" becomes "C:\App\". A root such as "C:\" already ends
        ' with one and is left alone.
        If tgBaseFolder.Substring(tgBaseFolder.Length - 1, 1) <> "\" Then
            tgBaseFolder = tgBaseFolder & "\"
        End If

        ' MDBPATH becomes the System/ClientDB value, or an empty string when the ini file is
        ' absent.
        If System.IO.File.Exists(tgBaseFolder & LinkbarMSSini) Then
            MDBPATH = tgIni関係.GetIniData(tgBaseFolder & LinkbarMSSini, "System", "ClientDB")
        Else
            MDBPATH = ""
        End If

        Dim cmdL As String = ""

        Dim args As String() = Environment.GetCommandLineArgs
        ' GetCommandLineArgs counts the executable as element 0, so a length of 2 means exactly
        ' one argument.
        If args.Length = 2 Then
            '起動時パラメータがある
            cmdL = Command()
            ' Split always returns at least one element, so sArray(0) exists even without a comma;
            ' "123,abc" gives "123".
            Dim sArray() As String = Split(cmdL, ",")
            If cmdL = "end" Then
                Application.Exit()
                Exit Sub
            End If
            sendID.Text = sArray(0)
        Else
            ' Resident mode: the 100 ms first interval makes Timer1_Tick hide the form almost at
            ' once and then switch to 500 ms.
            If IsArray(iInfo.icode) = False Then iInfo.Initialize()
            sendID.Visible = False
            btnOpen.Visible = False
            cmdNodisp.Visible = True
            Timer1.Interval = 100
            Timer1.Enabled = True

            tgFuncs.tgLog("起動")
        End If
        ' Runs in both modes; only the "end" case returns before placement is restored.
        tgReadIni()
    End Sub

    Private Sub lorrevexLinkBar_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        tgWriteIni()
    End Sub

    Private Sub tgReadIni()
        ' The placement file sits beside the executable, e.g. "albeVo.exe" gives
        ' "albeVoWin.ini".
        Dim filLoc As String = System.Reflection.Assembly.GetExecutingAssembly().Location.Replace(".exe", "Win.ini")
        Dim sect As String = "Window"
        ' With no placement file, the designer's size and position stay in effect.
        If System.IO.File.Exists(filLoc) = False Then Exit Sub

        On Error GoTo ErrorHandler
        With Me
            Dim WinL As Long = tgIni関係.GetIniData(filLoc, sect, "WinLeft")
            Dim WinT As Long = tgIni関係.GetIniData(filLoc, sect, "WinTop")
            Dim WinW As Long = tgIni関係.GetIniData(filLoc, sect, "WinWidth")
            Dim WinH As Long = tgIni関係.GetIniData(filLoc, sect, "WinHeight")
            ' Location and size are applied before WindowState, so a maximized window keeps the
            ' saved normal bounds to restore to. Any read or conversion error jumps to ErrorHandler
            ' and maximizes the form.
            If .WindowState = FormWindowState.Normal Then
                .Location = New Point(WinL, WinT)
                .Size = New Size(WinW, WinH)
            End If
            ' The stored number is converted back to FormWindowState: 0 is Normal, 1 is Minimized,
            ' 2 is Maximized.
            .WindowState = tgIni関係.GetIniData(filLoc, sect, "WindowState")
        End With
        ' Turns the handler off, and Exit Sub keeps a successful read from falling into
        ' ErrorHandler.
        On Error GoTo 0
        Exit Sub

ErrorHandler:
        Me.WindowState = FormWindowState.Maximized
    End Sub

    Private Sub tgWriteIni()
        Dim filLoc As String = System.Reflection.Assembly.GetExecutingAssembly().Location.Replace(".exe", "Win.ini")
        Dim sect As String = "Window"
        ' CBOX records whether the maximize box is disabled. It is written even when the later
        ' minimized check skips the rest.
        If Me.MaximizeBox = False Then
            tgIni関係.SetIniData(filLoc, sect, "CBOX", "1")
        Else
            tgIni関係.SetIniData(filLoc, sect, "CBOX", "0")
        End If

        With Me

            'ウィンドウ状態がMinimizedのときは書き込まない
            If .WindowState = FormWindowState.Minimized Then
                Exit Sub
            End If

            ' Stored as an integer so tgReadIni can read it back as the same value.
            tgIni関係.SetIniData(filLoc, sect, "WindowState", CInt(.WindowState))
            tgIni関係.SetIniData(filLoc, sect, "WinLeft", .Left)
            tgIni関係.SetIniData(filLoc, sect, "WinTop", .Top)
            ' Size is saved only in the Normal state, so closing while maximized keeps the last
            ' normal size for the next restore.
            If .WindowState = FormWindowState.Normal Then
                tgIni関係.SetIniData(filLoc, sect, "WinWidth", .Width)
                tgIni関係.SetIniData(filLoc, sect, "WinHeight", .Height)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Shows every ROT entry in message boxes, then looks up the database path with matching
    ''' messages turned on. It writes a line such as "path:fname1=A:fname2=B:" to LOG/LOG in
    ''' xxLog2.ini.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        GetROT()
        If System.IO.File.Exists(tgBaseFolder & LinkbarMSSini) Then
            MDBPATH = tgIni関係.GetIniData(tgBaseFolder & LinkbarMSSini, "System", "ClientDB")
        End If

        Dim obj As Object = GetObjectFromROT(MDBPATH, True)
        Dim Forms As String = MDBPATH & ":"
        Dim i As Integer = 0
        For Each obje In obj.Forms
            i = i + 1
            Forms &= "fname" & i.ToString() & "=" & obje.Name & ":"
        Next
        Dim filLoc As String = tgBaseFolder & "xxLog2.ini"
        tgIni関係.SetIniData(filLoc, "LOG", "LOG", Forms)
    End Sub

    ''' <summary>
    ''' Returns the display name of every object in the Running Object Table and shows each one in a
    ''' message box. Returns an empty list if the table cannot be obtained.
    ''' </summary>
    Private Function GetROT() As List(Of String)
        Dim hr As Integer = 0
        Dim ret As New List(Of String)

        Dim runningObjectTable As IRunningObjectTable = Nothing
        hr = GetRunningObjectTable(0, runningObjectTable)
        If hr <> 0 OrElse runningObjectTable Is Nothing Then
            Return ret
        End If

        ' バインドコンテキストを生成する.
        Dim bindContext As IBindCtx = Nothing
        CreateBindCtx(0, bindContext)

        Dim monikers(0) As IMoniker
        Dim enumMoniker As IEnumMoniker = Nothing
        runningObjectTable.EnumRunning(enumMoniker)

        ' Next returns 0 while it still delivers a moniker. Each moniker is released right after
        ' its name is read.
        While enumMoniker.Next(1, monikers, IntPtr.Zero) = 0
            'DisplayNameを取得する.
            Dim displayName As String = ""
            monikers(0).GetDisplayName(bindContext, Nothing, displayName)
            Marshal.ReleaseComObject(monikers(0))
            monikers(0) = Nothing

            ret.Add(displayName)
            MsgBox(displayName)
        End While

        ' COMオブジェクトを解放する.
        Marshal.ReleaseComObject(bindContext)
        bindContext = Nothing
        Marshal.ReleaseComObject(enumMoniker)
        enumMoniker = Nothing

        Marshal.ReleaseComObject(runningObjectTable)
        runningObjectTable = Nothing
        Return ret
    End Function
    ''' <summary>
    ''' Matches display names without regard to case by lowercasing both sides. Returns the first
    ''' matching object, or Nothing when there is no match or no table.
    ''' </summary>
    Private Function GetObjectFromROT(dispName As String, showMsg As Boolean) As Object
        Dim retObj As Object = Nothing
        Dim hr As Integer = 0
        Dim INdispName As String = dispName.ToLower
        Dim runningObjectTable As IRunningObjectTable = Nothing
        hr = GetRunningObjectTable(0, runningObjectTable)
        If hr <> 0 OrElse runningObjectTable Is Nothing Then
            Return retObj
        End If

        ' バインドコンテキストを生成する.
        Dim bindContext As IBindCtx = Nothing
        CreateBindCtx(0, bindContext)

        ' 引数の条件に一致するオブジェクトを検索する.
        Dim monikers(0) As IMoniker
        Dim enumMoniker As IEnumMoniker = Nothing
        runningObjectTable.EnumRunning(enumMoniker)

        While enumMoniker.Next(1, monikers, IntPtr.Zero) = 0
            'DisplayNameを取得する.
            Dim displayName As String = ""
            monikers(0).GetDisplayName(bindContext, Nothing, displayName)
            displayName = displayName.ToLower
            If showMsg Then
                MsgBox("ROT=[" & displayName & "]=[" & INdispName & "]" & (displayName = INdispName).ToString())
            End If
            If displayName = INdispName Then
                ' The object is fetched before the moniker is released, because GetObject needs
                ' that moniker.
                runningObjectTable.GetObject(monikers(0), retObj)
            End If
            Marshal.ReleaseComObject(monikers(0))
            monikers(0) = Nothing
            ' The loop exits only after the release, so the matching moniker is freed as well.
            If displayName = INdispName Then
                Exit While
            End If
        End While

        ' COMオブジェクトを解放する.
        Marshal.ReleaseComObject(bindContext)
        bindContext = Nothing
        Marshal.ReleaseComObject(enumMoniker)
        enumMoniker = Nothing

        Marshal.ReleaseComObject(runningObjectTable)
        runningObjectTable = Nothing

        Return retObj
    End Function

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The timer stays off while the updates run and is turned back on at the end, so the next
        ' interval counts from when this work finishes.
        Timer1.Enabled = False
        ' Only the first tick has the 100 ms interval set in albeVo_Load, so the form is hidden
        ' once and later ticks keep 500 ms.
        If Timer1.Interval = 100 Then
            Me.Visible = False
            Timer1.Interval = 500
        End If
        tgIniUpdate()
        If flgShokaiWrite = False Then
            tgIshiUpdate()
            tgWindowUpdate()
        End If
        Timer1.Enabled = True
    End Sub

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        ' Disables itself, so each enabling of Timer2 produces a single tick.
        Timer2.Enabled = False
        opZFlg = True
    End Sub

End Class
