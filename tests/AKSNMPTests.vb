''' <summary>
''' Each test plays the device: a UdpClient on port 161 of the loopback answers AKSNMP's request.
''' xunit runs the tests of one class one at a time, so only one binds port 161 at once.
''' </summary>
Public Class AKSNMPTests
    Implements IDisposable

    Private Shared ReadOnly SysDescr() As Byte = {&H2B, 6, 1, 2, 1, 1, 1, 0}
    Private Shared ReadOnly SysLocation() As Byte = {&H2B, 6, 1, 2, 1, 1, 6, 0}
    Private Shared ReadOnly SysName() As Byte = {&H2B, 6, 1, 2, 1, 1, 5, 0}
    Private Shared ReadOnly IfPhysAddress() As Byte = {&H2B, 6, 1, 2, 1, 2, 2, 1, 6, 1}
    Private Const MAC As String = ChrW(0) & ChrW(&H20) & ChrW(&H4A) & ChrW(&HB1) & ChrW(2) & ChrW(3)

    Private ReadOnly SNMP As New AKSNMP
    ''' <summary>
    ''' The handlers may run off the test thread; TryTake lets a test wait for them with a timeout.
    ''' </summary>
    Private ReadOnly Models As New BlockingCollection(Of (Model As AKSNMP.sModel, IP As String))
    Private ReadOnly Errors As New BlockingCollection(Of String)
    Private ReadOnly Disconnects As New BlockingCollection(Of Boolean)

    Public Sub New()
        AddHandler SNMP.onDataArrival, Sub(m, ip) Models.Add((m, ip))
        AddHandler SNMP.onError, Sub(d) Errors.Add(d)
        AddHandler SNMP.onDisconnect, Sub() Disconnects.Add(True)
    End Sub

    ''' <summary>
    ''' xunit makes a new instance for each test and disposes it afterwards, so each test's AKSNMP
    ''' is closed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SNMP.Close()
    End Sub

    ''' <summary>
    ''' Builds tag, one length byte, then the content, so Tlv(6, {1, 2}) gives {6, 2, 1, 2}; CByte
    ''' throws OverflowException for content over 255 bytes, so every reply built here must stay
    ''' below that.
    ''' </summary>
    Private Shared Function Tlv(ByVal Tag As Byte, ByVal Content() As Byte) As Byte()
        Return New Byte() {Tag, CByte(Content.Length)}.Concat(Content).ToArray()
    End Function

    Private Shared Function VarBind(ByVal Oid() As Byte, ByVal Value As String) As Byte()
        ' For SysName and "Board7" the inner parts are 10 and 8 bytes, so the result is 20 bytes;
        ' Latin1 turns each character into one byte, which keeps MAC at six bytes.
        Return Tlv(&H30, Tlv(6, Oid).Concat(Tlv(4, Text.Encoding.Latin1.GetBytes(Value))).ToArray())
    End Function

    Private Shared Function Reply(ByVal Description As String) As Byte()
        ' Only the description varies, and a "Linux box" reply comes to 86 bytes; the fixed
        ' location and name are what the tests expect back as Host and Device.
        Return Tlv(&H30, VarBind(SysDescr, Description).Concat(VarBind(SysLocation, "Lab 2")) _
            .Concat(VarBind(SysName, "Board7")).Concat(VarBind(IfPhysAddress, MAC)).ToArray())
    End Function

    ''' <summary>
    ''' Binds port 161 on Local, then answers one request that asks for the four values with each
    ''' of Replies, in order.
    ''' </summary>
    Private Shared Function Device(ByVal Local As IPAddress, ByVal ParamArray Replies()() As Byte) As Task
        ' The port is bound before Task.Run returns, so it is already listening when Ask pings;
        ' with the bind inside the task, the request could arrive first and be lost.
        Dim u As New UdpClient(New IPEndPoint(Local, 161))
        ' With no request within five seconds, Receive throws, the task faults and Answering.Wait
        ' in Ask fails the test.
        u.Client.ReceiveTimeout = 5000
        Return Task.Run(Sub()
                            Using u
                                Dim From As IPEndPoint = Nothing
                                Dim Request() As Byte = u.Receive(From)
                                ' One character per byte, so Contains finds each encoded OID as a
                                ' byte run; if any is missing, nothing is sent and Ask times out
                                ' with "no onDataArrival".
                                Dim Asked As String = Text.Encoding.Latin1.GetString(Request)
                                For Each Oid In {SysDescr, SysLocation, SysName, IfPhysAddress}
                                    If Not Asked.Contains(Text.Encoding.Latin1.GetString(Tlv(6, Oid))) Then Return
                                Next
                                For Each r In Replies
                                    u.Send(r, r.Length, From)
                                Next
                            End Using
                        End Sub)
    End Function

    Private Function Ask(ByVal IP As String, ByVal Local As IPAddress, ByVal ParamArray Replies()() As Byte) As (Model As AKSNMP.sModel, IP As String)
        Dim Answering As Task = Device(Local, Replies)
        SNMP.Ping(IP)
        ' Waits until every reply has been sent, or the device gave up, before looking for the
        ' event.
        Answering.Wait()
        Dim Got As (Model As AKSNMP.sModel, IP As String) = Nothing
        Assert.True(Models.TryTake(Got, 5000), "no onDataArrival")
        Return Got
    End Function

    <Fact>
    Public Sub PingIPv4_RaisesDecodedModel()
        Dim Got = Ask("127.0.0.1", IPAddress.Loopback, Reply("Nornerio-Stack-XXL/SXL XT-Nano, A, B, R1.5, V3.2"))
        ' Both the event's IP argument and the model's own IP are expected to be the pinged
        ' address.
        Assert.Equal("127.0.0.1", Got.IP)
        Assert.Equal("127.0.0.1", Got.Model.IP)
        Assert.Equal("XT-NANO-SXL", Got.Model.Model)
        Assert.Equal("R1.5", Got.Model.Release)
        Assert.Equal("V3.2", Got.Model.Version)
        Assert.Equal("Lab 2", Got.Model.Host)
        Assert.Equal("Board7", Got.Model.Device)
        Assert.Equal(MAC, Got.Model.MAC)
        Assert.Equal({"1002", "1003"}, Got.Model.NPorts)
        Assert.True(Got.Model.AKProduct)
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub PingIPv6_RaisesModelWithFamily()
        ' Binding the IPv6 loopback needs OS support for that family.
        Assert.True(SNMP.SupportIPv4())
        Assert.True(SNMP.SupportIPv6())
        Dim Got = Ask("::1", IPAddress.IPv6Loopback, Reply("Nornerio-Stack-XXL-XXR XT-Pico, A, B, R2, V1"))
        Assert.Equal("::1", Got.IP)
        Assert.Equal("XT-PICO-XXR", Got.Model.Model)
        Assert.Equal("V1", Got.Model.Version)
    End Sub

    ''' <summary>
    ''' Each row gives a description and the Model, Host, UpdateFile and Release it should decode
    ''' to; in the last two rows Host is the upper-cased description instead of the location.
    ''' </summary>
    <Theory>
    <InlineData("Nornerio-Stack-XXL/SXL custom", "NORNERIO-CUSTOMER-SXL", "Lab 2", "*.REL", Nothing)>
    <InlineData("Nornerio-Stack-XXL XT-Nano, A, B, R3, V4", "NORNERIO-CUSTOMER-XXL", "Lab 2", "*.REL", "R3")>
    <InlineData("Nornerio-Stack-XXL-XXR Railport, A, B, R1, V2", "NORNERIO-RAILPORT-XXR", "Lab 2", "*.REL", "R1")>
    <InlineData("XT-Macro-03, A, B, R5, V6", "NORNERIO-COMPOINT-II-S", "Lab 2", "*.MV1", "R5")>
    <InlineData("Kyocera FS-1020", "PRINTER", "KYOCERA FS-1020", "", "")>
    <InlineData("Linux box", "UNKNOWN", "LINUX BOX", "", "")>
    Public Sub ModelDecode_FollowsItsBranches(ByVal Description As String, ByVal Model As String, ByVal Host As String, ByVal UpdateFile As String, ByVal Release As String)
        Dim Got = Ask("127.0.0.1", IPAddress.Loopback, Reply(Description))
        Assert.Equal(Model, Got.Model.Model)
        Assert.Equal(Host, Got.Model.Host)
        Assert.Equal(UpdateFile, Got.Model.UpdateFile)
        Assert.Equal(Release, Got.Model.Release)
    End Sub

    <Fact>
    Public Sub ReplyEndingAfterTemplate_IsDropped()
        ' A datagram that stops right after a lone byte 4 must raise nothing, while the full reply
        ' after it still decodes.
        Dim Truncated() As Byte = Tlv(6, SysDescr).Concat({CByte(4)}).ToArray()
        Dim Got = Ask("127.0.0.1", IPAddress.Loopback, Truncated, Reply("Linux box"))
        Assert.Equal("LINUX BOX", Got.Model.Description)
        ' The model taken in Ask was the only one, so the truncated datagram raised none.
        Assert.Empty(Models)
    End Sub

    <Fact>
    Public Sub PingEmptyAddress_RaisesOnError()
        ' An empty address is expected to raise onError with a non-empty text within five seconds.
        SNMP.Ping("")
        Dim Description As String = Nothing
        Assert.True(Errors.TryTake(Description, 5000), "no onError")
        Assert.NotEmpty(Description)
    End Sub

    <Fact>
    Public Sub Close_RaisesOnDisconnect_AndPingOpensAgain()
        Ask("127.0.0.1", IPAddress.Loopback, Reply("Linux box"))
        SNMP.Close()
        ' Ping must open the socket again after Close, and closing must raise no onError.
        Assert.True(Disconnects.TryTake(Nothing, 5000), "no onDisconnect")
        Dim Got = Ask("127.0.0.1", IPAddress.Loopback, Reply("Kyocera FS-1020"))
        Assert.Equal("PRINTER", Got.Model.Model)
        Assert.Empty(Errors)
    End Sub
End Class
