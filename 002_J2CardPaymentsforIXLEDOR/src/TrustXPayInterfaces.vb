' Declares dispatch-only event interfaces through which COM clients receive LogData and Progress
' callbacks; both have identical signatures, and TrustXPay and HSBC_GPE both name iTrustXPayEvents
' as their source.
Option Explicit On

Imports System.Runtime.InteropServices

<ComVisible(True)> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface iTrustXPayEvents
    Sub LogData(ByVal LogType As Integer, ByVal strMessage As String)
    Sub Progress(ByVal StatusType As Integer, ByVal strMessage As String)
End Interface

<ComVisible(True)> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface iHSBCGPEEvents
    Sub LogData(ByVal LogType As Integer, ByVal strMessage As String)
    Sub Progress(ByVal StatusType As Integer, ByVal strMessage As String)
End Interface
