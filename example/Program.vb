' RegKeyExample VERB HIVE KEY [NAME [VALUE]]: one call of the RegKey module a run.
Module Program
    Sub Main(ByVal Args As String())
        ' Args(1) must match a RegistryHive member name exactly, such as CurrentUser; anything
        ' else makes Enum.Parse throw.
        Dim Hive As RegistryHive = CType([Enum].Parse(GetType(RegistryHive), Args(1)), RegistryHive)
        ' An unknown verb does nothing, and too few arguments for the chosen verb throw
        ' IndexOutOfRangeException.
        Select Case Args(0)
            Case "save"
                SaveRegistry(Hive, Args(2), Args(3), Args(4))
            Case "get"
                Console.WriteLine(GetRegistry(Hive, Args(2), Args(3), Args(4)))
            Case "delete"
                DeleteKey(Hive, Args(2), Args(3))
            Case "keys"
                For Each Name In GetSubKeys(Hive, Args(2)) : Console.WriteLine(Name) : Next
            Case "values"
                For Each Name In GetValues(Hive, Args(2)) : Console.WriteLine(Name) : Next
        End Select
    End Sub
End Module
