''' <summary>
''' Form7's data compaction, begun the way Sub Main goes on after a passing licence check, with the
''' SLDWORKS stand-in running and a Timer answering the dialogs.
''' </summary>
Public Class Form7Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random folder under the temp path, so files, backups and the
    ''' stamp folder of one test never meet another's; Dispose deletes it again.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Setup.ini is placed beside the assembly that holds Form7, and the constructor overwrites it
    ''' for every test so each one starts from the same settings.
    ''' </summary>
    Private ReadOnly IniFile As String = Path.Combine(Path.GetDirectoryName(GetType(Form7).Assembly.Location), "Setup.ini")
    ''' <summary>
    ''' Ten bytes of text repeated 2000 times give 20000 bytes that gzip shrinks well.
    ''' </summary>
    Private ReadOnly Compressible As Byte() = Text.Encoding.ASCII.GetBytes(String.Concat(Enumerable.Repeat("part data ", 2000)))
    ''' <summary>
    ''' With a bound of 20000 the array holds 20001 bytes, which the constructor fills with random
    ''' data that gzip cannot make smaller.
    ''' </summary>
    Private ReadOnly Incompressible(20000) As Byte
    Private Session As Diagnostics.Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' Seed 7 makes the random bytes the same on every run.
        Call New Random(7).NextBytes(Incompressible)
        ' PreviousPath names a "start" subfolder that is never created, and ExtensionIndex is 2,
        ' so the tests can see whether Form7 rewrites these values (to Folder and 1) or keeps
        ' them.
        File.WriteAllText(IniFile, "[SizeReduce]" & vbCrLf & "PreviousPath=" & Folder & "/start" & vbCrLf & "ExtensionIndex=2" & vbCrLf)
        ' Starts the SLDWORKS process from the test output folder; the session test kills it to
        ' see how Form7 reacts.
        Session = Diagnostics.Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SLDWORKS"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Read-only attributes are cleared first, because Directory.Delete throws on read-only
        ' files.
        StopSession()
        For Each name As String In Directory.GetFiles(Folder, "*", SearchOption.AllDirectories)
            File.SetAttributes(name, FileAttributes.Normal)
        Next
        Directory.Delete(Folder, True)
    End Sub

    Private Sub StopSession()
        ' Returning on Nothing lets Dispose run after a test has already stopped the session.
        If Session Is Nothing Then Return
        Session.Kill()
        ' Waiting for exit ensures the process is gone before Form7 runs.
        Session.WaitForExit()
        Session = Nothing
    End Sub

    Private Function AddFile(ByVal name As String, ByVal data As Byte()) As String
        Dim fullName As String = Path.Combine(Folder, name)
        File.WriteAllBytes(fullName, data)
        Return fullName
    End Function

    ''' <summary>
    ''' Shows Form7 and answers its dialogs in turn: a DialogResult answers a message box, a String
    ''' of quoted paths picks those files in the file dialog, and Nothing cancels it. Returns the
    ''' captions of the dialogs seen.
    ''' </summary>
    Private Function Run(ByVal form As Form7, ByVal ParamArray answers() As Object) As List(Of String)
        ' A new application object is made per run, as Main does after a passing licence check.
        Ckit.swApplication = CreateObject("SldWorks.Application")
        Dim pending As New Queue(Of Object)(answers)
        Dim captions As New List(Of String)
        ' Form7 is marked as handled up front, so the timer answers only the dialogs Form7 opens,
        ' and each of them only once.
        Dim handled As New HashSet(Of Form) From {form}
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    ' The list is copied first because answering a dialog can close it and change
                    ' OpenForms during the loop.
                    For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToList()
                        If Not handled.Add(dialog) Then Continue For
                        captions.Add(dialog.Text)
                        ' Once the answers run out, any further dialog gets Cancel, so nothing
                        ' hangs; its caption is still recorded and then fails the caption check.
                        Dim answer As Object = If(pending.Count > 0, pending.Dequeue(), DialogResult.Cancel)
                        If TypeOf answer Is DialogResult Then
                            ' Setting DialogResult on a modal form closes it and makes ShowDialog
                            ' return that value.
                            dialog.DialogResult = answer
                        ElseIf answer Is Nothing Then
                            Find(Of Button)(dialog, "Cancel").PerformClick()
                        Else
                            ' The only ComboBox with empty text receives the quoted paths, and
                            ' Open then accepts them.
                            Find(Of ComboBox)(dialog, "").Text = answer
                            Find(Of Button)(dialog, "Open").PerformClick()
                        End If
                    Next
                End Sub
            timer.Start()
            ' ShowDialog blocks, but the Windows Forms Timer ticks on the same message loop, so
            ' the handler still runs while Form7 and its dialogs are modal.
            form.ShowDialog()
        End Using
        Return captions
    End Function

    ''' <summary>
    ''' Searches depth first below parent, without testing parent itself, and returns the first
    ''' control matching both the type and the exact text, else Nothing.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(ByVal parent As Control, ByVal text As String) As T
        For Each child As Control In parent.Controls
            If TypeOf child Is T AndAlso child.Text = text Then Return child
            Dim found As T = Find(Of T)(child, text)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub CompactsWhatShrinksKeepsABackupAndRemembersTheFolder()
        Dim partA As String = AddFile("a.sldprt", Compressible)
        Dim partB As String = AddFile("b.sldprt", Incompressible)
        Dim form As New Form7

        ' The answers are Yes to the first message, both files quoted in the file dialog, and OK
        ' to the closing message.
        Dim captions = Run(form, DialogResult.Yes, """" & partA & """ """ & partB & """", DialogResult.OK)

        Assert.Equal({"データコンパクト", "ファイル選択", "データコンパクト"}, captions)
        ' Only the first OK entry is checked; the read-only test shows one file can leave two
        ' entries.
        Assert.Equal({"a.sldprt"}, form.StrAllmsgOK.Cast(Of String).Take(1))
        Assert.Equal({"b.sldprt"}, form.StrAllmsgNG.Cast(Of String))
        Assert.True(New FileInfo(partA).Length < Compressible.Length)
        Assert.Equal(Incompressible, File.ReadAllBytes(partB))
        ' Exactly one subfolder is expected, and its name is also added to the backup's name:
        ' a.sldprt becomes stamp\a_stamp.sldprt.
        Dim stamp As String = Path.GetFileName(Directory.GetDirectories(Folder).Single())
        Dim backup As String = Path.Combine(Folder, stamp, "a_" & stamp & ".sldprt")
        ' Only the file that shrank has a backup.
        Assert.Equal({backup}, Directory.GetFiles(Path.Combine(Folder, stamp)))
        Assert.Equal(Compressible, File.ReadAllBytes(backup))
        Dim ini = File.ReadAllLines(IniFile)
        Assert.Contains("PreviousPath=" & Folder, ini)
        Assert.Contains("ExtensionIndex=1", ini)
    End Sub

#Region "Error paths that Form7 checks"

    <Fact>
    Public Sub AnsweringNoStopsBeforeTheSessionCheck()
        Dim before As String = File.ReadAllText(IniFile)

        ' Answering No ends the run after the first message and leaves the ini untouched.
        Assert.Equal({"データコンパクト"}, Run(New Form7, DialogResult.No))
        Assert.Equal(before, File.ReadAllText(IniFile))
    End Sub

    <Fact>
    Public Sub NoSessionShowsTheSessionMessageAndWritesNothing()
        ' With SLDWORKS killed, Yes leads to the session message instead of the file dialog.
        StopSession()
        Dim before As String = File.ReadAllText(IniFile)

        Assert.Equal({"データコンパクト", "SolidWorksｾｸｼｮﾝ"}, Run(New Form7, DialogResult.Yes, DialogResult.OK))
        Assert.Equal(before, File.ReadAllText(IniFile))
    End Sub

    <Fact>
    Public Sub CancelKeepsTheStartFolder()
        Assert.Equal({"データコンパクト", "ファイル選択"}, Run(New Form7, DialogResult.Yes, Nothing))
        Assert.Contains("PreviousPath=" & Folder & "/start", File.ReadAllLines(IniFile))
    End Sub

    <Fact>
    Public Sub ReadOnlyOriginalStaysReadOnlyWhenCompacted()
        Dim part As String = AddFile("a.sldprt", Compressible)
        File.SetAttributes(part, FileAttributes.ReadOnly)
        Dim form As New Form7

        Run(form, DialogResult.Yes, """" & part & """", DialogResult.OK)

        ' A single compacted file is expected to leave two OK entries.
        Assert.Equal(2, form.StrAllmsgOK.Count)
        Assert.True(New FileInfo(part).Length < Compressible.Length)
        Assert.True(File.GetAttributes(part).HasFlag(FileAttributes.ReadOnly))
    End Sub

    <Fact>
    Public Sub FileThatDoesNotOpenIsReportedAndLeavesNoCopy()
        ' The .prt name is expected not to open, so nothing is copied or rewritten.
        Dim part As String = AddFile("a.prt", Compressible)
        Dim form As New Form7

        Run(form, DialogResult.Yes, """" & part & """", DialogResult.OK)

        Assert.Empty(form.StrAllmsgOK)
        Assert.Equal({"a.prt"}, form.StrAllmsgNG.Cast(Of String))
        Assert.Equal({part}, Directory.GetFiles(Folder, "*", SearchOption.AllDirectories))
        Assert.Equal(Compressible, File.ReadAllBytes(part))
    End Sub

    <Fact>
    Public Sub LockedOriginalIsReportedKeepsItsBackupAndIsClosed()
        Dim part As String = AddFile("a.sldprt", Compressible)
        File.SetAttributes(part, FileAttributes.ReadOnly)
        Dim form As New Form7

        ' FileShare.Read lets the original be read for its backup but blocks writing it back; the
        ' stream closes only after the run.
        Using New FileStream(part, FileMode.Open, FileAccess.Read, FileShare.Read)
            Run(form, DialogResult.Yes, """" & part & """", DialogResult.OK)
        End Using

        Assert.Empty(form.StrAllmsgOK)
        Assert.Equal({"a.sldprt"}, form.StrAllmsgNG.Cast(Of String))
        Dim backup As String = Directory.GetFiles(Folder, "a_*", SearchOption.AllDirectories).Single()
        Assert.Equal(Compressible, File.ReadAllBytes(backup))
        Assert.True(File.GetAttributes(part).HasFlag(FileAttributes.ReadOnly))
        ' No active document means Form7 closed the file after the failed save.
        Assert.Null(form.swApp.ActiveDoc)
    End Sub

#End Region

End Class
