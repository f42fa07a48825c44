' Reads and writes settings in an INI file named after the executable, opens and closes one shared
' Jet OLE DB connection to an Access database, and keeps a newest-first text log capped at 3000
' lines. Callers load configuration with tgGetConfigInfo first, then call tgOpenDB, work through
' the shared Cn and Cm, and finish with tgCloseDB. The INI routines wrap the ANSI Win32
' private-profile functions and serve both the read and the write path. The My namespaces supply a
' ResourceManager created on first use and a synchronized settings instance that is saved at
' shutdown when SaveMySettingsOnExit is set.
Imports System
Imports System.IO
Imports System.ComponentModel
Imports System.Configuration
Imports System.Text
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Module tgFuncs
    ''' <summary>
    ''' Every field is assigned by tgGetConfigInfo in both of its branches, so a caller can pass an
    ''' uninitialized value; tgSetConfigInfo writes back only datadyna and gaibuURL.
    ''' </summary>
    Public Structure ConfigInfo
        Dim configCode As String
        Dim datadyna As String
        Dim selPrinter As String
        Dim marginL, marginT, marginB As Single
        Dim keisho As String
        Dim maisu As Integer
        Dim spaceDelNo As Integer
        Dim kenFormat As Integer
        Dim edaban As Integer
        Dim notUketsuke As Integer
        Dim notJushin As Integer
        Dim biko1 As String
        Dim biko2 As String
        Dim biko3 As String
        Dim biko4 As String
        Dim biko5 As String
        Dim biko6 As String
        Dim labelSize, labelSize1, labelSize2, labelSize3, labelSize4 As Single
        Dim banSize, banSize2 As Single
        Dim ninSize As Single
        Dim telopSize As Single
        Dim gaibuURL As String
    End Structure

    Public Structure PcodeInfo
        Dim stat As Integer
        Dim pcode As Long
        Dim pname, pfuri, psex, pbirth, page, page2 As String
        Dim pzip, pjusho1, pjusho2, ptel, pjob, pInsCode As String
        Dim jcode As Long
        Dim jdate As String
        Dim pHoken As String
        Dim pHoukatu As String
        Dim pTantou As String
        Dim kensaName As String
        Dim kensaKin As Long
    End Structure

    ''' <summary>
    ''' The parallel arrays icode and iname stay Nothing until Initialize is called.
    ''' </summary>
    Public Structure IshiInfo
        Dim imax As Integer
        Dim isel As Integer
        Dim icode() As Long
        Dim iname() As String
        Public Sub Initialize()
            ' ReDim takes an upper bound, so each array gets 201 slots, indices 0 to 200; calling
            ' Initialize again discards earlier contents because Preserve is not used.
            ReDim icode(200)
            ReDim iname(200)
        End Sub
    End Structure

    ''' <summary>
    ''' Win32 ole32 entry points for the COM running object table and a bind context; each returns
    ''' an HRESULT, 0 on success, and passes the object back through the ByRef argument.
    ''' </summary>
    Public Declare Function GetRunningObjectTable Lib "ole32" (ByVal reserved As Integer, ByRef pprot As IRunningObjectTable) As Integer
    Public Declare Function CreateBindCtx Lib "ole32" (ByVal reserved As Integer, ByRef ppbc As IBindCtx) As Integer
    Public Const tgClinicName As String = "LORREVEX"
    Public Const tgProcessName As String = "lorrevexLinkBar"

    ''' <summary>
    ''' Module-wide connection and command shared by all callers; both are Nothing until tgOpenDB
    ''' runs.
    ''' </summary>
    Public Cn As OleDb.OleDbConnection
    Public Cm As OleDb.OleDbCommand
    ''' <summary>
    ''' tgGetConfigInfo replaces this with DataDyna whenever the INI has a value for it, so it must
    ''' run before tgOpenDB for the INI path to apply.
    ''' </summary>
    Public MDBPATH As String = "D:\dynsv\datadyna.mdb"
    ''' <summary>
    ''' Returns True once the connection is open, or False after logging the path and the error. Cn
    ''' and Cm are replaced on every call.
    ''' </summary>
    Public Function tgOpenDB() As Boolean
        Dim cs As String
        Dim ret As Boolean = False
        Cn = New OleDb.OleDbConnection
        Cm = New OleDb.OleDbCommand
        'Access 2000ﾓｰﾄﾞ
        cs = "Provider=Microsoft.Jet.OLEDB.4.0;"
        ' With the default MDBPATH this yields Provider=Microsoft.Jet.OLEDB.4.0;Data
        ' Source=D:\dynsv\datadyna.mdb; which the Jet 4.0 provider opens as an Access database.
        cs = cs & "Data Source=" & MDBPATH & ";"
        Cn.ConnectionString = cs
        Try
            Cn.Open()
            ' Cm is tied to Cn only after Open succeeds, so after a failed open Cm exists but has
            ' no connection.
            Cm.Connection = Cn
            Cm.CommandType = CommandType.Text
        Catch ex As Exception
            ' Including the path in the log entry shows which file failed to open, since MDBPATH
            ' may have come from the INI.
            tgLog(MDBPATH & "=" & ex.Message)
            Return ret
        End Try
        ret = True
        Return ret
    End Function

    ''' <summary>
    ''' Each release has its own Try so a failure in one still lets the other run; if tgOpenDB never
    ''' ran, Cn.Close raises on Nothing and the error is only logged.
    ''' </summary>
    Public Sub tgCloseDB()
        Try
            Cm = Nothing
        Catch ex As Exception
            tgLog(ex.Message)
        End Try
        Try
            Cn.Close()
            Cn = Nothing
        Catch ex As Exception
            tgLog(ex.Message)
        End Try
    End Sub

    ' 設定を読み込む
    Public Function tgGetConfigInfo(ByRef ci As ConfigInfo) As Boolean
        Dim ret As Boolean
        Dim str As String
        Dim iniPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        ' Replace changes every ".exe" in the full path, not only the extension. For example,
        ' C:\app\albeVo.exe becomes C:\app\albeVo.ini.
        iniPath = iniPath.Replace(".exe", ".ini")
        Dim ival As Integer

        ' With no INI the defaults differ from those used for missing keys in an existing INI:
        ' margins are 10 here but 0 below, and maisu is 0 here but 1 below.
        If Not File.Exists(iniPath) Then
            ci.configCode = "000000"
            ci.datadyna = ""
            ci.marginL = 10
            ci.marginT = 10
            ci.marginB = 10
            ci.keisho = ""
            ci.maisu = 0
            ci.spaceDelNo = 0
            ci.kenFormat = 0
            ci.edaban = 0
            ci.notUketsuke = 0
            ci.notJushin = 0
            ci.biko1 = ""
            ci.biko2 = ""
            ci.biko3 = ""
            ci.biko4 = ""
            ci.biko5 = ""
            ci.biko6 = ""
            ci.labelSize = 12
            ci.labelSize1 = 36
            ci.labelSize2 = 36
            ci.labelSize3 = 36
            ci.labelSize4 = 36
            ci.banSize = 32
            ci.banSize2 = 20
            ci.ninSize = 32
            ci.telopSize = 32
            ci.gaibuURL = ""
            ' selPrinter falls back to the system default printer, which a new PrintDocument's
            ' PrinterSettings names; the document is disposed right after reading it.
            Dim prnDoc As New System.Drawing.Printing.PrintDocument
            ci.selPrinter = prnDoc.PrinterSettings.PrinterName
            prnDoc.Dispose()
            ' False tells the caller that defaults are in use; MDBPATH is left as it was.
            ret = False
        Else
            ' GetIniData yields an empty string when the key or section is missing, so every key
            ' below gets a defined value even from a sparse INI.
            str = GetIniData(iniPath, "Config", "ConfigCode")
            If str = "" Then
                ci.configCode = ""
            Else
                ci.configCode = str
            End If

            str = GetIniData(iniPath, "Config", "DataDyna")
            If str = "" Then
                ci.datadyna = ""
            Else
                ci.datadyna = str
            End If

            str = GetIniData(iniPath, "Config", "SelPrinter")
            If str = "" Then
                ci.selPrinter = ""
            Else
                ci.selPrinter = str
            End If

            str = GetIniData(iniPath, "Config", "MarginL")
            If str = "" Then
                ci.marginL = 0
            Else
                ' CSng is not guarded by IsNumeric here, so text such as abc raises
                ' InvalidCastException out of tgGetConfigInfo; numbers are parsed with the current
                ' culture.
                ci.marginL = CSng(str)
            End If
            str = GetIniData(iniPath, "Config", "MarginT")
            If str = "" Then
                ci.marginT = 0
            Else
                ci.marginT = CSng(str)
            End If
            str = GetIniData(iniPath, "Config", "MarginB")
            If str = "" Then
                ci.marginB = 0
            Else
                ci.marginB = CSng(str)
            End If

            str = GetIniData(iniPath, "Config", "Keisho")
            If str = "" Then
                ci.keisho = ""
            Else
                ' The literal token <space> stands for a space character, so a value like <space>A
                ' becomes " A".
                ci.keisho = str.Replace("<space>", " ")
            End If

            ' Maisu defaults to 1 when missing or non-numeric and is clamped to 0..99; for example
            ' 150 gives 99 and -3 gives 0.
            ival = 1
            str = GetIniData(iniPath, "Config", "Maisu")
            If IsNumeric(str) Then ival = CInt(str)
            If ival < 0 Then ival = 0
            If ival > 99 Then ival = 99
            ci.maisu = ival

            str = GetIniData(iniPath, "Config", "SpaceDelNo")
            ' These five flags become 0 when missing or non-numeric; CInt rounds a fraction to the
            ' nearest even integer, so 2.5 gives 2.
            If IsNumeric(str) Then ci.spaceDelNo = CInt(str) Else ci.spaceDelNo = 0
            str = GetIniData(iniPath, "Config", "KenFormat")
            If IsNumeric(str) Then ci.kenFormat = CInt(str) Else ci.kenFormat = 0
            str = GetIniData(iniPath, "Config", "Edaban")
            If IsNumeric(str) Then ci.edaban = CInt(str) Else ci.edaban = 0
            str = GetIniData(iniPath, "Config", "NotUketsuke")
            If IsNumeric(str) Then ci.notUketsuke = CInt(str) Else ci.notUketsuke = 0
            str = GetIniData(iniPath, "Config", "NotJushin")
            If IsNumeric(str) Then ci.notJushin = CInt(str) Else ci.notJushin = 0

            ' Remarks are stored exactly as read, with an empty string for a missing key and no
            ' <space> substitution.
            ci.biko1 = GetIniData(iniPath, "Config", "Biko1")
            ci.biko2 = GetIniData(iniPath, "Config", "Biko2")
            ci.biko3 = GetIniData(iniPath, "Config", "Biko3")
            ci.biko4 = GetIniData(iniPath, "Config", "Biko4")
            ci.biko5 = GetIniData(iniPath, "Config", "Biko5")
            ci.biko6 = GetIniData(iniPath, "Config", "Biko6")

            str = GetIniData(iniPath, "Config", "GaibuURL")
            If str = "" Then
                ci.gaibuURL = ""
            Else
                ci.gaibuURL = str
            End If
            ' Each size starts at its own default and, when numeric, is rounded to a whole number
            ' through CInt before being stored in the Single field; by banker's rounding 10.5
            ' becomes 10 and 11.5 becomes 12.
            ival = 12
            str = GetIniData(iniPath, "Config", "LabelSize")
            If IsNumeric(str) Then ival = CInt(CSng(str))
            ci.labelSize = ival
            ival = 36
            str = GetIniData(iniPath, "Config", "LabelSize1")
            If IsNumeric(str) Then ival = CInt(CSng(str))
            ci.labelSize1 = ival

            ival = 36
            str = GetIniData(iniPath, "Config", "LabelSize2")
            If IsNumeric(str) Then ival = CInt(CSng(str))
            ci.labelSize2 = ival

            ival = 36
            str = GetIniData(iniPath, "Config", "LabelSize3")
            If IsNumeric(str) Then ival = CInt(CSng(str))
            ci.labelSize3 = ival

            ival = 36
            str = GetIniData(iniPath, "Config", "LabelSize4")
            If IsNumeric(str) Then ival = CInt(CSng(str))
            ci.labelSize4 = ival

            ival = 32
            str = GetIniData(iniPath, "Config", "BanSize")
            If IsNumeric(str) Then ival = CInt(CSng(str))
            ci.banSize = ival
            ival = 20
            str = GetIniData(iniPath, "Config", "BanSize2")
            If IsNumeric(str) Then ival = CInt(CSng(str))
            ci.banSize2 = ival

            ival = 32
            str = GetIniData(iniPath, "Config", "NinSize")
            If IsNumeric(str) Then ival = CInt(CSng(str))
            ci.ninSize = ival

            ival = 32
            str = GetIniData(iniPath, "Config", "TelopSize")
            If IsNumeric(str) Then ival = CInt(CSng(str))
            ci.telopSize = ival

            ' An empty DataDyna keeps the database path that was already set.
            If ci.datadyna <> "" Then MDBPATH = ci.datadyna
            ' True only means the INI file exists; it is returned even when every key was missing.
            ret = True
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Only DataDyna and GaibuURL are written to the INI and the other fields of ci are ignored;
    ''' WritePrivateProfileString creates the file when it does not exist.
    ''' </summary>
    Public Sub tgSetConfigInfo(ByVal ci As ConfigInfo)
        Dim iniPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        iniPath = iniPath.Replace(".exe", ".ini")
        SetIniData(iniPath, "Config", "DataDyna", ci.datadyna)
        SetIniData(iniPath, "Config", "GaibuURL", ci.gaibuURL)

    End Sub

    ''' <summary>
    ''' Rewrites the whole log on every call: the new entry goes first, followed by up to 2999
    ''' earlier lines, so after a call the file holds at most 3000 lines with the newest at the top.
    ''' </summary>
    Public Sub tgLog(ByVal str As String)
        Dim fnamePath As String = Reflection.Assembly.GetExecutingAssembly().Location
        ' For albeVo.exe the log is albeVoLog.txt in the same folder.
        fnamePath = fnamePath.Replace(".exe", "Log.txt")
        ' Shift_JIS is used for both reading and writing, so existing entries are decoded and
        ' re-encoded with the same encoding.
        Dim sjisEnc As Encoding = Encoding.GetEncoding("shift_jis")
        Dim lines() As String = Nothing
        Dim fEx As Boolean = False
        If File.Exists(fnamePath) Then
            fEx = True
            ' Existing lines are read into memory before WriteAllText truncates the file below.
            lines = IO.File.ReadAllLines(fnamePath, sjisEnc)
        End If
        ' Each entry is a timestamp in yyyy/MM/dd HH:mm:ss form, a comma, then the message.
        Dim wstr As String = Format(Now(), "yyyy/MM/dd HH:mm:ss") & "," & str
        File.WriteAllText(fnamePath, wstr & vbCrLf, sjisEnc)
        If fEx Then
            Dim i As Integer
            For i = 0 To lines.Length - 1
                ' Stops after index 2998, keeping 2999 old lines plus the new one.
                If i >= 2999 Then Exit For
                IO.File.AppendAllText(fnamePath, lines(i) & vbCrLf, sjisEnc)
            Next
        End If
    End Sub

End Module

Module tgIni関係
    ''' <summary>
    ''' The A aliases call the ANSI versions, so strings are converted with the system code page on
    ''' the way in and out.
    ''' </summary>
    Public Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" Alias "WritePrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String, ByVal lpFileName As String) As Integer
    Public Declare Function GetPrivateProfileString Lib "KERNEL32.DLL" Alias "GetPrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Public Function GetIniData(ByVal Filename As String, ByVal ApName As String, ByVal KeyName As String) As String
        ' A 255-character buffer for the API to fill; longer values are cut to 254 characters
        ' because the API reserves a slot for the terminating null.
        Dim strResult As String = Space(255)
        Dim strDefault As String = ""
        GetPrivateProfileString(ApName, KeyName, strDefault, strResult, Len(strResult), Filename)
        ' The API null-terminates what it copies, so the text before the first null is the value;
        ' for abc the null is at position 4 and Left keeps 3 characters, while a missing key gives
        ' position 1 and an empty string.
        GetIniData = Left(strResult, InStr(strResult, vbNullChar) - 1)
    End Function

    ''' <summary>
    ''' Returns the API result: nonzero on success, 0 on failure.
    ''' </summary>
    Public Function SetIniData(ByVal Filename As String, ByVal ApName As String, ByVal KeyName As String, ByVal Param As String) As Integer
        Dim ret As Integer = WritePrivateProfileString(ApName, KeyName, Param, Filename)
        SetIniData = ret
    End Function

    ''' <summary>
    ''' Passing an empty string rather than Nothing writes the key with an empty value instead of
    ''' deleting it, so GetIniData later reads it as an empty string.
    ''' </summary>
    Public Function SetIniDataNull(ByVal Filename As String, ByVal ApName As String, ByVal KeyName As String) As Integer
        Dim ret As Integer
        Dim strNull As String = ""
        ret = WritePrivateProfileString(ApName, KeyName, strNull, Filename)
        SetIniDataNull = ret
    End Function
