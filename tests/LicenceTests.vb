''' <summary>
''' The start, the licence check and the countdown notice. The licence stand-in always refuses. Each
''' test begins without the program key.
''' </summary>
Public Class LicenceTests

    ''' <summary>
    ''' Values "01" to "04" are kept under this current-user key.
    ''' </summary>
    Private Const ProgramKey As String = "Software\CKIT\BTKIT0010100SWCK2010"

    Public Sub New()
        ' False makes the delete a no-op when the key is absent.
        Registry.CurrentUser.DeleteSubKeyTree(ProgramKey, False)
    End Sub

    ''' <summary>
    ''' The key must already exist, so each caller first runs LicCheck or Main.
    ''' </summary>
    Private Shared Function Value(ByVal name As String) As String
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(ProgramKey)
            Return key.GetValue(name)
        End Using
    End Function

    <Fact>
    Public Sub StartEndsAfterTheRefusedFirstCheck()
        Ckit.swApplication = Nothing

        ' A refused check ends Main before any application object or form, yet values 01, 02 and
        ' 03 are still written.
        Ckit.Main()

        Assert.Null(Ckit.swApplication)
        Assert.Empty(Application.OpenForms)
        Assert.Equal("Colection Kit", Value("02"))
        Assert.True(IsDate(Value("01")))
        Assert.True(IsDate(Value("03")))
    End Sub

    <Fact>
    Public Sub UnparsableLastCheckTimeRefuses()
        LicCheck(False)
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(ProgramKey, True)
            ' A broken time and a changed name make the next check refuse and rewrite both.
            key.SetValue("01", "not a time")
            key.SetValue("02", "Collection Kit")
        End Using

        Assert.False(LicCheck(False))
        Assert.Equal("Colection Kit", Value("02"))
        Assert.True(IsDate(Value("01")))
    End Sub

    <Theory>
    <InlineData(True, "1")>
    <InlineData(False, "0")>
    Public Sub NoticeOkRecordsTheTimeAndTheBox(ByVal ticked As Boolean, ByVal expected As String)
        LicCheck(False)
        Dim notice As New FTimeCheck
        ' The handler ticks or clears the box and clicks OK once the notice is up, which closes
        ' it.
        AddHandler notice.Shown,
            Sub()
                notice.Ck_KeIZoku.Checked = ticked
                notice.Button1.PerformClick()
            End Sub

        notice.ShowDialog()

        Assert.False(notice.Visible)
        Assert.Equal(expected, Value("04"))
        ' Value 03 must hold the time of the click, within one minute.
        Assert.InRange(Now - CDate(Value("03")), TimeSpan.Zero, TimeSpan.FromMinutes(1))
    End Sub

End Class
