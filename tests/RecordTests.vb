<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class RecordTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own random temp folder
    ''' and sees no records from other tests.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"

    Public Sub New()
        ' Uses backslashes and a trailing separator, matching how the app builds paths from
        ' main_dir.
        Forms.dts2.main_dir = dir.Replace("/", "\")
        ' Every test encrypts under the key made from "secret"; DecryptionNeedsTheSamePasswordsKey
        ' shows that the output depends on it.
        Forms.subs.CreateKey("secret")
    End Sub

    <Fact>
    Public Sub SaveRecordWritesEncryptedElementsNamedFromLabels()
        Forms.subs.create_sample_record("Tools", "Drill", "Power", "2026-01-02", "In use", "Ann", "Shed", "Blue case")
        Forms.subs.create_sample_record("Tools", "Saw", "Hand", "2026-01-03", "Stored", "Bob", "Shed")
        ' Element names follow lbls in order, with spaces made underscores, e.g. "Item Name"
        ' becomes Item_Name.
        Dim names = Forms.dts2.lbls.Select(Function(l) l.Replace(" ", "_"))
        ' Records are stored as Category/Sub Category/Item Name.xml, e.g. Tools/Power/Drill.xml.
        For Each record In {dir & "Tools/Power/Drill.xml", dir & "Tools/Hand/Saw.xml"}
            Dim doc As New XmlDocument
            doc.Load(record)
            Dim fields = doc.DocumentElement.ChildNodes.Cast(Of XmlNode)()
            Assert.Equal("Data_Tracking_App", doc.DocumentElement.Name)
            Assert.Equal(names.Take(fields.Count), fields.Select(Function(f) f.Name))
            ' No element holds the plain "Tools" or "Shed", which shows that the values are stored
            ' encrypted.
            Assert.DoesNotContain(fields, Function(f) f.InnerText = "Tools" OrElse f.InnerText = "Shed")
        Next
    End Sub

    <Fact>
    Public Sub ReadRecordGivesDecryptedAndStoredValues()
        Dim values = {"Tools", "Drill", "Power", "2026-01-02", "In use", "Ann", "Shed", "Blue case"}
        Forms.subs.create_sample_record(values(0), values(1), values(2), values(3), values(4), values(5), values(6), values(7))
        Dim plain(7) As String, stored(7) As String
        Forms.subs.read_xmlfile(dir & "Tools/Power/Drill.xml", plain, stored)
        Assert.Equal(values, plain)
        ' plain receives the decrypted values and stored the raw file text. Owner at index 5
        ' matches a fresh encryption of "Ann" only if encrypting the same text under the same key
        ' gives the same output.
        Assert.Equal(Forms.subs.SymmetricEncryption("Ann"), stored(5))
    End Sub

    <Fact>
    Public Sub DecryptionNeedsTheSamePasswordsKey()
        Dim secret = Forms.subs.SymmetricEncryption("hello")
        Assert.NotEqual("hello", secret)
        Assert.Equal("hello", Forms.subs.SymmetricDecryption(secret))
        ' After the key is replaced, the earlier ciphertext no longer decrypts to the original
        ' text.
        Forms.subs.CreateKey("other")
        Assert.NotEqual("hello", Forms.subs.SymmetricDecryption(secret))
    End Sub

    <Fact>
    Public Sub ListsFillWithSubFoldersAndMissingFilesAreCreated()
        Forms.subs.cd(Forms.dts2.main_dir & "a\")
        Forms.subs.cd(Forms.dts2.main_dir & "b\")
        Forms.subs.cf(Forms.dts2.main_dir & "a\", "f.txt")
        File.WriteAllText(dir & "a/f.txt", "kept")
        Forms.subs.cf(Forms.dts2.main_dir & "a\", "f.txt")
        Forms.subs.cd(Forms.dts2.main_dir & "a\")
        Assert.Equal("kept", File.ReadAllText(dir & "a/f.txt"))
        Dim cb As New ComboBox, lb As New ListBox
        Forms.subs.load_combobox(dir, cb)
        Forms.subs.load_listbox(dir, lb)
        Assert.Equal({"a", "b"}, cb.Items.Cast(Of String).OrderBy(Function(n) n))
        Assert.Equal({"a", "b"}, lb.Items.Cast(Of String).OrderBy(Function(n) n))
        ' With no name given, the loaders select the first entry; with a name, that entry. Folder
        ' a holds only f.txt, so both lists end up empty with index -1, which also shows that
        ' files are not listed.
        Assert.Equal(0, cb.SelectedIndex)
        Assert.Equal(0, lb.SelectedIndex)
        Forms.subs.load_combobox(dir, cb, "b")
        Forms.subs.load_listbox(dir, lb, "b")
        Assert.Equal("b", cb.SelectedItem)
        Assert.Equal("b", lb.SelectedItem)
        Forms.subs.load_combobox(dir & "a/", cb)
        Forms.subs.load_listbox(dir & "a/", lb)
        Assert.Equal(-1, cb.SelectedIndex)
        Assert.Equal(-1, lb.SelectedIndex)
    End Sub
End Class