End Module

Namespace My.Resources
    
    '''<summary>
    '''  ﾛｰｶﾗｲｽﾞされた文字列などを検索するための、厳密に型指定されたリソース クラスです。
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  このクラスで使用されているキャッシュされた ResourceManager インスタンスを返します。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' The manager for the albeVo.Resources resources is created on first access, and
                ' the same instance is returned afterwards.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("albeVo.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  すべてについて、現在のスレッドの CurrentUICulture プロパティをオーバーライドします
        '''  現在のスレッドの CurrentUICulture プロパティをオーバーライドします。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
    End Module
End Namespace

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' Synchronized wraps the single instance so its properties can be accessed from several
        ''' threads.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

#Region "My.Settings 自動保存機能"
#If _MyType = "WindowsForms" Then
        Private Shared addedHandler As Boolean

        Private Shared addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
            ' Settings are written only when the application's SaveMySettingsOnExit option is on.
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub
#End If
#End Region

        Public Shared ReadOnly Property [Default]() As MySettings
            Get

#If _MyType = "WindowsForms" Then
                   ' Double-checked lock: the outer test avoids locking on every access, and the
                   ' inner test under SyncLock attaches the Shutdown handler once even if two
                   ' threads arrive together.
                   If Not addedHandler Then
                        SyncLock addedHandlerLockObject
                            If Not addedHandler Then
                                AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                                addedHandler = True
                            End If
                        End SyncLock
                    End If
#End If
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.albeVo.My.MySettings
            Get
                ' My.Settings always returns the one shared MySettings.Default instance, which
                ' also attaches the save-on-shutdown handler on first use.
                Return Global.albeVo.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
