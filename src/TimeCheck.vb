' Keeps per-user registry state for a license gate. The FTimeCheck button stores the current time
' in value "03" and a checkbox flag in "04". LicCheck compares the time in value "01" with now,
' calls external functions in btm64si.dll, and records its outcome as the text of value "02".
' Because its Finally block always rewrites "01", each call sets the reference time for the next
' one. NeedShowCountDown uses value "03" to decide whether the countdown dialog runs again.
Imports Microsoft.Win32
Imports System.Windows.Forms

'残り日数を表示するためのフォーム
Public Class FTimeCheck

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' The key is opened writable and assumed to exist already.
        Dim oKey As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
        ' Written in the same fixed "yyyy/MM/dd HH:mm:ss" format that LicCheck later parses with
        ' CDate.
        oKey.SetValue("03", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
        If Ck_KeIZoku.Checked Then
            oKey.SetValue("04", "1")
        Else
            oKey.SetValue("04", "0")
        End If
        Me.Close()
    End Sub

End Class

Module MTimeCheck

    ' プログラムＩＤ
    Public Const PROGRAM_ID As String = "BTKIT0010100SWCK2010"

    ''' <summary>
    ''' External functions whose results are used only as Boolean pass or fail.
    ''' </summary>
    Private Declare Ansi Function sShowCountDownDialog Lib "btm64si.dll" (ByRef szProgramID As String, ByRef sMode As String) As Boolean

    Private Declare Ansi Function swRegularLicenseCheck2 Lib "btm64si.dll" (ByRef szProgramID As String) As Boolean

    Private Declare Ansi Function sEnviromentInitialize Lib "btm64si.dll" (ByRef szProgramID As String, ByRef szTrialOnly As String, ByRef szTarget As String, ByRef szUseDay As String) As Boolean

    '初期のレジストリの有効期限を設定　2010年3月1日
    Public ReadOnly DefautDate As DateTime = CDate("2010/03/01")


    ''' <summary>
    ''' [関  数]    LicCheck
    ''' [機  能]    ライセンス認証
    ''' [備  考]
    ''' </summary>
    ''' <param name="isBootSequence">
    ''' isBootSequence           I   : コマンドラインで指定する場合にTrue
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LicCheck(ByVal isBootSequence As Boolean) As Boolean

        Dim sLastChkDate As String       ' チェック日付
        Dim sUseKitName As String        ' 購入しているソフト名 SW or CKIT
        Dim sNextPageDate As String       ' 次回購入ページしたログイン日付

        'レジストリの有効期限チェック  2010/3/1

        Dim oKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            ' On the first run the key does not exist; it is created and seeded, and the 30-second
            ' check is skipped.
            oKey = Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
            If oKey Is Nothing Then

                oKey = Registry.CurrentUser.CreateSubKey("Software\CKIT\BTKIT0010100SWCK2010")
                oKey.SetValue("01", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                oKey.SetValue("02", "Collection Kit")
                '次回のログイン日付
                oKey.SetValue("03", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                ' The fallback date is used on first run, so the countdown check sees a span of at
                ' least a day whenever the clock is later than that date.
                sNextPageDate = DefautDate

            Else
                ' 項目１：前回のロック時間
                sLastChkDate = oKey.GetValue("01", DefautDate)
                ' 項目２：有効ソフトの種類 SWVersion
                sUseKitName = oKey.GetValue("02", "Colection Kit")
                '項目３　次回ログイン日付
                sNextPageDate = oKey.GetValue("03", DefautDate)

                '現在デートとレジストリに保存された時間を比較する。
                Dim LockTime As DateTime
                Dim wkSpan As TimeSpan
                LockTime = CDate(sLastChkDate)
                '現在時間と、前回ロック時間の差を求める
                wkSpan = CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")) - LockTime

                Dim Bcheck As Boolean = False
                ' The interval check applies only on a boot-sequence call while value "02" holds
                ' the "Colection Kit" spelling, and only for a non-negative span.
                If isBootSequence = True And sUseKitName = "Colection Kit" Then
                    If wkSpan.TotalSeconds >= 0.0 Then
                        Bcheck = True
                    End If
                End If

                If Bcheck = True Then
                    ' A repeat call within 30 seconds is refused. Because Finally rewrites "01"
                    ' each time, closely spaced calls keep refreshing the window.
                    If (wkSpan.TotalSeconds <= 30.0) Then
                        LicCheck = False
                        Exit Function
                    End If
                End If
            End If

            ' 環境の初期化
            Dim res As Boolean

            ' A False result marks value "02" with the "Colection Kit" spelling and fails. Every
            ' failure path below does the same.
            res = sEnviromentInitialize(PROGRAM_ID, "0", "SW2020/SW2021/SW2022", "30")
            If res = False Then

                oKey.SetValue("02", "Colection Kit")
                LicCheck = False
                Exit Function

            End If
            ' ライセンスチェック
            res = swRegularLicenseCheck2(PROGRAM_ID)
            If res = False Then
                oKey.SetValue("02", "Colection Kit")
                LicCheck = False

                Exit Function
            End If

            ' 通過

            My.Computer.FileSystem.CreateDirectory("c:\Pririmex_SWUtility")

            ' The success path stores the "Collection Kit" spelling, which the interval check
            ' above does not match.
            oKey.SetValue("02", "Collection Kit")

            ' If the countdown dialog already ran on the current calendar day, the check passes
            ' without it.
            If NeedShowCountDown(CDate(sNextPageDate)) = False Then

                LicCheck = True
                Exit Function
            End If

            ' Value "03" is stamped before the dialog is shown, so it will not run again on the
            ' same day. The dialog's result becomes the result of the check.
            oKey.SetValue("03", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
            LicCheck = sShowCountDownDialog(PROGRAM_ID, "0")

        Catch

            ' The key is reopened here because oKey may still be Nothing when the exception was
            ' thrown.
            Dim oKey1 As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
            If oKey1 IsNot Nothing Then
                oKey1.SetValue("02", "Colection Kit")
            End If
            LicCheck = False
        Finally
            ' ログイン終了時間チェック
            Dim oReadCurr As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
            If oReadCurr IsNot Nothing Then
                oReadCurr.SetValue("01", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
            End If
        End Try

    End Function


    ''' <summary>
    ''' [関 数]    NeedShowCountDown
    ''' [機 能]    段階認証ダイアログ表示処理
    ''' [備 考]
    ''' </summary>
    ''' <param name="lastCheckdate">
    ''' lastCheckDate           I   : ダイアログの最終表示日付
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function NeedShowCountDown(ByVal lastCheckdate As DateTime) As Boolean
        Dim span As TimeSpan

        ' Measures from midnight of the stored day. For example, shown at 15:00 and checked at
        ' 09:00 the next day gives 18 hours, so Days is 0 and the result is False; the same check
        ' at 15:00 the next day gives 24 hours, Days is 1 and the result is True.
        span = CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")) - lastCheckdate.Date

        Return (span.Days > 0)

    End Function

End Module
