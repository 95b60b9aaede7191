Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic
''' <summary>
''' Provides shared helpers for a forms program: creating folders and files, filling list controls
''' with folder names, DES encryption of strings with a key derived from a password, password and
''' key-file checks, and writing and reading encrypted XML records. CreateKey must run before
''' SymmetricEncryption or SymmetricDecryption, because both read the Key and iv fields. check_pass
''' and save_password call CreateKey, so after a successful check_pass the instance is ready to
''' encrypt and decrypt. create_sample_record writes one encrypted element per label, and
''' read_xmlfile walks those elements back in the same order, decrypting each. check_pass leaves its
''' result in continue_status for the caller to read.
''' </summary>
Public Class subs
    Public password As String
    ''' <summary>
    ''' Eight-byte DES key, filled in place by CreateKey from the password hash; encryption and
    ''' decryption both read it.
    ''' </summary>
    Public Key(7) As Byte
    ''' <summary>
    ''' Fixed eight-byte initialization vector matching the DES block size, so the same key and text
    ''' always give the same ciphertext.
    ''' </summary>
    Public iv() As Byte = {&H23, &H75, &H21, &HAA, &H44, &H36, &H33, &HAB}
    ''' <summary>
    ''' Set by check_pass: False after an empty, too long or wrong password, and True only after a
    ''' match.
    ''' </summary>
    Public continue_status As Boolean = True
    Public valid_key As Boolean = False
    Sub test_code()
    End Sub
    Sub cf(ByVal dir As String, ByVal fname As String)
        ' dir is joined directly to fname, so dir must end with a path separator. Close releases
        ' the handle that File.Create returns, so later writers can open the file.
        If Not (File.Exists(dir & fname)) Then
            File.Create(dir & fname).Close()
        End If
    End Sub
    Sub cd(ByVal dir As String)
        ' CreateDirectory also creates any missing parent folders.
        If Not (Directory.Exists(dir)) Then
            Directory.CreateDirectory(dir)
        End If
    End Sub
    ''' <summary>
    ''' Lists only the immediate subfolders of subdir, by their last name component; for example,
    ''' C:\data\alpha gives alpha, and files are ignored. The first entry is selected when any
    ''' exist.
    ''' </summary>
    Sub load_combobox(ByVal subdir As String, ByRef cb As ComboBox)
        'fills io box with defined directories
        cb.Items.Clear()
        Dim subdir_name As String
        For Each subdir_name In Directory.GetDirectories(subdir)
            Dim dirname As New DirectoryInfo(subdir_name)
            cb.Items.Add(dirname.Name)
        Next
        If cb.Items.Count > 0 Then cb.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Same as the ComboBox version, for a ListBox.
    ''' </summary>
    Sub load_listbox(ByVal subdir As String, ByRef cb As ListBox)
        'fills io box with defined directories
        cb.Items.Clear()
        Dim subdir_name As String
        For Each subdir_name In Directory.GetDirectories(subdir)
            Dim dirname As New DirectoryInfo(subdir_name)
            cb.Items.Add(dirname.Name)
        Next
        If cb.Items.Count > 0 Then cb.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Instead of selecting the first entry, selects the entry equal to selitem, so a previous
    ''' choice can be restored after the list is refilled.
    ''' </summary>
    Sub load_combobox(ByVal subdir As String, ByRef cb As ComboBox, ByVal selitem As String)
        'fills io box with defined directories
        cb.Items.Clear()
        Dim subdir_name As String
        For Each subdir_name In Directory.GetDirectories(subdir)
            Dim dirname As New DirectoryInfo(subdir_name)
            cb.Items.Add(dirname.Name)
        Next
        cb.SelectedItem = selitem
    End Sub
    Sub load_listbox(ByVal subdir As String, ByRef cb As ListBox, ByVal selitem As String)
        'fills io box with defined directories
        cb.Items.Clear()
        Dim subdir_name As String
        For Each subdir_name In Directory.GetDirectories(subdir)
            Dim dirname As New DirectoryInfo(subdir_name)
            cb.Items.Add(dirname.Name)
        Next
        cb.SelectedItem = selitem
    End Sub
    ''' <summary>
    ''' Derives the eight-byte key in three steps. The ASCII bytes of strKey are copied into an
    ''' eight-byte buffer, and that buffer is hashed with SHA-1. The first 8 of the 20 hash bytes
    ''' then become Key. Because the buffer has eight slots, strKey must be at most eight
    ''' characters; check_pass enforces this before calling here.
    ''' </summary>
    Sub CreateKey(ByVal strKey As String)
        Dim arrbKey(7) As Byte
        Dim arrbHash() As Byte
        Dim sc As New ASCIIEncoding
        Dim hc As New SHA1CryptoServiceProvider
        sc.GetBytes(strKey, 0, strKey.Length, arrbKey, 0)
        arrbHash = hc.ComputeHash(arrbKey)
        Dim i As Integer = 0
        While i <= 7
            Me.Key(i) = arrbHash(i)
            i += 1
        End While
    End Sub
    ''' <summary>
    ''' Encrypts str with DES in its default CBC mode, using Key and iv. The text goes through a
    ''' StreamWriter (UTF-8) into a CryptoStream over memory, and the ciphertext is returned as
    ''' Base64. Any exception is written to the console and yields String.Empty.
    ''' </summary>
    Function SymmetricEncryption(ByVal str As String) As String
        Try
            Dim memory As MemoryStream
            Dim encrypt_des As New DESCryptoServiceProvider
            memory = New MemoryStream
            Dim crypto As CryptoStream = New CryptoStream(memory, encrypt_des.CreateEncryptor(Me.Key, Me.iv), CryptoStreamMode.Write)
            Dim stream As New StreamWriter(crypto)
            stream.Write(str)
            ' Closing the writer flushes it and closes the CryptoStream, which writes the final
            ' padded block; reading memory before this would miss that block. MemoryStream.ToArray
            ' still works after the stream is closed.
            stream.Close()
            crypto.Close()
            Return Convert.ToBase64String(memory.ToArray)
        Catch exc As Exception
            Console.WriteLine(exc.ToString())
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Reverses SymmetricEncryption: it Base64-decodes str, decrypts with the same Key and iv, and
    ''' reads the UTF-8 text. A wrong key, bad padding or malformed Base64 is caught, logged to the
    ''' console and returned as String.Empty.
    ''' </summary>
    Function SymmetricDecryption(ByVal str As String) As String
        Try
            Dim buffer As Byte() = Convert.FromBase64String(str)
            Dim memory As New MemoryStream(buffer)
            Dim decrypt_des As New DESCryptoServiceProvider
            Dim crypto As New CryptoStream(memory, decrypt_des.CreateDecryptor(Me.Key, Me.iv), System.Security.Cryptography.CryptoStreamMode.Read)
            Dim stream As New StreamReader(crypto)
            Dim to_plain_text As String = stream.ReadToEnd()
            stream.Close()
            Return to_plain_text
        Catch exc As Exception
            Console.WriteLine(exc.ToString())
            Return String.Empty
        End Try

    End Function
    ''' <summary>
    ''' Loads filename and, for each child of the root in document order, stores the decrypted text
    ''' in obj_list(i) and the raw Base64 text in obj_list_as_stored(i). Both arrays must already be
    ''' sized to at least the child count. For a file from the eight-value create_sample_record that
    ''' count is 8, with indexes 0 to 7 matching lbls(0) to lbls(7).
    ''' </summary>
    Sub read_xmlfile(ByVal filename As String, ByRef obj_list() As String, ByRef obj_list_as_stored() As String)
        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(filename)
        Dim xmlRoot As XmlNode = xmlDoc.DocumentElement
        Dim i As Integer
        For i = 0 To xmlRoot.ChildNodes.Count - 1
            obj_list(i) = SymmetricDecryption(xmlRoot.ChildNodes.Item(i).InnerText)
            obj_list_as_stored(i) = xmlRoot.ChildNodes.Item(i).InnerText
        Next
    End Sub
    Sub check_pass()

        ' Cleared first so that, if password is still empty after the get_pass dialog closes, the
        ' run stops.
        password = ""
        get_pass.ShowDialog()
        If password = "" Then
            MsgBox("No password Entered, please start application again.")
            continue_status = False
        ElseIf password.Length > 8 Then
            MsgBox("Password has to be less than 8 characters, please start application again.")
            continue_status = False
        Else
            ' The first line of key\pwd.txt under dts2.main_dir holds the Base64 of the key that
            ' save_password derived.
            Dim fs As New FileStream(dts2.main_dir & "key\" & "pwd.txt", FileMode.Open, FileAccess.Read)
            Dim sr As New StreamReader(fs)
            sr.BaseStream.Seek(0, SeekOrigin.Begin)
            Dim pass_key As String
            pass_key = sr.ReadLine
            sr.Close()
            fs.Close()
            CreateKey(password)
            ' The password is accepted when the Base64 of the freshly derived Key equals the
            ' stored line; on a match, Key stays set for later encryption and decryption.
            If pass_key <> Convert.ToBase64String(Key) Then
                MsgBox("Incorrect Password, Application Terminating")
                continue_status = False
            Else
                continue_status = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Creates the key folder if needed, derives Key from password and stores its Base64 form as
    ''' the line that check_pass compares against. password must already be set and be at most eight
    ''' characters.
    ''' </summary>
    Sub save_password()
        cd(dts2.main_dir & "key\")
        Dim fs As New FileStream(dts2.main_dir & "key\" & "pwd.txt", FileMode.OpenOrCreate, FileAccess.Write)
        Dim sr As New StreamWriter(fs)
        CreateKey(password)
        sr.WriteLine(Convert.ToBase64String(Key))
        sr.Close()
        fs.Close()
        MsgBox("Your password has been set to: " & password & ". Please write it in a safe place. Application will prompt for password upon startup.")
    End Sub
    ''' <summary>
    ''' Validates the 11-character code stored as the first line of subdirkey &amp; "key.txt". The
    ''' first five digits (ss) times key_num divided by key_den, converted to Integer, must equal
    ''' the last six digits (se). For example, with key_num 2 and key_den 1, 12345024690 gives ss
    ''' 12345, se 24690 and scalar 24690, so the result is True. A missing file, or a line that is
    ''' not 11 numeric characters, gives False.
    ''' </summary>
    Function check_key(ByVal subdirkey, ByVal key_num, ByVal key_den)
        'check if key file exists
        If IO.File.Exists(subdirkey & "key.txt") Then

            'read key title into string
            Dim fs As New System.IO.FileStream(subdirkey & "key.txt", System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Dim Reader As New System.IO.StreamReader(fs)
            Reader.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)
            Dim flient_num As String = Reader.ReadLine
            Reader.Close()
            fs.Close()

            'calculate key value from key num and key den
            If IsNumeric(flient_num) And flient_num.Length = 11 Then
                Dim ss As Integer = (flient_num.Substring(0, 5))
                Dim se As Integer = CInt(flient_num.Substring(5, 6))
                ' The division yields a Double, and assigning it to Integer rounds to the nearest
                ' even whole number at .5. For example, 12345 * 1 / 2 = 6172.5 becomes 6172, so
                ' only a se of 6172 matches.
                Dim scalar As Integer = ss * key_num / key_den
                If se = scalar Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Applies the same five-digit and six-digit rule as check_key to input_key, showing a message
    ''' either way. A valid code is written to key.txt only if that file does not exist yet. If the
    ''' file already exists it is left unchanged and True is still returned, so check_key keeps
    ''' reading the older line.
    ''' </summary>
    Function check_and_save_key(ByVal subdirkey, ByVal key_num, ByVal key_den, ByVal input_key)
        Dim flient_num As String = CStr(input_key)
        'calculate key value from key num and key den
        If IsNumeric(flient_num) And flient_num.Length = 11 Then
            Dim ss As Integer = CInt(flient_num.Substring(0, 5))
            Dim se As Integer = CInt(flient_num.Substring(5, 6))
            Dim scalar As Integer = ss * key_num / key_den
            If se <> scalar Then
                MsgBox("Invalid key. Try again.")
                Return False
            Else
                'save key to file
                If Not IO.File.Exists(subdirkey & "key.txt") Then
                    Dim fs As New System.IO.FileStream(subdirkey & "key.txt", System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write)
                    Dim Writer As New System.IO.StreamWriter(fs)
                    'save key
                    Writer.WriteLine(flient_num)
                    Writer.Close()
                    fs.Close()
                End If
                MsgBox("Key accepted")
                Return True
            End If
        Else
            MsgBox("Invalid key. Try again.")
            Return False

        End If
    End Function
    'end of key control

    Sub create_sample_record(ByVal val1, ByVal val2, ByVal val3, ByVal val4, ByVal val5, ByVal val6, ByVal val7, ByVal val8)
        ' Writes one record to main_dir\val1\val3\val2.xml, creating the folders first and
        ' replacing any file already there. The root element is named from dts2.appname1. Each
        ' value goes, Base64-encrypted with the current Key, into an element named from lbls(0) to
        ' lbls(7) in that order. Spaces become underscores because XML element names cannot
        ' contain them.
        cd(dts2.main_dir & val1 & "\" & val3 & "\")
        Dim dir_str As String = dts2.main_dir & val1 & "\" & val3 & "\" & val2 & ".xml"
        Dim wfile As XmlTextWriter = New XmlTextWriter(dir_str, Nothing)
        With wfile
            .Formatting = Formatting.Indented
            .WriteStartDocument()
            .WriteStartElement(Replace(dts2.appname1, " ", "_"))
            .WriteStartElement(Replace(dts2.lbls(0), " ", "_"))
            .WriteString(SymmetricEncryption(CStr(val1)))
            .WriteEndElement()
            .WriteStartElement(Replace(dts2.lbls(1), " ", "_"))
            .WriteString(SymmetricEncryption(CStr(val2)))
            .WriteEndElement()
            .WriteStartElement(Replace(dts2.lbls(2), " ", "_"))
            .WriteString(SymmetricEncryption(CStr(val3)))
            .WriteEndElement()
            .WriteStartElement(Replace(dts2.lbls(3), " ", "_"))
            .WriteString(SymmetricEncryption(CStr(val4)))
            .WriteEndElement()
            .WriteStartElement(Replace(dts2.lbls(4), " ", "_"))
            .WriteString(SymmetricEncryption(CStr(val5)))
            .WriteEndElement()
            .WriteStartElement(Replace(dts2.lbls(5), " ", "_"))
            .WriteString(SymmetricEncryption(CStr(val6)))
            .WriteEndElement()
            .WriteStartElement(Replace(dts2.lbls(6), " ", "_"))
            .WriteString(SymmetricEncryption(CStr(val7)))
            .WriteEndElement()
            .WriteStartElement(Replace(dts2.lbls(7), " ", "_"))
            .WriteString(SymmetricEncryption(CStr(val8)))
            .WriteEndElement()
            .WriteEndElement()
            .WriteEndDocument()
            .Close()
        End With
    End Sub
    Sub create_sample_record(ByVal val1, ByVal val2, ByVal val3, ByVal val4, ByVal val5, ByVal val6, ByVal val7)
        ' Seven-value form with the same layout, using elements lbls(0) to lbls(6), so
        ' read_xmlfile finds seven children in these files.
        cd(dts2.main_dir & val1 & "\" & val3 & "\")
        Dim dir_str As String = dts2.main_dir & val1 & "\" & val3 & "\" & val2 & ".xml"
        Dim wfile As XmlTextWriter = New XmlTextWriter(dir_str, Nothing)
        With wfile
            .Formatting = Formatting.Indented
            .WriteStartDocument()
            .WriteStartElement(Replace(dts2.appname1, " ", "_"))
            .WriteStartElement(Replace(dts2.lbls(0), " ", "_"))
            .WriteString(SymmetricEncryption(CStr(val1)))
            .WriteEndElement()
            .WriteStartElement(Replace(dts2.lbls(1), " ", "_"))
            .WriteString(SymmetricEncryption(CStr(val2)))
            .WriteEndElement()
            .WriteStartElement(Replace(dts2.lbls(2), " ", "_"))
            .WriteString(SymmetricEncryption(CStr(val3)))
            .WriteEndElement()
            .WriteStartElement(Replace(dts2.lbls(3), " ", "_"))
            .WriteString(SymmetricEncryption(CStr(val4)))
            .WriteEndElement()
            .WriteStartElement(Replace(dts2.lbls(4), " ", "_"))
            .WriteString(SymmetricEncryption(CStr(val5)))
            .WriteEndElement()
            .WriteStartElement(Replace(dts2.lbls(5), " ", "_"))
            .WriteString(SymmetricEncryption(CStr(val6)))
            .WriteEndElement()
            .WriteStartElement(Replace(dts2.lbls(6), " ", "_"))
            .WriteString(SymmetricEncryption(CStr(val7)))
            .WriteEndElement()
            .WriteEndElement()
            .WriteEndDocument()
            .Close()
        End With
    End Sub
End Class
