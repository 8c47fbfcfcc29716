Option Explicit On
Option Strict On

Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports J2_Card_Payments_for_IXLEDOR.CommonEnumsAndConstants
Imports J2_Card_Payments_for_IXLEDOR.GPEProtocol

''' <summary>Serves as a communication layer between VB6 Apps and HSBC's GPE.</summary>
<ComSourceInterfaces(GetType(iTrustXPayEvents))>
<Guid("2A741886-F7E6-41EB-86B0-E1302A62E3C0")>
<ClassInterface(ClassInterfaceType.AutoDual), ProgId("J2CardPayments.HSBCGPE")>
Public Class HSBC_GPE

    Public Delegate Sub delLogData(LogType As Integer, strMessage As String)
    Public Delegate Sub delProgress(StatusType As Integer, strMessage As String)

    Public Event LogData As delLogData
    Public Event Progress As delProgress

    ''' <summary>
    ''' enumLogType widens to Integer, so COM clients receive 3 (Informational), 9 (Error) or
    ''' 10 (Exception).
    ''' </summary>
    Private Sub HSBC_GPE_LogData(LogType As CommonEnumsAndConstants.enumLogType, strMessage As String) _
    Handles _GPEProtocol.LogData
        RaiseEvent LogData(LogType, strMessage)
    End Sub

    ''' <summary>
    ''' Progress statuses also use enumLogType, so the StatusType values are 2, 4 or 9.
    ''' </summary>
    Private Sub HSBC_GPE_Progress(StatusType As CommonEnumsAndConstants.enumLogType, strMessage As String) _
    Handles _GPEProtocol.Progress
        RaiseEvent Progress(CInt(StatusType), strMessage)
    End Sub

    ''' <summary>
    ''' WithEvents is what wires the two Handles clauses above. Assigning a new instance to this
    ''' field moves both handlers to the new instance.
    ''' </summary>
    Private WithEvents _GPEProtocol As New GPEProtocol


    ''' <summary>IP address or Name of the PC where HSBC GPE is running.</summary>
    Public Property CardTerminalNameOrIP As String
        Get
            Return _GPEProtocol.CardTerminalNameOrIP
        End Get
        Set(ByVal value As String)
            _GPEProtocol.CardTerminalNameOrIP = value
        End Set
    End Property

    ''' <summary>TCP Port where HSBC GPE is listening for TCP/IP communications.</summary>
    Public Property CardTerminalListeningPort As Integer
        Get
            Return _GPEProtocol.CardTerminalListeningPort
        End Get
        Set(ByVal value As Integer)
            _GPEProtocol.CardTerminalListeningPort = value
        End Set
    End Property

    ''' <summary>number of seconds this class can wait while reading from socket stream.</summary>
    Public Property ReceiveTimeout As Integer
        Get
            Return _GPEProtocol.ReceiveTimeout
        End Get
        Set(ByVal value As Integer)
            _GPEProtocol.ReceiveTimeout = value
        End Set
    End Property

    ''' <summary>number of seconds this class can wait while sending data from socket stream.</summary>
    Public Property SendTimeout As Integer
        Get
            Return _GPEProtocol.SendTimeout
        End Get
        Set(ByVal value As Integer)
            _GPEProtocol.SendTimeout = value
        End Set
    End Property

    Public Property TenderedAmount As Decimal
        Get
            Return _GPEProtocol.TenderedAmount
        End Get
        Set(value As Decimal)
            _GPEProtocol.TenderedAmount = value
        End Set
    End Property

    Public Property CashbackAount As Decimal
        Get
            Return _GPEProtocol.CashbackAount
        End Get
        Set(value As Decimal)
            _GPEProtocol.CashbackAount = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the same value as LastAuthorisedResponse and is kept for existing callers.
    ''' </summary>
    <Obsolete("Use 'LastAuthorisedResponse or 'LastTransactionResponse' instead.")>
    Public ReadOnly Property TransactionResponse As enumResponse
        Get
            Dim enumRes As enumResponse = enumResponse.NotApplicable

            Dim oTran As GPEMessage = _GPEProtocol.GetLastAuthorisedTransaction
            If Not oTran Is Nothing Then
                enumRes = oTran.Response
            End If

            Return enumRes
        End Get
    End Property

    ''' <summary>
    ''' NotApplicable until an authorised transaction exists; after that, the message's own
    ''' Response.
    ''' </summary>
    Public ReadOnly Property LastAuthorisedResponse As enumResponse
        Get
            Dim enumRes As enumResponse = enumResponse.NotApplicable

            Dim oTran As GPEMessage = _GPEProtocol.GetLastAuthorisedTransaction
            If Not oTran Is Nothing Then
                enumRes = oTran.Response
            End If

            Return enumRes
        End Get
    End Property

    ''' <summary>
    ''' An empty string when no authorised transaction exists.
    ''' </summary>
    Public ReadOnly Property LastAuthorisedResponseDescription As String
        Get
            Dim strStatus As String = ""

            Dim oTran As GPEMessage = _GPEProtocol.GetLastAuthorisedTransaction
            If Not oTran Is Nothing Then
                strStatus = oTran.GetDescription
            End If

            Return strStatus
        End Get
    End Property


    ''' <summary>
    ''' Reads GetLastTransaction, so it can differ from LastAuthorisedResponse.
    ''' </summary>
    Public ReadOnly Property LastTransactionResponse As enumResponse
        Get
            Dim enumRes As enumResponse = enumResponse.NotApplicable

            Dim oTran As GPEMessage = _GPEProtocol.GetLastTransaction
            If Not oTran Is Nothing Then
                enumRes = oTran.Response
            End If

            Return enumRes
        End Get
    End Property

    Public ReadOnly Property LastTransactionResponseDescription As String
        Get
            Dim strStatus As String = ""

            Dim oTran As GPEMessage = _GPEProtocol.GetLastTransaction
            If Not oTran Is Nothing Then
                strStatus = oTran.GetDescription
            End If

            Return strStatus
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when there is no transaction yet.
    ''' </summary>
    Public ReadOnly Property LastTransactionResponseObject As GPEMessage
        Get
            Return _GPEProtocol.GetLastTransaction
        End Get
    End Property


    ''' <summary>
    ''' Messages are listed in GPEMessageList order. For example, two messages give a dash line,
    ''' the first description, a dash line, then the second description, each on its own line.
    ''' An empty list gives "".
    ''' </summary>
    Public ReadOnly Property GetFullOperationDescription As String
        Get
            Dim strStatus As String = ""

            For Each oTran In _GPEProtocol.GPEMessageList
                strStatus &= NORVORA.StringExtensions.Replicate("-", 50) & Environment.NewLine
                strStatus &= oTran.GetDescription & Environment.NewLine
            Next

            Return strStatus

        End Get
    End Property

    ''' <summary>
    ''' Runs a sale, or a refund when lReturns is True, against the GPE terminal; the properties
    ''' above then read its result.
    ''' </summary>
    Public Function GetAuthorisation(lReturns As Boolean) As Boolean
        Return _GPEProtocol.GetAuthorisation(lReturns)
    End Function

    ''' <summary>
    ''' Reverses the last authorised transaction; Progress reports whether the terminal
    ''' authorised the reversal.
    ''' </summary>
    Public Function GetReversal() As Boolean
        Return _GPEProtocol.GetReversal()
    End Function

    ''' <summary>
    ''' Runs during COM registration of the assembly.
    ''' </summary>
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
