' Wraps Microsoft.Win32 registry access in calls that take a RegistryHive enum and a subkey path:
' write a value, read one as a string with a fallback, delete a value, and list subkey or value
' names. Each public routine maps the hive to its predefined root key with the same Select Case,
' opens the subkey, does one operation, then closes both keys. Exceptions are caught inside each
' public routine and shown in a message box only when ErrShow is True, so callers get an empty
' result rather than an exception. SaveRegistry uses the private CreateReg to build a missing key
' path, then calls itself again to do the write.
Option Strict On
Option Explicit On 
Imports Microsoft.Win32
Public Module RegKey
#Region "Save Registry Key"
    Public Sub SaveRegistry( _
     ByVal Hive As RegistryHive, _
     ByVal Key As String, _
     ByVal ValueName As String, _
     ByVal NewValue As Object, _
     Optional ByRef ErrShow As Boolean = True _
)
        ' SetValue rejects a null value, so Nothing is stored as an empty string instead.
        If NewValue Is Nothing Then NewValue = ""
        Dim regParent As Microsoft.Win32.RegistryKey = Nothing
        Dim regSubkey As Microsoft.Win32.RegistryKey = Nothing
        Dim ErrMsg As String = ""
        ' A hive outside these seven cases leaves regParent as Nothing; the error that follows is
        ' caught below.
        Select Case Hive
            Case RegistryHive.ClassesRoot
                regParent = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                regParent = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                regParent = Registry.CurrentUser
            Case RegistryHive.DynData
                regParent = Registry.DynData
            Case RegistryHive.LocalMachine
                regParent = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                regParent = Registry.PerformanceData
            Case RegistryHive.Users
                regParent = Registry.Users
        End Select
        Try
            If Not regParent Is Nothing Then
                ' The key must be opened writable; a read-only handle would make SetValue throw.
                regSubkey = regParent.OpenSubKey(Key, True) ' True = Writable 
                If Not regSubkey Is Nothing Then
                    regSubkey.SetValue(ValueName, NewValue)
                End If
            Else
                regParent.CreateSubKey(Key)
            End If
        Catch ex As Exception
            ErrMsg = ex.Message
            If ErrShow Then MsgBox(ex.Message, MsgBoxStyle.Critical, "Error!")
        Finally
            ' Both conditions together mean the open returned Nothing without an error, that is,
            ' the key path does not exist yet. If an exception was caught, no retry happens.
            If ErrMsg = "" And regSubkey Is Nothing Then ' Key does not exist!
                ' Now, create Key & REC sub
                Try
                    CreateReg(regParent, Key)
                    ' The second pass finds the key that CreateReg just made and takes the
                    ' SetValue branch. Recursion stops only when the open succeeds or an error is
                    ' caught, so CreateReg must really create the full path.
                    SaveRegistry(Hive, Key, ValueName, NewValue, ErrShow)
                Catch ex As Exception
                    If ErrShow Then MsgBox(ex.Message, MsgBoxStyle.Critical, "Error!")
                End Try
            End If
        End Try
        ' Keys are closed only after the retry, because the recursive call gets its own handles
        ' from the hive again.
        If Not regSubkey Is Nothing Then regSubkey.Close()
        If Not regParent Is Nothing Then regParent.Close()
    End Sub
#End Region

