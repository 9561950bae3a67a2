Imports Microsoft.Win32

''' <summary>
''' Writes and removes the registry entries that make ActiveX containers list a class as a control.
''' </summary>
Friend NotInheritable Class ComRegistration

    Private Const OLEMISC_RECOMPOSEONRESIZE As Integer = &H1
    Private Const OLEMISC_INSIDEOUT As Integer = &H80
    Private Const OLEMISC_ACTIVATEWHENVISIBLE As Integer = &H100
    Private Const OLEMISC_SETCLIENTSITEFIRST As Integer = &H20000

    Private Shared Function GetClassKeyName(ByVal t As Type) As String
        ' The "B" format wraps the GUID in braces, giving a key such as CLSID\{...}, the same form
        ' the registry test builds from ClassId.
        Return "CLSID\" & t.GUID.ToString("B")
    End Function

    Public Shared Sub RegisterControl(ByVal t As Type)
        Using classKey As RegistryKey = Registry.ClassesRoot.CreateSubKey(GetClassKeyName(t))
            ' The empty Control subkey is closed at once; only its presence matters to containers
            ' that list controls.
            classKey.CreateSubKey("Control").Close()
            Using miscKey As RegistryKey = classKey.CreateSubKey("MiscStatus")
                ' The four flags do not overlap, so Or adds them: 1 + 128 + 256 + 131072 = 131457.
                Dim flags As Integer = OLEMISC_RECOMPOSEONRESIZE Or OLEMISC_INSIDEOUT Or OLEMISC_ACTIVATEWHENVISIBLE Or OLEMISC_SETCLIENTSITEFIRST
                ' The flags go into the key's default value as a decimal string, which is why the
                ' test compares against "131457" and not a number.
                miscKey.SetValue("", flags.ToString())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Quiet where the entries are already gone.
    ''' </summary>
    Public Shared Sub UnregisterControl(ByVal t As Type)
        Using classKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(GetClassKeyName(t), True)
            ' Without the class key there is nothing to remove.
            If classKey Is Nothing Then Return
            ' Passing False makes DeleteSubKey skip a missing subkey instead of throwing, so a
            ' second unregister passes quietly; the CLSID key itself is kept.
            classKey.DeleteSubKey("Control", False)
            classKey.DeleteSubKey("MiscStatus", False)
        End Using
    End Sub

End Class
