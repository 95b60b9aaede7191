''' <summary>
''' Drives the startup flow of dts2 and the password and key checks of subs against a random temp
''' folder. Answer fills in each modal dialog from a queue of answers, as a user would. The
''' constructor resets subs and main_dir before every test. The tests then check which files were
''' written and whether the start form ended up disposed.
''' </summary>
Public Class StartTests
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
    Private ReadOnly keys As String = dir.Replace("/", "\") & "key\"

    Public Sub New()
        Forms.subs = Nothing
        Forms.dts2.main_dir = dir.Replace("/", "\")
    End Sub

    ' Runs a call while a timer answers each dialog it opens as a user would: types the next answer into
    ' its text box, if it has one, and presses Enter.
    Private Shared Sub Answer(ByVal answers As Queue(Of String), ByVal run As Action)
        ' Tick runs on the UI thread while a modal dialog's message loop is running, so it can
        ' fill in and close that dialog.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' ToArray takes a copy, because closing dialogs changes
                                   ' OpenForms during the loop.
                                   For Each dialog In System.Windows.Forms.Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible AndAlso f.Modal).ToArray()
                                       For Each box In dialog.Controls.OfType(Of TextBox)()
                                           ' Each text box found uses up the next answer, in the
                                           ' order the dialogs open.
                                           box.Text = answers.Dequeue()
                                       Next
                                       If dialog.AcceptButton Is Nothing Then dialog.Close() Else dialog.AcceptButton.PerformClick()
                                   Next
                               End Sub
        timer.Start()
        Try
            run()
        Finally
            timer.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub FirstStartAsksPasswordThenKeyAndAnInvalidKeyEndsIt()
        ' The first answer goes to the password dialog and the second to the licence key prompt.
        Dim answers As New Queue(Of String)({"abc123", "12345000000"})
        Dim start = Forms.dts2
        Answer(answers, AddressOf start.Show)
        Assert.Empty(answers)
        Assert.True(File.Exists(dir & "key/pwd.txt"))
        Assert.False(File.Exists(dir & "key/key.txt"))
        ' Shows that the password was saved, the refused key was not saved, and the form was
        ' closed.
        Assert.True(start.IsDisposed)
    End Sub

    <Fact>
    Public Sub FirstStartKeepsNoPasswordThatLaterStartsWouldRefuse()
        ' Both entries fall outside the 1 to 8 character range.
        For Each entry In {"", "abcdefghi"}
            Dim start = Forms.dts2
            ' Forms.dts2 gives a new form after the last one was disposed, with main_dir back at
            ' its default, so it is set again.
            start.main_dir = dir.Replace("/", "\")
            Answer(New Queue(Of String)({entry}), AddressOf start.Show)
            Assert.False(File.Exists(dir & "key/pwd.txt"))
            Assert.True(start.IsDisposed)
        Next
    End Sub

    <Fact>
    Public Sub PasswordCheckPassesOnlyTheSavedPassword()
        Forms.subs.password = "abc123"
        ' An empty queue means save_password is expected to open no dialog that needs an answer.
        Answer(New Queue(Of String), AddressOf Forms.subs.save_password)
        For Each entry In {"abc123", "other", "", "abcdefghi"}
            ' Starts continue_status at the opposite of the expected value, so the assertion shows
            ' that check_pass set it.
            Forms.subs.continue_status = Not entry = "abc123"
            Answer(New Queue(Of String)({entry}), AddressOf Forms.subs.check_pass)
            Assert.Equal(entry = "abc123", Forms.subs.continue_status)
        Next
    End Sub

    <Fact>
    Public Sub LicenceKeyRefusesKeysThatDoNotFit()
        Forms.subs.cd(keys)
        ' With no key file, the check fails.
        Assert.False(Forms.subs.check_key(keys, dts2.key_num, dts2.key_den))
        File.WriteAllText(dir & "key/key.txt", "12345000000")
        Assert.False(Forms.subs.check_key(keys, dts2.key_num, dts2.key_den))
        File.Delete(dir & "key/key.txt")
        For Each entry In {"abcdefghijk", "1234", "12345000000"}
            Dim accepted As Boolean = True
            ' Letters, a key that is too short and the digits refused above are all rejected, and
            ' none of them is saved.
            Answer(New Queue(Of String), Sub() accepted = Forms.subs.check_and_save_key(keys, dts2.key_num, dts2.key_den, entry))
            Assert.False(accepted)
        Next
        Assert.False(File.Exists(dir & "key/key.txt"))
    End Sub
End Class
