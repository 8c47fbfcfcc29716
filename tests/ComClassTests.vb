Imports Microsoft.Win32

Public Class ComClassTests

    <Fact>
    Public Sub IBSHelper_ByProgId_VoucherNumberComesBackAsTwelveDigits()
        ' CreateObject resolves the class through its registered ProgID, so this fails unless the
        ' COM registration is in place; every call on oHelper is late-bound because it is typed
        ' Object.
        Dim oHelper As Object = CreateObject("IBSHelper")
        Assert.Equal("Testing .....", oHelper.test())
        Dim sEncrypted As String = oHelper.EncryptVoucherNumber("4521")
        Assert.DoesNotContain("4521", sEncrypted)
        ' The decrypted value comes back zero-padded to twelve digits, so "4521" returns as
        ' "000000004521" rather than as the string that went in.
        Assert.Equal("000000004521", oHelper.DecryptEncryptedVoucherNumber(sEncrypted))
    End Sub

    <Fact>
    Public Sub IBSHelper_RefusesAVoucherNumberThatIsNotANumber()
        ' This test builds the class directly rather than through COM, and expects the non-numeric
        ' "12A" to raise InvalidCastException instead of returning a value.
        Assert.Throws(Of InvalidCastException)(Function() New IBS_Helper().EncryptVoucherNumber("12A"))
    End Sub

    Private Shared Function ClassKeyName(t As Type) As String
        ' The "B" format gives the GUID in braces with hyphens; it is upper-cased so every test
        ' opens and deletes the same key name.
        Return "CLSID\" & t.GUID.ToString("B").ToUpperInvariant
    End Function

    ''' <summary>The class key's subkeys in lower case, as Mono's registry keeps them; Nothing without the key.</summary>
    Private Shared Function SubKeys(t As Type) As IEnumerable(Of String)
        Using oKey = Registry.ClassesRoot.OpenSubKey(ClassKeyName(t))
            ' The null-conditional gives Nothing when the key is absent, which the Assert.Null
            ' checks rely on; ToList reads the names before the Using block disposes the key.
            Return oKey?.GetSubKeyNames.Select(Function(k) k.ToLowerInvariant).OrderBy(Function(k) k).ToList
        End Using
    End Function

    <Theory>
    <InlineData(GetType(TrustXPay))>
    <InlineData(GetType(HSBC_GPE))>
    <InlineData(GetType(IBS_Helper))>
    Public Sub Register_WritesTheControlKeys_UnregisterRemovesThem(t As Type)
        ' Single throws unless exactly one public method carries each attribute, so a second or a
        ' missing register function fails the test here.
        Dim oRegister = t.GetMethods.Single(Function(m) m.IsDefined(GetType(Runtime.InteropServices.ComRegisterFunctionAttribute), False))
        Dim oUnregister = t.GetMethods.Single(Function(m) m.IsDefined(GetType(Runtime.InteropServices.ComUnregisterFunctionAttribute), False))
        ' This clears anything left by an earlier run; False means no error is raised when the key
        ' is not there.
        Registry.ClassesRoot.DeleteSubKeyTree(ClassKeyName(t), False)
        oRegister.Invoke(Nothing, {t})
        ' The expected names are lower case and sorted, matching the order SubKeys returns.
        Assert.Equal({"control", "miscstatus", "version"}, SubKeys(t))
        oUnregister.Invoke(Nothing, {t})
        Assert.Null(SubKeys(t))
    End Sub

    <Fact>
    Public Sub Unregister_LeavesWhatOthersWroteUnderTheClassKey()
        Dim t As Type = GetType(HSBC_GPE)
        Registry.ClassesRoot.DeleteSubKeyTree(ClassKeyName(t), False)
        ' This creates a subkey that Register does not write, so the test can show that Unregister
        ' removes only its own keys.
        Registry.ClassesRoot.CreateSubKey(ClassKeyName(t) & "\InprocServer32").Close()
        HSBC_GPE.Register(t)
        HSBC_GPE.Unregister(t)
        Assert.Equal({"inprocserver32"}, SubKeys(t))
        ' There is no False argument here, so this cleanup throws if Unregister had removed the
        ' whole class key.
        Registry.ClassesRoot.DeleteSubKeyTree(ClassKeyName(t))
    End Sub

    <Fact>
    Public Sub PluginSettings_RoundTripThroughXML_LeavingDefaultsOut()
        Dim oSettings As New clsTrustXPayPluginSettings With {.CardServerNameOrIP = "till2", .AuxChannelPortNumber = 12000, .SortOrder = 150}
        Dim sXML As String = oSettings.SerializeToXML
        Assert.StartsWith("<?xml", sXML)
        ' SortOrder was set to 150 yet is absent from the XML, so 150 counts as a default that
        ' serialization leaves out.
        Assert.DoesNotContain("SortOrder", sXML)
        Dim oLoaded = clsTrustXPayPluginSettings.DeserializeFromXML(sXML)
        Assert.Equal("till2", oLoaded.CardServerNameOrIP)
        Assert.Equal(12000, oLoaded.AuxChannelPortNumber)
        ' MainChannelPortNumber was never set, so the loaded object carries the default 11143.
        Assert.Equal(11143, oLoaded.MainChannelPortNumber)
    End Sub

    <Fact>
    Public Sub PluginSettings_FromAnEmptyStringAreTheDefaults()
        ' An empty string gives a default-filled object instead of a parse error.
        Dim oLoaded = clsTrustXPayPluginSettings.DeserializeFromXML("")
        Assert.Equal("localhost", oLoaded.CardServerNameOrIP)
        Assert.Equal(11144, oLoaded.AuxChannelPortNumber)
        Assert.Equal(8, oLoaded.Timeout_T0)
    End Sub

End Class
