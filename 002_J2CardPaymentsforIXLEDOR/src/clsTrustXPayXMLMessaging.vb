' Holds two pieces of the card payment plugin. The first is a settings class that round-trips
' through XmlSerializer as a string. The second is a module of shared message state plus builders
' for CardServiceRequest XML documents. Sale and reversal requests start from a fresh blank
' template and then fill in the request type, the amounts and, for reversals, the original
' transaction's STAN and approval code. Incoming frames carry a four-byte big-endian length prefix
' before UTF-8 XML: AllDataReceived checks whether a buffer holds the whole frame, and
' ParseByteArray strips the prefix and parses the rest. DataFields is the one store from which
' DataFieldsStr, DataLength, CRC16 and Response are all derived on each read.
Imports System.Xml
Imports J2
''' <summary>
''' Stored XML uses this root element name, not the class name, so renaming the attribute makes
''' previously saved settings unreadable by DeserializeFromXML.
''' </summary>
<System.Xml.Serialization.XmlRoot("clsPluginSettings")>
Public Class clsTrustXPayPluginSettings
    Inherits J2.myPropertyGridPropertiesClass


#Region "Properties"
    Private _Enabled As Boolean = True
    ''' <summary>
    ''' XmlSerializer leaves out any property whose value equals its DefaultValue, and on reading
    ''' the field initializer supplies it again, so each attribute must match its field's
    ''' initializer or such values are lost on a round trip.
    ''' </summary>
    <System.ComponentModel.DefaultValue(True)>
    Property Enabled As Boolean
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Byte limits the setting to 0–255.
    ''' </summary>
    Private _SortOrder As Byte = 150
    <System.ComponentModel.DefaultValue(CByte(150))>
    Property SortOrder As Byte
        Get
            Return _SortOrder
        End Get
        Set(value As Byte)
            _SortOrder = value
        End Set
    End Property

    ''' <summary>
    ''' Host and the two port numbers below are plain values here; nothing in this class validates
    ''' them.
    ''' </summary>
    Private _CardServerNameOrIP As String = "localhost"
    <System.ComponentModel.DefaultValue("localhost")>
    Property CardServerNameOrIP As String
        Get
            Return _CardServerNameOrIP
        End Get
        Set(value As String)
            _CardServerNameOrIP = value
        End Set
    End Property

    Private _MainChannelPortNumber As Integer = 11143
    <System.ComponentModel.DefaultValue(11143)>
    Property MainChannelPortNumber As Integer
        Get
            Return _MainChannelPortNumber
        End Get
        Set(value As Integer)
            _MainChannelPortNumber = value
        End Set
    End Property

    Private _AuxChannelPortNumber As Integer = 11144
    <System.ComponentModel.DefaultValue(11144)>
    Property AuxChannelPortNumber As Integer
        Get
            Return _AuxChannelPortNumber
        End Get
        Set(value As Integer)
            _AuxChannelPortNumber = value
        End Set
    End Property

    Private _Timeout_T0 As Integer = 8
    <System.ComponentModel.Description("Timeout T0)"),
    System.ComponentModel.DefaultValue(8)>
    Property Timeout_T0 As Integer
        Get
            Return _Timeout_T0
        End Get
        Set(value As Integer)
            _Timeout_T0 = value
        End Set
    End Property

    Private _Timeout_T1 As Integer = 150
    <System.ComponentModel.Description("Timeout T1)"),
    System.ComponentModel.DefaultValue(150)>
    Property Timeout_T1 As Integer
        Get
            Return _Timeout_T1
        End Get
        Set(value As Integer)
            _Timeout_T1 = value
        End Set
    End Property

    Private _Timeout_T2 As Integer = 45
    <System.ComponentModel.Description("Timeout T2)"),
    System.ComponentModel.DefaultValue(45)>
    Property Timeout_T2 As Integer
        Get
            Return _Timeout_T2
        End Get
        Set(value As Integer)
            _Timeout_T2 = value
        End Set
    End Property

    Private _Timeout_T3 As Integer = 2
    <System.ComponentModel.Description("Timeout T3)"),
    System.ComponentModel.DefaultValue(2)>
    Property Timeout_T3 As Integer
        Get
            Return _Timeout_T3
        End Get
        Set(value As Integer)
            _Timeout_T3 = value
        End Set
    End Property

    Private _Timeout_T4 As Integer = 8
    <System.ComponentModel.Description("Timeout T4)"),
    System.ComponentModel.DefaultValue(8)>
    Property Timeout_T4 As Integer
        Get
            Return _Timeout_T4
        End Get
        Set(value As Integer)
            _Timeout_T4 = value
        End Set
    End Property

    Private _CashbackAvailable As Boolean = False
    <System.ComponentModel.DefaultValue(False)>
    Property CashbackAvailable As Boolean
        Get
            Return _CashbackAvailable
        End Get
        Set(value As Boolean)
            _CashbackAvailable = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' The string is written as ASCII bytes, so any non-ASCII character becomes '?' before parsing;
    ''' one byte per character keeps XMLString.Length equal to the byte count. An empty string
    ''' yields a zero-length stream and a default instance, while Nothing throws on .Length.
    ''' </summary>
    Shared Function DeserializeFromXML(XMLString As String) As clsTrustXPayPluginSettings
        Dim xSer As New System.Xml.Serialization.XmlSerializer(GetType(clsTrustXPayPluginSettings))
        Dim lResult As clsTrustXPayPluginSettings
        Using s As New System.IO.MemoryStream()
            s.Write(System.Text.Encoding.ASCII.GetBytes(XMLString), 0, XMLString.Length)
            ' The stream must be rewound after writing, or Deserialize would start reading at the
            ' end.
            s.Seek(0, IO.SeekOrigin.Begin)
            If s.Length > 0 Then
                lResult = xSer.Deserialize(s)
            Else
                lResult = New clsTrustXPayPluginSettings
            End If
            s.Close()
        End Using
        Return lResult
    End Function
    ''' <summary>
    ''' Me.GetType makes a subclass serialize as its own type.
    ''' </summary>
    Function SerializeToXML() As String
        Dim lResult As String = ""
        Try
            Dim xSer As New System.Xml.Serialization.XmlSerializer(Me.GetType)
            Using s As New System.IO.MemoryStream()
                xSer.Serialize(s, Me)
                s.Seek(0, IO.SeekOrigin.Begin)
                ' The reader decodes the serializer's UTF-8 output, with the byte-order mark
                ' detected and dropped by the StreamReader.
                Dim sr As New System.IO.StreamReader(s, System.Text.Encoding.UTF8)
                lResult = sr.ReadToEnd
                s.Close()
            End Using
        Catch ex As Exception
            ' If execution continues past Stop, the method returns the empty string it started
            ' with.
            Stop
        End Try

        Return lResult
    End Function