#Region "Get Registry Key"
    Public Function GetRegistry( _
    ByVal Hive As RegistryHive, _
    ByVal Key As String, _
    ByVal ValueName As String, _
    ByVal DefaultValue As String, _
    Optional ByRef ErrShow As Boolean = True _
) As String
        Dim regParent As Microsoft.Win32.RegistryKey = Nothing
        Dim regSubkey As Microsoft.Win32.RegistryKey = Nothing
        Dim ErrMsg As String = ""
        Dim _ReturnValue As String = ""
        Select Case Hive
            Case RegistryHive.ClassesRoot
                regParent = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                regParent = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                regParent = Registry.CurrentUser
            Case RegistryHive.DynData
                regParent = Registry.DynData
            Case RegistryHive.LocalMachine
                regParent = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                regParent = Registry.PerformanceData
            Case RegistryHive.Users
                regParent = Registry.Users
        End Select
        Try
            ' If the key is missing, OpenSubKey returns Nothing rather than throwing, which leads
            ' to the default value below.
            regSubkey = regParent.OpenSubKey(Key) ' False = Read Only
            ' A missing value gives Nothing from GetValue, and numbers come back as their text.
            ' For example, a DWORD value of 5 returns "5".
            If Not regSubkey Is Nothing Then _ReturnValue = CStr(regSubkey.GetValue(ValueName))
        Catch ex As Exception
            If ErrShow Then MsgBox(ex.Message, MsgBoxStyle.Critical, "Error!")
            ErrMsg = ex.Message
        Finally
            ' VB's = treats Nothing and "" alike. So a missing key, a missing value or a stored
            ' empty string all yield DefaultValue. After a caught error the result stays "" and
            ' the default is not used.
            If ErrMsg = "" And _ReturnValue = "" Then _ReturnValue = DefaultValue
        End Try
        If Not regSubkey Is Nothing Then regSubkey.Close()
        If Not regParent Is Nothing Then regParent.Close()
        Return _ReturnValue
    End Function
#End Region

#Region "Delete Registry Key"
    ''' <summary>
    ''' Despite its name, this removes one named value from the key, not the key itself. A missing
    ''' key does nothing and shows no message.
    ''' </summary>
    Public Sub DeleteKey( _
    ByVal Hive As RegistryHive, _
    ByVal Key As String, _
    ByVal ValueName As String, _
    Optional ByRef ErrShow As Boolean = True _
)
        Dim regParent As Microsoft.Win32.RegistryKey = Nothing
        Dim regSubkey As Microsoft.Win32.RegistryKey = Nothing
        Select Case Hive
            Case RegistryHive.ClassesRoot
                regParent = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                regParent = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                regParent = Registry.CurrentUser
            Case RegistryHive.DynData
                regParent = Registry.DynData
            Case RegistryHive.LocalMachine
                regParent = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                regParent = Registry.PerformanceData
            Case RegistryHive.Users
                regParent = Registry.Users
        End Select
        Try
            regSubkey = regParent.OpenSubKey(Key, True) ' True = Writable 
            If Not regSubkey Is Nothing Then
                ' Passing True makes a missing value raise an exception. The Catch shows it when
                ' ErrShow is set, so asking to delete an absent value pops up an error.
                regSubkey.DeleteValue(ValueName, True) ' Throw excption!!!
            End If
        Catch ex As Exception
            If ErrShow Then MsgBox(ex.Message, MsgBoxStyle.Critical, "Error!")
        Finally
            If Not regSubkey Is Nothing Then regSubkey.Close()
            If Not regParent Is Nothing Then regParent.Close()
        End Try
    End Sub
#End Region

#Region "PRIVATE SUB - Function to create the registry key & its subkeys if it ain't there"
    Private Sub CreateReg(ByVal objParent As Microsoft.Win32.RegistryKey, ByVal sKey As String)
        ' Trim any leading backslash
        If Left$(sKey, 1) = "\" Then sKey = Right$(sKey, Len(sKey) - 1)
        ' parse all the subkeys out of string & create registry key if it ain't there
        Dim sFind As String, objNew As Microsoft.Win32.RegistryKey
        ' Walks the path one character at a time and acts at each backslash. For "A\B\C", i=2
        ' opens or creates "A" and i=4 handles "A\B". The full path is handled after the loop.
        ' Starting at i=0 is harmless, because Left(sKey,0) is empty.
        For i = 0 To Len(sKey)
            sFind = Right(Left(sKey, i), 1)
            If sFind = "\" Then
                ' i-1 drops the backslash itself, so wKey is the path of the parent level up to
                ' that point.
                Dim wKey As String = Left(sKey, i - 1)
                ' The read-only open only tests whether the level exists. The handle is closed
                ' right away either way.
                objNew = objParent.OpenSubKey(wKey)
                If (objNew Is Nothing) Then objNew = objParent.CreateSubKey(wKey)
                If Not objNew Is Nothing Then objNew.Close()
            End If
        Next
        Dim objKey As Microsoft.Win32.RegistryKey = objParent.OpenSubKey(sKey)
        If (objKey Is Nothing) Then objKey = objParent.CreateSubKey(sKey)
        If Not objKey Is Nothing Then objKey.Close()
        ' This also closes the root key handle that the caller passed in.
        If Not objParent Is Nothing Then objParent.Close()
    End Sub
