Imports Microsoft.Win32

''' <summary>
''' Writes and removes the control keys of a COM-visible class under
''' HKEY_CLASSES_ROOT\CLSID\{its GUID}, for the classes' ComRegisterFunction and
''' ComUnregisterFunction.
''' </summary>
Public Module ComRegistration

    Private ReadOnly ControlKeys As String() = {"Control", "MiscStatus", "Version"}

    Private Function ClassKeyName(t As Type) As String
        Return "CLSID\" & t.GUID.ToString("B").ToUpperInvariant
    End Function

    ''' <summary>
    ''' Creates the class's CLSID key where it is missing, then its control keys.
    ''' </summary>
    Public Sub RegisterControl(t As Type)
        Using oClassKey As RegistryKey = Registry.ClassesRoot.CreateSubKey(ClassKeyName(t))
            oClassKey.CreateSubKey("Control").Close()
            Using oKey As RegistryKey = oClassKey.CreateSubKey("MiscStatus")
                oKey.SetValue("", "0")
            End Using
            Using oKey As RegistryKey = oClassKey.CreateSubKey("Version")
                Dim oVersion As Version = t.Assembly.GetName.Version
                oKey.SetValue("", String.Format("{0}.{1}", oVersion.Major, oVersion.Minor))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Removes the control keys, and the CLSID key too when nothing else is left in it.
    ''' </summary>
    Public Sub UnregisterControl(t As Type)
        Using oClassKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(ClassKeyName(t), True)
            If oClassKey Is Nothing Then Return
            For Each sKey In ControlKeys
                oClassKey.DeleteSubKeyTree(sKey, False)
            Next
            If oClassKey.SubKeyCount > 0 OrElse oClassKey.ValueCount > 0 Then Return
        End Using
        Registry.ClassesRoot.DeleteSubKey(ClassKeyName(t), False)
    End Sub

End Module
