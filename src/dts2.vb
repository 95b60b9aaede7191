''' <summary>
''' Runs the startup checks when the form loads: first the password, then the licence key. With no
''' saved password file it asks through get_pass and saves only an entry of 1 to 8 characters;
''' otherwise subs.check_pass checks the saved one. If the password step fails, the form closes
''' before any key check. The key in the key folder is checked with key_num and key_den; if it
''' fails, the user is asked once for a key, and the form closes if that key also fails.
''' </summary>
Public Class dts2
    ''' <summary>
    ''' Ends in a backslash, because paths below are built by appending "key\" directly.
    ''' </summary>
    Public main_dir As String = Application.StartupPath & "\"
    Public appname1 As String = "Data Tracking App"
    Public lbls() As String = {"Category", "Item Name", "Sub Category", "Date", "Status", "Owner", "Location", "Notes"}
    Public Const key_num As Integer = 7
    Public Const key_den As Integer = 3
    Private Sub dts2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not System.IO.File.Exists(main_dir & "key\" & "pwd.txt") Then
            ' Cleared so that closing get_pass without its button leaves it empty, and the check
            ' below refuses it.
            subs.password = ""
            get_pass.ShowDialog()
            If subs.password = "" OrElse subs.password.Length > 8 Then
                MsgBox("Password has to be 1 to 8 characters, please start application again.")
                subs.continue_status = False
            Else
                subs.save_password()
            End If
        Else
            subs.check_pass()
        End If
        If Not subs.continue_status Then
            Me.Close()
            ' Close does not stop Load, so without Return the key check would still run.
            Return
        End If
        subs.valid_key = subs.check_key(main_dir & "key\", key_num, key_den)
        If Not subs.valid_key Then
            subs.valid_key = subs.check_and_save_key(main_dir & "key\", key_num, key_den, InputBox("Enter your licence key:", appname1))
            If Not subs.valid_key Then Me.Close()
        End If
    End Sub
End Class
