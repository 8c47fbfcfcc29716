' Exposes NORVORA.Crypt's voucher-number encryption and decryption to late-bound COM clients as
' string-in, string-out calls, and registers itself through the shared ComRegistration hooks.
Imports System.Runtime.InteropServices

<Guid("4C54C050-F29C-49EC-8046-498F443E4BA4")>
<ClassInterface(ClassInterfaceType.AutoDual), ProgId("IBSHelper")>
Public Class IBS_Helper

    Public Function test() As String
        Return "Testing ....."
    End Function

    Public Function DecryptEncryptedVoucherNumber(strEncryptedVoucherNumber As String) As String
        ' The D12 format left-pads the decrypted number with zeros to at least 12 digits, so 42
        ' comes back as "000000000042".
        Return NORVORA.Crypt.DecryptVoucherNo(strEncryptedVoucherNumber).ToString("D12")
    End Function


    Public Function EncryptVoucherNumber(strVoucherNumber As String) As String
        ' CULng throws on non-numeric or negative text before encryption is reached.
        Return NORVORA.Crypt.EncryptVoucherNo(CULng(strVoucherNumber))
    End Function

    <ComRegisterFunction>
    Public Shared Sub Register(ByVal t As Type)
        ' Calling Register
        ComRegistration.RegisterControl(t)
    End Sub

    <ComUnregisterFunction>
    Public Shared Sub Unregister(ByVal t As Type)
        ' Calling Unregister
        ComRegistration.UnregisterControl(t)
    End Sub


End Class
