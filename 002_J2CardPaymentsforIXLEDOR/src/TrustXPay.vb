' Wraps an XPayProtocol instance as a COM object. Callers set the tendered and cashback amounts,
' call GetAuthorisation or GetReversal, and then read results from properties that query the
' protocol's last or last authorised XML transaction. Each result property falls back to
' NotApplicable or an empty string when no document is held. The protocol's Progress event is
' re-raised to COM clients with an integer status.
Imports System.Net.Sockets
Imports NORVORA
Imports NORVORA.StringExtensions
Imports NORVORA.J2Logs
Imports J2_Card_Payments_for_IXLEDOR.XPayProtocol
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

<Guid("A45F6266-BC95-422C-9668-8B0946127DE4")>
<ComSourceInterfaces(GetType(iTrustXPayEvents))>
<ClassInterface(ClassInterfaceType.AutoDual), ProgId("J2CardPayments.TrustXPay")>
Public Class TrustXPay

    Public Delegate Sub delLogData(LogType As Integer, strMessage As String)
    Public Delegate Sub delProgress(StatusType As Integer, strMessage As String)

    Public Event LogData As delLogData

    Public Event Progress As delProgress

    ''' <summary>
    ''' The field initializer runs before the constructor body, so the logger is attached first and
    ''' Settings is assigned in New; WithEvents lets the Progress handler below bind to it.
    ''' </summary>
    Private WithEvents _XPayProtocol As New XPayProtocol With {.oLogToEventViewer = New LogToEventViewer}

    Public Sub New()
        ' Each new instance builds its own settings object.
        _XPayProtocol.Settings = New clsTrustXPayPluginSettings
    End Sub


    ''' <summary>
    ''' Stored only on the protocol object; this class keeps no copy of the amount.
    ''' </summary>
    Public Property TenderedAmount As Decimal
        Get
            Return _XPayProtocol.TenderedAmount
        End Get
        Set(value As Decimal)
            _XPayProtocol.TenderedAmount = value
        End Set
    End Property

    Public Property CashbackAount As Decimal
        Get
            Return _XPayProtocol.CashbackAount
        End Get
        Set(value As Decimal)
            _XPayProtocol.CashbackAount = value
        End Set
    End Property

    ''' <summary>
    ''' Accepted only when the root OverallResult attribute equals "Success" ignoring case, so
    ''' "SUCCESS" also counts; any other value leaves NotApplicable.
    ''' </summary>
    Public ReadOnly Property LastAuthorisedResponse As enumAEVIResponse
        Get
            Dim enumResponse As enumAEVIResponse = enumAEVIResponse.NotApplicable

            Dim oXMLTran As XDocument = _XPayProtocol.GetLastAuthorisedTransaction
            If Not oXMLTran Is Nothing Then
                If oXMLTran.Root.@OverallResult.Equals("Success", StringComparison.InvariantCultureIgnoreCase) Then
                    enumResponse = enumAEVIResponse.Accepted
                End If

            End If

            Return enumResponse
        End Get
    End Property

    ''' <summary>
    ''' Returns the whole XML of the last authorised transaction as text, not a summary.
    ''' </summary>
    Public ReadOnly Property LastAuthorisedResponseDescription As String
        Get
            Dim strStatus As String = ""

            Dim oXMLTran As XDocument = _XPayProtocol.GetLastAuthorisedTransaction
            If Not oXMLTran Is Nothing Then
                strStatus = oXMLTran.ToString
            End If

            Return strStatus
        End Get
    End Property

    ''' <summary>
    ''' Same test as LastAuthorisedResponse, applied to GetLastTransaction instead of
    ''' GetLastAuthorisedTransaction.
    ''' </summary>
    Public ReadOnly Property LastTransactionResponse As enumAEVIResponse
        Get
            Dim enumResponse As enumAEVIResponse = enumAEVIResponse.NotApplicable

            Dim oXMLTran As XDocument = _XPayProtocol.GetLastTransaction
            If Not oXMLTran Is Nothing Then
                If oXMLTran.Root.@OverallResult.Equals("Success", StringComparison.InvariantCultureIgnoreCase) Then
                    enumResponse = enumAEVIResponse.Accepted
                End If
            End If

            Return enumResponse
        End Get
    End Property

    Public ReadOnly Property LastTransactionAuthCode As String
        Get
            Dim strAuthCode As String = ""

            Dim oXMLTran As XDocument = _XPayProtocol.GetLastTransaction
            If Not oXMLTran Is Nothing Then
                ' With no Tender/Authorisation element, DefaultIfEmpty yields one with
                ' ApprovalCode="", so the result is empty; with several, the attribute comes from
                ' the first, and an Authorisation lacking ApprovalCode gives Nothing.
                strAuthCode = oXMLTran.Root.<Tender>.<Authorisation>.DefaultIfEmpty(<Authorisation ApprovalCode=""/>).@ApprovalCode
            End If

            Return strAuthCode
        End Get
    End Property

    Public ReadOnly Property LastTransactionTranNo As String
        Get
            Dim strTranNo As String = ""

            Dim oXMLTran As XDocument = _XPayProtocol.GetLastTransaction
            If Not oXMLTran Is Nothing Then
                ' STAN is read from the first Terminal child; with none, the default element makes
                ' the result an empty string.
                strTranNo = oXMLTran.Root.<Terminal>.DefaultIfEmpty(<Terminal STAN=""/>).@STAN
            End If

            Return strTranNo
        End Get
    End Property

    Public ReadOnly Property LastTransactionCardNo As String
        Get
            Dim strCardNo As String = ""

            Dim oXMLTran As XDocument = _XPayProtocol.GetLastTransaction
            If Not oXMLTran Is Nothing Then
                ' The default Tender has no Authorisation child, so a missing Tender still falls
                ' through to the second DefaultIfEmpty and yields an empty string.
                strCardNo = oXMLTran.Root.<Tender>.DefaultIfEmpty(<Tender></Tender>).<Authorisation>.DefaultIfEmpty(<Authorisation CardPAN=""/>).@CardPAN
            End If

            Return strCardNo
        End Get
    End Property

    Public ReadOnly Property LastTransactionExpiry As String
        Get
            Dim strExpiry As String = ""

            Dim oXMLTran As XDocument = _XPayProtocol.GetLastTransaction
            If Not oXMLTran Is Nothing Then
                ' Same defaulting chain as the card number; ExpiryDate is returned as raw
                ' attribute text with no date parsing.
                strExpiry = oXMLTran.Root.<Tender>.DefaultIfEmpty(<Tender></Tender>).<Authorisation>.DefaultIfEmpty(<Authorisation ExpiryDate=""/>).@ExpiryDate
            End If

            Return strExpiry
        End Get
    End Property

    Public ReadOnly Property LastTransactionResponseDescription As String
        Get
            Dim strStatus As String = ""

            Dim oXMLTran As XDocument = _XPayProtocol.GetLastTransaction
            If Not oXMLTran Is Nothing Then
                ' XDocument.ToString omits the XML declaration.
                strStatus = oXMLTran.ToString
            End If

            Return strStatus
        End Get
    End Property

    Public ReadOnly Property LastTransactionResponseObject As XDocument
        Get
            ' No Nothing check here: the value comes straight from GetLastTransaction.
            Return _XPayProtocol.GetLastTransaction
        End Get
    End Property


    Public ReadOnly Property GetFullOperationDescription As String
        Get
            Dim strStatus As String = ""

            ' Messages are joined in list order, each preceded by a 50-dash line; an empty list
            ' gives an empty string.
            For Each oXMLTran In _XPayProtocol.XPayMessageList
                strStatus &= Replicate("-", 50) & Environment.NewLine
                strStatus &= oXMLTran.ToString & Environment.NewLine
            Next

            Return strStatus

        End Get
    End Property


    ''' <summary>
    ''' Runs a sale, or a refund when lReturns is True, against the card server; the properties
    ''' above then read its result.
    ''' </summary>
    Public Function GetAuthorisation(lReturns As Boolean) As Boolean
        Return _XPayProtocol.GetAuthorisation(lReturns)
    End Function

    ''' <summary>
    ''' Reverses the last authorised sale of the preceding GetAuthorisation.
    ''' </summary>
    Public Function GetReversal(lReturns As Boolean) As Boolean
        ' lReturns is passed through unchanged, unlike HSBC_GPE.GetReversal, which takes no flag.
        Return _XPayProtocol.GetReversal(lReturns)
    End Function

    ''' <summary>
    ''' Hands the protocol object's Progress on to COM clients as a plain integer status.
    ''' </summary>
    Private Sub TrustXPay_Progress(StatusType As CommonEnumsAndConstants.enumLogType, strMessage As String) _
    Handles _XPayProtocol.Progress
        ' StatusType widens to Integer, so clients receive enumLogType's numbers, e.g. Warning
        ' arrives as 2.
        RaiseEvent Progress(StatusType, strMessage)
    End Sub

    <ComRegisterFunction>
    Public Shared Sub Register(ByVal t As Type)
        ' Runs when the assembly is registered for COM, passing this class's Type to the shared
        ' helper.
        ComRegistration.RegisterControl(t)
    End Sub
    <ComUnregisterFunction>
    Public Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub

End Class