#End Region

#Region "Get SubKeys"
    Public Function GetSubKeys( _
    ByVal Hive As RegistryHive, _
    ByVal Key As String, _
    Optional ByRef ErrShow As Boolean = True _
) As String()
        Dim regParent As Microsoft.Win32.RegistryKey = Nothing
        Dim regSubkey As Microsoft.Win32.RegistryKey = Nothing
        Dim ErrMsg As String = ""
        Dim _ReturnValue() As String
        ' ReDim to -1 gives a zero-length array. A missing key or a caught error therefore returns
        ' an empty array, never Nothing.
        ReDim _ReturnValue(-1)
        Select Case Hive
            Case RegistryHive.ClassesRoot
                regParent = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                regParent = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                regParent = Registry.CurrentUser
            Case RegistryHive.DynData
                regParent = Registry.DynData
            Case RegistryHive.LocalMachine
                regParent = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                regParent = Registry.PerformanceData
            Case RegistryHive.Users
                regParent = Registry.Users
        End Select
        Try
            regSubkey = regParent.OpenSubKey(Key) ' False = Read Only
            If Not regSubkey Is Nothing Then
                ' GetSubKeyNames lists only the direct children of the key, not deeper levels.
                _ReturnValue = regSubkey.GetSubKeyNames
            End If
        Catch ex As Exception
            If ErrShow Then MsgBox(ex.Message, MsgBoxStyle.Critical, "Error!")
            ErrMsg = ex.Message
        End Try
        If Not regSubkey Is Nothing Then regSubkey.Close()
        If Not regParent Is Nothing Then regParent.Close()
        Return _ReturnValue
    End Function
#End Region

#Region "GetValues Registry Key"
    ''' <summary>
    ''' Works like GetSubKeys, but returns the names of the values held directly in the key.
    ''' </summary>
    Public Function GetValues( _
    ByVal Hive As RegistryHive, _
    ByVal Key As String, _
    Optional ByRef ErrShow As Boolean = True _
) As String()
        Dim regParent As Microsoft.Win32.RegistryKey = Nothing
        Dim regSubkey As Microsoft.Win32.RegistryKey = Nothing
        Dim ErrMsg As String
        Dim _ReturnValue() As String
        ReDim _ReturnValue(-1)
        Select Case Hive
            Case RegistryHive.ClassesRoot
                regParent = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                regParent = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                regParent = Registry.CurrentUser
            Case RegistryHive.DynData
                regParent = Registry.DynData
            Case RegistryHive.LocalMachine
                regParent = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                regParent = Registry.PerformanceData
            Case RegistryHive.Users
                regParent = Registry.Users
        End Select
        Try
            regSubkey = regParent.OpenSubKey(Key) ' False = Read Only
            If Not regSubkey Is Nothing Then
                ' Only names are returned. Callers read each value separately, for example through
                ' GetRegistry.
                _ReturnValue = regSubkey.GetValueNames
            End If
        Catch ex As Exception
            If ErrShow Then MsgBox(ex.Message, MsgBoxStyle.Critical, "Error!")
            ErrMsg = ex.Message
        End Try
        If Not regSubkey Is Nothing Then regSubkey.Close()
        If Not regParent Is Nothing Then regParent.Close()
        Return _ReturnValue
    End Function
#End Region

End Module
