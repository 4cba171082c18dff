' Compacts the SOLIDWORKS files the user picks by re-saving them, while keeping a timestamped
' backup of each one. Form7_Load runs the whole job as soon as the form loads; the user never
' works with the form itself. First it checks that no document is open, asks for confirmation and
' checks the SOLIDWORKS process count. It then reads the last folder and filter index from
' Setup.ini and shows a multi-select dialog. Each chosen file goes through DataCompactEx, which
' shares swApp and TimeStamp with the form and fills the OK and NG lists. A summary message
' follows, and the ini file is updated.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System.Windows.Forms
Imports System.IO
Imports System.Environment
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D

Public Class Form7

    Friend AppPath As String = Nothing
    Friend iniFile As String = Nothing
    Friend swApp As SldWorks
    Friend swModel As ModelDoc2 = Nothing
    Friend BackupFolder As String = Nothing
    Friend ModelType As swDocumentTypes_e
    Friend Extensionname As String = Nothing
    Friend StartPath As String = Nothing
    ''' <summary>
    ''' Set once per run, just before the file loop. Every file therefore uses the same backup
    ''' subfolder name and the same copy suffix.
    ''' </summary>
    Friend TimeStamp As String = ""
    ''' <summary>
    ''' Collects results across every file in the run. Each success adds two entries, the file name
    ''' and then a size line, so Count is twice the number of compacted files.
    ''' </summary>
    Friend StrAllmsgOK As New ArrayList
    Friend StrAllmsgNG As New ArrayList
    Friend InitialFolder As String = Nothing
    ''' <summary>
    ''' FilterIndex for the open dialog, which is 1-based, read from ExtensionIndex in the ini file.
    ''' </summary>
    Friend Intindex As Integer

    ''' <summary>
    ''' Win32 INI profile functions, used here to read and write the SizeReduce section of
    ''' Setup.ini.
    ''' </summary>
    Public Declare Auto Function GetPrivateProfileString Lib "KERNEL32.DLL" (ByVal lpAppName As String, _
        ByVal lpKeyName As String, ByVal lpDefault As String, _
        ByVal lpReturnedString As StringBuilder, _
        ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Public Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" (ByVal lpAppName As String, _
        ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    Public Declare Auto Function GetPrivateProfileInt Lib "KERNEL32.DLL" (ByVal lpAppName As String, _
        ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer

    Public Declare Auto Function GetPrivateProfileSection _
        Lib "KERNEL32.DLL" _
            (ByVal appName As String, _
            ByVal returnedString As String, _
            ByVal bufferSize As Integer, _
            ByVal fileName As String) As Integer

    ''' <summary>
    ''' Every exit path calls Me.Close, and the form is minimized and hidden from the taskbar, so
    ''' only message boxes and the file dialog ever appear.
    ''' </summary>
    Private Sub Form7_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'ウィンドウ最小化
        Me.WindowState = FormWindowState.Minimized
        Me.ShowInTaskbar = False
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.FormBorderStyle = FormBorderStyle.Sizable

        '読み込み中のドキュメントが存在する場合は完了を通知して終了
        Try
            ' Exceptions in this block are swallowed, so a failure to reach the application skips
            ' both checks and carries on to the process count.
            swApp = Ckit.swApplication
            swModel = swApp.ActiveDoc
            If swModel IsNot Nothing Then
                System.Windows.Forms.MessageBox.Show("本ツールを実行する前にすべてのドキュメントを閉じて下さい！" _
                                                 , "データコンパクト" _
                                                 , MessageBoxButtons.OK _
                                                 , MessageBoxIcon.Error _
                                                 , MessageBoxDefaultButton.Button1 _
                                                 , MessageBoxOptions.DefaultDesktopOnly _
                                                 )
                Me.Close()
                Exit Sub
            End If

            Dim nAns As Integer = 0
            ' The default button is No (Button2), so pressing Enter cancels the run.
            nAns = MessageBox.Show("本ツールは SOLIDWORKS PDM の構成部品に影響を及ぼす可能性" & vbCrLf & _
                                                 "があります。   ツールを実行しますか？" _
                                                 , "データコンパクト" _
                                                 , MessageBoxButtons.YesNo _
                                                 , MessageBoxIcon.Question _
                                                 , MessageBoxDefaultButton.Button2 _
                                                 , MessageBoxOptions.DefaultDesktopOnly _
                                                 )
            If nAns = Windows.Forms.DialogResult.No Then
                Me.Close()
                Exit Sub
            End If

        Catch ex As System.Exception
            '処理なし
        End Try

        '起動中のprocess数を確認
        Dim Intstop As Integer = 1
        ' The return value is treated as a process count: only exactly 1 continues, while 0, a
        ' negative value or more than 1 closes the form.
        Intstop = Process.ProcessStop("SLDWORKS")
        If Intstop > 1 Or Intstop <= 0 Then
            Call MessageBox.Show("このﾏｼﾝで複数 SolidWorksｾｸｼｮﾝが起動されています。" & ControlChars.CrLf _
                                 & "SolidWorksｾｸｼｮﾝを確認してください。" _
                                 , "SolidWorksｾｸｼｮﾝ" _
                                 , MessageBoxButtons.OK _
                                 , MessageBoxIcon.Error _
                                 )
            Me.Close()
            Exit Sub
        End If

        'ini読込み
        Try
            ' Setup.ini is looked up next to the running assembly, not in the working directory.
            AppPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
            iniFile = AppPath + "\Setup.ini"

            'ﾌｧｲﾙが存在しない場合の処理
            If Not File.Exists(iniFile) Then
                System.Windows.Forms.MessageBox.Show("iniファイルが見つかりません。ツールを再インストールして下さい" _
                                                 , "データコンパクト" _
                                                 , MessageBoxButtons.OK _
                                                 , MessageBoxIcon.Error _
                                                 )
                Me.Close()
                Exit Sub
            End If

            'iniﾌｧｲﾙ読み込み
            Dim StrPath As New System.Text.StringBuilder(1024)
            ' A missing key falls back to "C:\". The same 1024-character buffer is reused for the
            ' second key.
            GetPrivateProfileString("SizeReduce", "PreviousPath", "C:\", StrPath, StrPath.Capacity, iniFile)
            StartPath = StrPath.ToString
            GetPrivateProfileString("SizeReduce", "ExtensionIndex", "1", StrPath, StrPath.Capacity, iniFile)
            ' The string is converted implicitly to Integer, so "2" becomes 2. A non-numeric value
            ' throws and is swallowed by the Catch below, leaving Intindex at 0.
            Intindex = StrPath.ToString
            ' ExtensionRemember stores 0 for an unknown type, and 0 is not a valid 1-based
            ' FilterIndex, so it is mapped to the first filter (parts).
            If Intindex = 0 Then
                Intindex = 1
            End If

        Catch ex As Exception
            '処理なし
        End Try

        'データ選択ダイアログプロパティ設定・表示(複数ファイル選択)
        Try
            Dim openDlg As New OpenFileDialog()
            openDlg.Title = "ファイル選択"

            If StartPath = "" Then
                StartPath = "C:\"
            End If

            openDlg.InitialDirectory = StartPath
            openDlg.FileName = ""
            ' The order of the three filters (1 parts, 2 assemblies, 3 drawings) must match the
            ' numbers ExtensionRemember returns.
            openDlg.Filter = "部品 (*.prt;*.sldprt)|*.prt;*.sldprt|ｱｾﾝﾌﾞﾘ (*.asm;*.sldasm)|*.asm;*.sldasm|図面 (*.drw;*.slddrw)|*.drw;*.slddrw"
            openDlg.FilterIndex = Intindex
            openDlg.RestoreDirectory = True
            openDlg.Multiselect = True
            openDlg.ShowHelp = False
            openDlg.ShowReadOnly = False
            openDlg.ReadOnlyChecked = False

            ' Fixed-width format with no separators except the underscore, so it can be used
            ' directly in folder and file names.
            TimeStamp = Format(Now, "yyyyMMdd_HHmmss")

            'openDlg.showdialogが[開く]の場合に
            If openDlg.ShowDialog() = DialogResult.OK Then
                For Each SelectedFile As String In openDlg.FileNames

                    '選択の「接尾部」で拡張子判断
                    Extensionname = UCase(Path.GetExtension(SelectedFile))

                    If Extensionname = ".SLDPRT" Then
                        ModelType = swDocumentTypes_e.swDocPART
                    ElseIf Extensionname = ".SLDDRW" Then
                        ModelType = swDocumentTypes_e.swDocDRAWING
                    ElseIf Extensionname = ".SLDASM" Then
                        ModelType = swDocumentTypes_e.swDocASSEMBLY
                    Else
                        ' Unrecognised extensions are still passed to DataCompactEx with swDocNONE
                        ' rather than skipped.
                        ModelType = swDocumentTypes_e.swDocNONE
                    End If

                    ' BackupFolder is overwritten per file, so the message shows only the last
                    ' file's backup folder.
                    Call DataCompactEx(SelectedFile _
                                        , BackupFolder _
                                        , ModelType _
                                        , StrAllmsgOK _
                                        , StrAllmsgNG _
                                        )

                    '直近選択ﾌｫﾙﾀﾞ保存
                    InitialFolder = Path.GetDirectoryName(SelectedFile)
                    ' PreviousPath is rewritten after each file, so the ini ends up holding the
                    ' folder of the last file processed.
                    Call WritePrivateProfileString("SizeReduce", "PreviousPath", InitialFolder, iniFile)
                Next SelectedFile

            Else
                'キャンセル処理
                '直近選択ﾌｫﾙﾀﾞ保存
                Call WritePrivateProfileString("SizeReduce", "PreviousPath", StartPath, iniFile)
                openDlg.Dispose()
                Me.Close()
                Exit Sub
            End If

            openDlg.Dispose()

            'メッセージ表示
            Dim StrAllMessageOK As String = Nothing
            Dim StrAllMessageNG As String = Nothing
            ' ToArray(GetType(String)) gives a typed String array for String.Join. An empty list
            ' joins to an empty string.
            StrAllMessageOK = String.Join(vbCrLf, StrAllmsgOK.ToArray(GetType(String)))
            StrAllMessageNG = String.Join(vbCrLf, StrAllmsgNG.ToArray(GetType(String)))

            ' Three message variants: some succeeded and some failed, all succeeded, or none
            ' succeeded (only the NG list shown).
            If StrAllmsgOK.Count > 0 Then
                If StrAllmsgNG.Count > 0 Then
                    System.Windows.Forms.MessageBox.Show("*****データコンパクト済み*****" & vbCrLf _
                                                     & StrAllMessageOK & vbCrLf _
                                                     & "処理が完了しました。" & vbCrLf & vbCrLf _
                                                     & "バックアップ先： " & BackupFolder & vbCrLf & vbCrLf & vbCrLf _
                                                     & "*****データコンパクト不可能*****" & vbCrLf _
                                                     & StrAllMessageNG _
                                                     , "データコンパクト" _
                                                     , MessageBoxButtons.OK _
                                                     , MessageBoxIcon.Information _
                                                     , MessageBoxDefaultButton.Button1 _
                                                     , MessageBoxOptions.DefaultDesktopOnly _
                                                     )
                Else
                    System.Windows.Forms.MessageBox.Show("*****データコンパクト済み*****" & vbCrLf _
                                                     & StrAllMessageOK & vbCrLf _
                                                     & "処理が完了しました。" & vbCrLf & vbCrLf _
                                                     & "バックアップ先： " & BackupFolder _
                                                     , "データコンパクト" _
                                                     , MessageBoxButtons.OK _
                                                     , MessageBoxIcon.Information _
                                                     , MessageBoxDefaultButton.Button1 _
                                                     , MessageBoxOptions.DefaultDesktopOnly _
                                                     )
                End If
            Else
                System.Windows.Forms.MessageBox.Show("何も処理するデータがありませんでした。" & vbCrLf & vbCrLf _
                                                 & "*****データコンパクト不可能*****" & vbCrLf _
                                                 & StrAllMessageNG _
                                                 , "データコンパクト" _
                                                 , MessageBoxButtons.OK _
                                                 , MessageBoxIcon.Information _
                                                 , MessageBoxDefaultButton.Button1 _
                                                 , MessageBoxOptions.DefaultDesktopOnly _
                                                 )
            End If

            'Iniファイル更新
            Dim nExtensionNum As Integer = 0
            ' Uses the ModelType of the last file in the loop. For example, if that file was an
            ' assembly, 2 is stored and the next run opens on the assembly filter.
            Call ExtensionRemember(ModelType, nExtensionNum)
            Call WritePrivateProfileString("SizeReduce", "PreviousPath", InitialFolder, iniFile)
            Call WritePrivateProfileString("SizeReduce", "ExtensionIndex", nExtensionNum, iniFile)
            Me.Close()
        Catch ex As System.Exception
            '処理なし
        End Try

    End Sub

    ''' <summary>
    ''' Copies the file into a timestamped backup folder, re-saves the copy to a compare file, and
    ''' overwrites the original only when the re-save is not larger. On an exception the file goes to
    ''' the failure list.
    ''' </summary>
    Private Sub DataCompactEx(ByVal Filename As String _
                                , ByRef Result As String _
                                , ByVal ModelType As Integer _
                                , ByRef StrAllMsgOK As ArrayList _
                                , ByRef StrAllMsgNG As ArrayList _
                                )
        ' Declared outside the Try so the Catch can tell how far the work got and what to clean
        ' up.
        Dim TargetFileName As String = Nothing
        Dim CompareFileName As String = Nothing
        Dim WasReadOnly As Boolean = False
        ' Becomes True just before the original is overwritten. From that point the Catch keeps
        ' the backup copy, because the original may be damaged.
        Dim Replacing As Boolean = False
        Try
            Dim nErrors As Integer = 0
            Dim nWarnings As Integer = 0

            '拡張子判断
            Dim FolderPath As String = Path.GetDirectoryName(Filename)
            ' One backup folder per source folder per run, named after TimeStamp. Files picked
            ' from the same folder share it.
            If Not Directory.Exists(FolderPath & "\" & TimeStamp) Then
                Directory.CreateDirectory(FolderPath & "\" & TimeStamp)
            End If

            ' For example, C:\data\a.sldprt gives C:\data\<TimeStamp>\a_<TimeStamp>.sldprt here
            ' and a_<TimeStamp>_Compare.sldprt next.
            TargetFileName = FolderPath & "\" & TimeStamp & "\" & Path.GetFileNameWithoutExtension(Filename) & "_" & TimeStamp & Path.GetExtension(Filename)
            CompareFileName = FolderPath & "\" & TimeStamp & "\" & Path.GetFileNameWithoutExtension(Filename) & "_" & TimeStamp & "_Compare" & Path.GetExtension(Filename)
            ' Passed ByRef into the caller's BackupFolder for the summary message.
            Result = FolderPath & "\" & TimeStamp

            'コピーファイル2種の作成

            File.Copy(Filename, TargetFileName, True)

            '読み取り専用対応
            Dim OriginalAttributes As FileAttributes = File.GetAttributes(TargetFileName)
            ' File.Copy carries the original's read-only attribute to the copy, so it is cleared
            ' there before opening.
            If (OriginalAttributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                WasReadOnly = True
                File.SetAttributes(TargetFileName, OriginalAttributes And (Not FileAttributes.ReadOnly))
            Else
                WasReadOnly = False
            End If


            '非表示で開く
            swApp.DocumentVisible(False, ModelType)
            ' Opens the backup copy, not the original, so the original stays untouched until the
            ' size check passes.
            swModel = swApp.OpenDoc6(TargetFileName, ModelType, swOpenDocOptions_e.swOpenDocOptions_Silent, "", nErrors, nWarnings)
            swModel.SaveAs4(CompareFileName, swSaveAsVersion_e.swSaveAsCurrentVersion, swSaveAsOptions_e.swSaveAsOptions_Silent, nErrors, nWarnings)

            'サイズを比較してコンパクトに成功したかどうかを調べる
            Dim OriginalSize As Long = New FileInfo(Filename).Length
            Dim CompareSize As Long = New FileInfo(CompareFileName).Length

            'オリジナルより大きい場合
            If CompareSize > OriginalSize Then

                swApp.CloseDoc(TargetFileName)
                swApp.CloseDoc(CompareFileName)
                File.Delete(CompareFileName)
                File.Delete(TargetFileName)
                StrAllMsgNG.Add(Path.GetFileName(Filename))

            Else

                ' Only the compare file is removed here; the backup copy stays in the timestamp
                ' folder as the backup.
                swApp.CloseDoc(CompareFileName)
                File.Delete(CompareFileName)

                '読み取り専用をもとに戻す
                If WasReadOnly Then
                    ' The original's read-only flag is cleared so SaveAs4 can overwrite it. It is
                    ' set back after the save.
                    File.SetAttributes(Filename, OriginalAttributes And (Not FileAttributes.ReadOnly))
                End If

                '非表示で開く
                swModel = swApp.OpenDoc6(TargetFileName, ModelType, swOpenDocOptions_e.swOpenDocOptions_Silent, "", nErrors, nWarnings)
                Replacing = True
                swModel.SaveAs4(Filename, swSaveAsVersion_e.swSaveAsCurrentVersion, swSaveAsOptions_e.swSaveAsOptions_Silent, nErrors, nWarnings)
                StrAllMsgOK.Add(Path.GetFileName(Filename))
                ' "#,0" adds thousands separators, for example 1234567 becomes "1,234,567".
                StrAllMsgOK.Add("（サイズ： " & OriginalSize.ToString("#,0") & "Byte  ⇒  " & CompareSize.ToString("#,0") & "Byte）")
                swApp.CloseDoc(TargetFileName)
                swApp.CloseDoc(Filename)

                '読み取り専用に戻す
                If WasReadOnly Then
                    File.SetAttributes(Filename, OriginalAttributes Or (FileAttributes.ReadOnly))
                End If
            End If

            ' Restores visibility for this document type, which was turned off before opening.
            swApp.DocumentVisible(True, ModelType)
            OriginalSize = Nothing
            CompareSize = Nothing
            WasReadOnly = Nothing

            ' The backup folder goes only while no file in the whole run has succeeded, and only
            ' when it is empty.
            If StrAllMsgOK.Count = 0 Then
                If Directory.Exists(Result) AndAlso Directory.GetFileSystemEntries(Result).Length = 0 Then
                    Directory.Delete(Result, False)
                End If
            End If

        Catch ex As Exception
            ' The file's documents are closed and its copies removed, except the backup once the
            ' original's rewrite has begun. A lifted read-only flag is set back.
            If TargetFileName IsNot Nothing Then
                swApp.CloseDoc(TargetFileName)
                swApp.CloseDoc(CompareFileName)
                swApp.CloseDoc(Filename)
                If File.Exists(CompareFileName) Then File.Delete(CompareFileName)
                If Not Replacing AndAlso File.Exists(TargetFileName) Then File.Delete(TargetFileName)
            End If
            If WasReadOnly Then File.SetAttributes(Filename, File.GetAttributes(Filename) Or FileAttributes.ReadOnly)
            StrAllMsgNG.Add(Path.GetFileName(Filename))
            swApp.DocumentVisible(True, ModelType)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a document type to the dialog filter index in the same order as the filter string: part
    ''' 1, assembly 2, drawing 3, anything else 0.
    ''' </summary>
    Private Sub ExtensionRemember(ByVal ModelType As Integer, ByRef Result As Integer)

        If ModelType = swDocumentTypes_e.swDocPART Then
            Result = 1
        ElseIf ModelType = swDocumentTypes_e.swDocASSEMBLY Then
            Result = 2
        ElseIf ModelType = swDocumentTypes_e.swDocDRAWING Then
            Result = 3
        Else
            Result = 0
        End If

    End Sub
End Class
