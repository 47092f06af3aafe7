''' <summary>
''' Exercises the RegKey calls against real keys under HKEY_CURRENT_USER, with each test writing
''' beneath its own uniquely named key and Dispose removing that whole tree. Values are written with
''' SaveRegistry and read back through the Registry class or through GetRegistry, GetValues and
''' GetSubKeys. The last test covers the failure cases: missing values and keys, a Nothing value,
''' and a key that cannot be created.
''' </summary>
Public Class RegKeyTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the 32-hex-digit GUID gives every test a
    ''' separate key.
    ''' </summary>
    Private ReadOnly Key As String = "Software\CalviDorTests" & Guid.NewGuid().ToString("N")

    Public Sub Dispose() Implements IDisposable.Dispose
        ' False lets Dispose succeed when a test never created the key.
        Registry.CurrentUser.DeleteSubKeyTree(Key, False)
    End Sub

    Private Function Names(ByVal Values As String()) As String()
        ' Lowercased and sorted so that comparisons ignore the case and order in which names come
        ' back.
        Return Values.Select(Function(v) v.ToLowerInvariant()).OrderBy(Function(v) v).ToArray()
    End Function

    <Fact>
    Public Sub SaveRegistryCreatesMissingKeysAndWritesValue()
        SaveRegistry(RegistryHive.CurrentUser, Key & "\Outer\Inner", "Name", "Alpha", False)
        Using Written = Registry.CurrentUser.OpenSubKey(Key & "\Outer\Inner")
            Assert.Equal("Alpha", Written.GetValue("Name"))
        End Using
    End Sub

    <Fact>
    Public Sub GetRegistryReadsValueAsTextOrDefault()
        SaveRegistry(RegistryHive.CurrentUser, Key, "Count", 5, False)
        ' The integer 5 comes back as the text "5", while a missing value and a missing key both
        ' yield the default.
        Assert.Equal("5", GetRegistry(RegistryHive.CurrentUser, Key, "Count", "none", False))
        Assert.Equal("none", GetRegistry(RegistryHive.CurrentUser, Key, "Missing", "none", False))
        Assert.Equal("none", GetRegistry(RegistryHive.CurrentUser, Key & "\Missing", "Count", "none", False))
    End Sub

    <Fact>
    Public Sub DeleteKeyRemovesOneValue()
        SaveRegistry(RegistryHive.CurrentUser, Key, "Gone", "x", False)
        SaveRegistry(RegistryHive.CurrentUser, Key, "Kept", "y", False)
        DeleteKey(RegistryHive.CurrentUser, Key, "Gone", False)
        Assert.Equal({"Kept"}, GetValues(RegistryHive.CurrentUser, Key, False))
    End Sub

    <Fact>
    Public Sub GetSubKeysListsSubkeyNames()
        SaveRegistry(RegistryHive.CurrentUser, Key & "\One", "Name", "x", False)
        SaveRegistry(RegistryHive.CurrentUser, Key & "\Two", "Name", "x", False)
        Assert.Equal({"one", "two"}, Names(GetSubKeys(RegistryHive.CurrentUser, Key, False)))
    End Sub

    <Fact>
    Public Sub GetValuesListsValueNames()
        SaveRegistry(RegistryHive.CurrentUser, Key, "First", "x", False)
        SaveRegistry(RegistryHive.CurrentUser, Key, "Second", "y", False)
        Assert.Equal({"first", "second"}, Names(GetValues(RegistryHive.CurrentUser, Key, False)))
    End Sub

    <Fact>
    Public Sub ErrorPathsKeepTheirDocumentedResults()
        SaveRegistry(RegistryHive.CurrentUser, Key, "Empty", Nothing, False)
        Assert.Equal("none", GetRegistry(RegistryHive.CurrentUser, Key, "Empty", "none", False))

        DeleteKey(RegistryHive.CurrentUser, Key, "Missing", False)
        ' Deleting a missing value neither throws nor touches the existing value.
        Assert.Equal({"Empty"}, GetValues(RegistryHive.CurrentUser, Key, False))

        Assert.Empty(GetSubKeys(RegistryHive.CurrentUser, Key & "\Missing", False))
        Assert.Empty(GetValues(RegistryHive.CurrentUser, Key & "\Missing", False))

        ' A file where Mono keeps the key's folder makes creating the key fail.
        IO.File.WriteAllText(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".mono", "registry", "CurrentUser", Key.ToLowerInvariant().Replace("\"c, "/"c), "blocked"), "")
        ' The key saved above must already exist so that the blocking file has a folder to go in;
        ' the test passes only if this call returns without throwing.
        SaveRegistry(RegistryHive.CurrentUser, Key & "\Blocked\Inner", "Name", "x", False)
    End Sub
End Class