End Class
''' <summary>
''' Being a Module, every property and field below is a single shared instance, so all callers in
''' the process read and write the same message state.
''' </summary>
Public Module XPayMessage


    Public Property RawString As String = Nothing

    Public Property MessageType As enumAcquireMessageType = enumAcquireMessageType.NotSetYet
    Public Property IsActivityMessage As Boolean = False
    Public Property CorrectlyFormatted As Boolean = True
    Public Property ErrorMessage As String = ""
    Public Property ProtocolType As String = "B0"
    Public Property ProtocolVersion As String = "01"
    Public Property TerminalID As String = Space(8)
    ''' <summary>
    ''' The initializer runs once, when the module is first touched, so this holds that moment's
    ''' time until it is assigned again, not a fresh time for each message.
    ''' </summary>
    Public Property DateTime As String = Now.ToString("yyMMddHHmmss")
    Public Property DateTimeValue As Date
        Get
            ' Expects at least twelve digits in yyMMddHHmmss order, with the two-digit year taken
            ' as 2000 onward; a shorter or non-numeric string throws from Substring or CInt.
            Return New Date(CInt(DateTime.Substring(0, 2)) + 2000, CInt(DateTime.Substring(2, 2)), CInt(DateTime.Substring(4, 2)), CInt(DateTime.Substring(6, 2)), CInt(DateTime.Substring(8, 2)), CInt(DateTime.Substring(10, 2)))
        End Get
        Set(value As Date)
            DateTime = value.ToString("yyMMddHHmmss")
        End Set
    End Property


    Public Property Tags As String = "0000"
    Public ReadOnly Property DataLength As String
        Get
            ' Counts characters of DataFieldsStr, passes the count to the J2 base converter with
            ' bases 10 and 16, then trims and left-pads with zeros to four characters; PadLeft
            ' never shortens a longer result.
            Return J2.J2Convert.modConvert.Base(10, 16, DataFieldsStr().Length.ToString, "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz").Trim.PadLeft(4, "0"c)
        End Get
    End Property
    Public ReadOnly Property CRC16 As String
        Get
            ' With no data fields the fixed value "A5A5" is returned instead of computing a
            ' checksum.
            Dim lResult As String = "A5A5"
            If DataFieldsStr().IsNullOrEmpty = False Then
                lResult = J2.J2Convert.modConvert.Base(10, 16, J2.VFPEquivalent.myVFPSys2007(DataFieldsStr(), 0, J2.VFPEquivalent.enumCRCFlags.None).ToString, "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz").Trim.PadLeft(4, "0"c)
            End If
            Return lResult
        End Get
    End Property

#Region "Used by Accept Message"
    Public Property Processed As Boolean = False
    ''' <summary>
    ''' Derived only from field 'R': a numeric value of 10 or less means Accepted and anything
    ''' higher Rejected; for example "07" is Accepted and "11" Rejected. A missing 'R' gives
    ''' NotApplicable, and a non-numeric value makes CInt throw.
    ''' </summary>
    Public ReadOnly Property Response As enumAEVIResponse
        Get
            Dim lResult As enumAEVIResponse = enumAEVIResponse.NotApplicable
            If DataFields.ContainsKey("R"c) Then
                If CInt(DataFields("R"c)) <= 10 Then
                    lResult = enumAEVIResponse.Accepted
                Else
                    lResult = enumAEVIResponse.Rejected
                End If
            End If
            Return lResult
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Keyed by a single field code character, so each code holds one value; Add with an existing
    ''' key throws while the indexer overwrites.
    ''' </summary>
    Private _DataFields As New Dictionary(Of Char, String)
    Public ReadOnly Property DataFields As Dictionary(Of Char, String)
        Get
            Return _DataFields
        End Get
    End Property
    Public ReadOnly Property DataFieldsStr() As String
        Get
            ' Each entry becomes the FS separator, the key and the value, joined in the
            ' dictionary's enumeration order; for example key 'R' with "07" contributes vbFS &
            ' "R07". An empty dictionary joins to "".
            Dim lResult As String = String.Join("", DataFields.Select(Function(df) vbFS & df.Key & df.Value).ToArray)
            If lResult.IsNullOrEmpty Then lResult = ""
            Return lResult
        End Get
    End Property

    Function GetRefundRequest(Amount As Decimal, Cashback As Decimal) As Xml.Linq.XDocument

    End Function
    ''' <summary>
    ''' lReturns only chooses the RequestType; both choices set the same amount elements.
    ''' </summary>
    Function GetSaleRequest(Sale As Decimal, Cashback As Decimal, lReturns As Boolean) As Xml.Linq.XDocument
        Dim lResult As Xml.Linq.XDocument = GetBlankCardServiceRequest()
        If lReturns = False Then
            lResult.Root.SetAttributeValue("RequestType", "CardPayment")
        Else
            lResult.Root.SetAttributeValue("RequestType", "PaymentRefund")
        End If
        ' F2 rounds to two decimals, with a point whatever the culture. Single throws unless
        ' there is exactly one such element, and the blank template has one of each.
        lResult.Root.Elements("TotalAmount").Single.Value = Sale.ToString("F2", Globalization.CultureInfo.InvariantCulture)
        lResult.Root.Elements("CashbackAmount").Single.Value = Cashback.ToString("F2", Globalization.CultureInfo.InvariantCulture)
        Return lResult
    End Function
    ''' <summary>
    ''' Only STAN and ApprovalCode are filled on OriginalTransaction, and the remaining attributes
    ''' stay empty. SetAttributeValue with Nothing removes that attribute rather than leaving it
    ''' blank.
    ''' </summary>
    Function GetReversalRequest(Sale As Decimal, Cashback As Decimal, STAN As String, ApprovalCode As String, lReturns As Boolean) As Xml.Linq.XDocument
        Dim lResult As Xml.Linq.XDocument = GetBlankCardServiceRequest()
        lResult.Root.SetAttributeValue("RequestType", "PaymentReversal")
        lResult.Root.Elements("TotalAmount").Single.Value = Sale.ToString("F2", Globalization.CultureInfo.InvariantCulture)
        lResult.Root.Elements("CashbackAmount").Single.Value = Cashback.ToString("F2", Globalization.CultureInfo.InvariantCulture)
        lResult.Root.Elements("OriginalTransaction").Single.SetAttributeValue("STAN", STAN)
        lResult.Root.Elements("OriginalTransaction").Single.SetAttributeValue("ApprovalCode", ApprovalCode)

        Return lResult
    End Function
    ''' <summary>
    ''' The XML literal is built anew on each call, so each caller gets its own document and can
    ''' edit it without affecting others. Every attribute starts as an empty string and both amounts
    ''' start as "0.00".
    ''' </summary>
    Private Function GetBlankCardServiceRequest() As Xml.Linq.XDocument
        Dim lResult As New Xml.Linq.XDocument(
                New Xml.Linq.XDeclaration("1.0", "UTF-8", Nothing),
                <CardServiceRequest RequestType="" ApplicationSender="" WorkstationID="" RequestID="" ReferenceNumber="">
                        <POSData>
                            <POSTimeStamp></POSTimeStamp>
                            <ClerkID></ClerkID>
                            <TransactionNumber></TransactionNumber>
                        </POSData>
                        <OriginalTransaction TerminalID="" TerminalBatch="" STAN="" TimeStamp="" ApprovalCode="" TransactionID="" InternalID=""/>
                        <TotalAmount Currency="">0.00</TotalAmount>
                        <CashbackAmount>0.00</CashbackAmount>
                        <SaleItem ItemID="">
                            <ProductCode></ProductCode>
                            <UnitPrice></UnitPrice>
                            <Quantity></Quantity>
                            <UnitMeasure></UnitMeasure>
                        </SaleItem>
                        <PrivateData VirtualID="" ActionCode="">
                            <OrderCode></OrderCode>
                            <ConsentText></ConsentText>
                            <JSON></JSON>
                            <GlobalReconciliationID></GlobalReconciliationID>
                        </PrivateData>
                        <CardValue>
                            <Track2>
                                <Ascii></Ascii>
                            </Track2>
                            <CardCircuit></CardCircuit>
                            <Instring></Instring>
                        </CardValue>
                        <Output OutDeviceTarget="PrinterReceipt">
                            <TextLine></TextLine>
                        </Output>
                    </CardServiceRequest>)

        Return lResult

    End Function
    ''' <summary>
    ''' Same approach as the request template: a new DeviceResponse document each call, with all
    ''' attributes empty apart from the output target.
    ''' </summary>
    Friend Function GetBlankDeviceResponse() As Xml.Linq.XDocument
        Dim lResult As New Xml.Linq.XDocument(
                New Xml.Linq.XDeclaration("1.0", "UTF-8", Nothing),
                <DeviceResponse RequestType="" ApplicationSender="" WorkstationID="" RequestID="" SequenceID="" OverallResult="">
                        <Output OutDeviceTarget="CashierDisplay" OutResult=""></Output>
                    </DeviceResponse>)
        Return lResult
    End Function
    Public Function ParseByteArray(baData() As Byte) As Xml.Linq.XDocument
        ' Skips the four length-prefix bytes that AllDataReceived reads and decodes the rest as
        ' UTF-8. Fewer than four bytes throws, and exactly four leaves an empty string that
        ' XDocument.Parse rejects.
        Return XDocument.Parse(System.Text.Encoding.UTF8.GetString(baData, 4, baData.Length - 4))
    End Function

    Public Function Parse(strMessage As String) As Xml.Linq.XDocument
        Return New Xml.Linq.XDocument(
                <Test></Test>)
    End Function

    Public Function GetConfirmationMessage() As Xml.Linq.XDocument
        Return New Xml.Linq.XDocument
    End Function

    ''' <summary>
    ''' Returns True only when the buffer is exactly the four prefix bytes plus the length they
    ''' declare. A buffer of four bytes or fewer, a buffer with extra bytes, or any exception gives
    ''' False.
    ''' </summary>
    Friend Function AllDataReceived(baData() As Byte) As Boolean
        Dim lResult As Boolean = True
        Try
            If baData.Length > 4 Then
                Dim bData(3) As Byte
                Array.Copy(baData, bData, 4)
                ' The prefix is big-endian; on little-endian hosts it is reversed so BitConverter
                ' reads it correctly. For example, bytes 00 00 00 0A declare 10, so a 14-byte
                ' buffer is complete.
                If BitConverter.IsLittleEndian Then
                    Array.Reverse(bData)
                End If
                Dim iLength As UInt32 = BitConverter.ToUInt32(bData, 0)
                ' lResult holds "incomplete" here, which is why the method returns its negation.
                lResult = (baData.Length <> iLength + bData.Length)
            End If
        Catch ex As Exception
            lResult = True
        End Try

        Return Not lResult
    End Function

End Module
