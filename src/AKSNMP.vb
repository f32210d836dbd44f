''' <summary>
''' Discovers devices by sending one fixed request datagram to port 161, the standard SNMP agent
''' port, and turning each reply into an sModel that is raised to the caller. Ping picks the IPv4 or
''' IPv6 socket from the address text, and each Ping method brings its socket into the connected
''' state on first use before sending. Replies come back through the socket event handlers, which
''' convert the datagram to a string and pass it to ModelDecode. ModelDecode pulls four
''' length-prefixed values out of the reply by locating fixed byte templates, then classifies the
''' device by pattern-matching its description. onDataArrival is raised only when decoding finishes
''' without an exception, while socket errors and disconnects from both sockets are forwarded
''' through the class's own events.
''' </summary>
Public Class AKSNMP
    ''' <summary>
    ''' Raised once per reply that decodes without an exception; IP is the sender address reported
    ''' by the socket and is also stored in Model.IP.
    ''' </summary>
    Public Event onDataArrival(ByVal Model As sModel, ByVal IP As String)
    ''' <summary>
    ''' Carries the socket's error text as is, from either address family.
    ''' </summary>
    Public Event onError(ByVal Description As String)
    ''' <summary>
    ''' Raised when either socket reports a disconnect, so a listener cannot tell which address
    ''' family dropped.
    ''' </summary>
    Public Event onDisconnect()

    ''' <summary>
    ''' WithEvents binds the handlers in the Socket events region; IPv4 and IPv6 traffic each keep
    ''' their own socket and their own connection state.
    ''' </summary>
    Private WithEvents SNMPSockV4 As New AKUDP
    Private WithEvents SNMPSockV6 As New AKUDP

    ''' <summary>
    ''' Sent unchanged to every target by PingV4 and PingV6, so the same bytes serve both address
    ''' families.
    ''' </summary>
    Private SNMP_Ping_Request() As Byte = {&H30, &H55, &H2, &H1, &H0, &H4, &H6, &H70, &H75, &H62, _
                                           &H6C, &H69, &H63, &HA0, &H48, &H2, &H4, &H10, &H10, &H10, _
                                           &H10, &H2, &H1, &H0, &H2, &H1, &H0, &H30, &H3A, &H30, _
                                           &HC, &H6, &H8, &H2B, &H6, &H1, &H2, &H1, &H1, &H1, _
                                           &H0, &H5, &H0, &H30, &HC, &H6, &H8, &H2B, &H6, &H1, _
                                           &H2, &H1, &H1, &H6, &H0, &H5, &H0, &H30, &HC, &H6, _
                                           &H8, &H2B, &H6, &H1, &H2, &H1, &H1, &H5, &H0, &H5, _
                                           &H0, &H30, &HE, &H6, &HA, &H2B, &H6, &H1, &H2, &H1, _
                                           &H2, &H2, &H1, &H6, &H1, &H5, &H0}

    ''' <summary>
    ''' Search templates for ModelDecode: each is converted with the socket's BytesToString and
    ''' located in the reply, and the single character after a match is read as the length of the
    ''' value that follows. Binding1 feeds Description, Binding2 Host, Binding3 Device and Binding4
    ''' MAC.
    ''' </summary>
    Private SNMP_Reply_Binding1() As Byte = {&H2B, &H6, &H1, &H2, &H1, &H1, &H1, &H0, &H4}
    Private SNMP_Reply_Binding2() As Byte = {&H2B, &H6, &H1, &H2, &H1, &H1, &H6, &H0, &H4}
    Private SNMP_Reply_Binding3() As Byte = {&H2B, &H6, &H1, &H2, &H1, &H1, &H5, &H0, &H4}
    Private SNMP_Reply_Binding4() As Byte = {&H2B, &H6, &H1, &H2, &H1, &H2, &H2, &H1, &H6, &H1, &H4}

    ''' <summary>
    ''' Filled field by field by ModelDecode on a new instance per reply, so any field a branch does
    ''' not set stays Nothing, or False for the Boolean fields.
    ''' </summary>
    Public Structure sModel
        Public Description As String
        Public Model As String
        Public ModelIcon As String
        Public Device As String
        Public DeviceIcon As String
        Public Host As String
        Public IP As String
        Public MAC As String
        ''' <summary>
        ''' NPorts and SPorts are always assigned together in the same branch; where a list has no
        ''' real entry it holds one empty string, so its Length is 1 rather than 0.
        ''' </summary>
        Public NPorts() As String
        Public SPorts() As String
        Public Reachable As Boolean
        Public UpdateFile As String
        Public Release As String
        Public Version As String
        Public AKProduct As Boolean
    End Structure

    ''' <summary>
    ''' Each query reads the flag from the socket of the matching family, so the answer depends on
    ''' that socket's own detection.
    ''' </summary>
    Public Function SupportIPv4() As Boolean
        Return SNMPSockV4.SupportIPv4
    End Function

    Public Function SupportIPv6() As Boolean
        Return SNMPSockV6.SupportIPv6
    End Function

    ''' <summary>
    ''' Does nothing when the IPv4 socket reports no IPv4 support; any exception from connecting or
    ''' sending ends the call without raising onError, so a failed ping is silent to the caller.
    ''' </summary>
    Public Sub PingV4(ByVal IP As String)
        Try
            If SNMPSockV4.SupportIPv4 Then
                ' Only a socket already in sckConnected sends directly; any other state goes
                ' through Connect first, so after the first ping later pings reuse the same
                ' socket.
                If SNMPSockV4.State = AKTCPState.sckConnected Then
                    SNMPSockV4.SendData(SNMP_Ping_Request, IP, 161)
                Else
                    ' Connect gets an empty host and zeros; the destination comes from the IP
                    ' argument of SendData on the next line. Asynchronous receive is started in
                    ' the onConnect handler below, not here.
                    SNMPSockV4.Connect("", 0, 0)
                    SNMPSockV4.SendData(SNMP_Ping_Request, IP, 161)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same flow as PingV4 on the IPv6 socket, gated by its IPv6 support flag and opened with
    ''' ConnectIPv6.
    ''' </summary>
    Public Sub PingV6(ByVal IP As String)
        Try
            If SNMPSockV6.SupportIPv6 Then
                If SNMPSockV6.State = AKTCPState.sckConnected Then
                    SNMPSockV6.SendData(SNMP_Ping_Request, IP, 161)
                Else
                    SNMPSockV6.ConnectIPv6("", 0, 0)
                    SNMPSockV6.SendData(SNMP_Ping_Request, IP, 161)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub Ping(ByVal IP As String)
        If IP.Contains(":") Then
            PingV6(IP)
        Else
            PingV4(IP)
        End If
    End Sub

    ''' <summary>
    ''' Closes only sockets that are in sckConnected and leaves sockets in any other state alone;
    ''' exceptions from Close are discarded.
    ''' </summary>
    Public Sub Close()
        Try
            If SNMPSockV6.State = AKTCPState.sckConnected Then SNMPSockV6.Close()
            If SNMPSockV4.State = AKTCPState.sckConnected Then SNMPSockV4.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when every step ran without an exception, and the caller raises
    ''' onDataArrival only then. s is ByRef so the caller's fresh sModel receives the fields; socket
    ''' is used only to convert the templates with the same BytesToString that produced Data, so
    ''' template and reply characters match.
    ''' </summary>
    Private Function ModelDecode(ByVal Data As String, ByVal IP As String, ByRef s As sModel, ByVal socket As AKUDP) As Boolean
        Dim i As Integer = 0
        Dim ln As Integer = 0
        Dim Template As String = ""
        Dim Family As String = ""
        Dim Res As Boolean = False

        Try
            ' Each of the four lookups follows the same steps; InStr is 1-based and returns 0 when
            ' the template is absent, and a missing template leaves that field as an empty string
            ' rather than Nothing.
            Template = socket.BytesToString(SNMP_Reply_Binding1)
            i = InStr(Data, Template)
            If i > 0 Then
                ' Worked example: if a 9-character template starts at position 20, the length
                ' character is number 29 and the value is the ln characters starting at 30. A
                ' match at the very end of the reply makes Mid$ return an empty string, Asc then
                ' throws, and control jumps to the Catch, so the whole reply is dropped.
                ln = Asc(Mid$(Data, i + Template.Length, 1))
                ' Uppercased so it can be tested against the uppercase Like patterns below; Host,
                ' Device and MAC keep the case they had in the reply.
                s.Description = UCase$(Mid$(Data, i + Template.Length + 1, ln))
            Else
                s.Description = ""
            End If

            Template = socket.BytesToString(SNMP_Reply_Binding2)
            i = InStr(Data, Template)
            If i > 0 Then
                ln = Asc(Mid$(Data, i + Template.Length, 1))
                s.Host = Mid$(Data, i + Template.Length + 1, ln)
            Else
                s.Host = ""
            End If

            Template = socket.BytesToString(SNMP_Reply_Binding3)
            i = InStr(Data, Template)
            If i > 0 Then
                ln = Asc(Mid$(Data, i + Template.Length, 1))
                s.Device = Mid$(Data, i + Template.Length + 1, ln)
            Else
                s.Device = ""
            End If

            Template = socket.BytesToString(SNMP_Reply_Binding4)
            i = InStr(Data, Template)
            If i > 0 Then
                ln = Asc(Mid$(Data, i + Template.Length, 1))
                ' Binding4 is 11 bytes, so the length character sits 11 characters after the
                ' match; the MAC is kept as the raw reply characters, not formatted as hex text.
                s.MAC = Mid$(Data, i + Template.Length + 1, ln)
            Else
                s.MAC = ""
            End If

            ' Set before classification, so every path that gets this far carries the sender
            ' address.
            s.IP = IP

            ' This test must stay ahead of the plain XXL test below, because every SXL description
            ' also matches "*NORNERIO-STACK-XXL*".
            If s.Description Like "*NORNERIO-STACK-XXL/SXL*" Then
                ' Release and Version are the fourth and fifth comma-separated fields, trimmed:
                ' "A, B, C, R2, V7" gives Release "R2" and Version "V7". With fewer than five
                ' fields both stay Nothing.
                Dim Dx() As String = s.Description.Split(","c)
                If Dx.Count >= 5 Then
                    s.Release = Trim(Dx(3))
                    s.Version = Trim(Dx(4))
                End If
                s.AKProduct = True

                ' The first matching pattern wins, so a description containing both NANO and EVA
                ' takes the NANO branch; the EVA test near the end only catches descriptions that
                ' none of the earlier tests matched.
                If s.Description Like "*NANO*" Then
                    s.Model = "XT-NANO-SXL"
                    s.ModelIcon = "XT-NANO"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*PICO*" Then
                    s.Model = "XT-PICO-SXL"
                    s.ModelIcon = "XT-PICO"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*FEMTO*" Then
                    s.Model = "XT-FEMTO-SXL"
                    s.ModelIcon = "FEMTO"
                    s.DeviceIcon = "FEMTO"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*COMPOINT*" Then
                    s.Model = "COMPOINT-SXL"
                    s.ModelIcon = "COMPOINT-SXL"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*CONLINE*" Then
                    s.Model = "CONLINE-V24-SXL"
                    s.ModelIcon = "CONLINE-V24"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002"}
                    Dim p1() As String = {"11011"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*DINRAIL*" Then
                    s.Model = "NORNERIO-DINRAIL-SXL"
                    s.ModelIcon = "DINRAIL"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*RAILPORT*" Then
                    s.Model = "NORNERIO-RAILPORT-SXL"
                    s.ModelIcon = "RAILPORT"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*SOCKETSWITCH-AKN*" Then
                    s.Model = "NORNERIO-SOCKETSWITCH-SXL"
                    s.ModelIcon = "SOCKETSWITCH"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002"}
                    Dim p1() As String = {"11011"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*SOCKETSWITCH-SYSATRO*" Then
                    s.Model = "SYSATRO-SOCKETSWITCH-SXL"
                    s.ModelIcon = "SOCKETSWITCH"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002"}
                    Dim p1() As String = {"11011"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*POWERSWITCH-AKN*" Then
                    s.Model = "NORNERIO-POWERSWITCH-SXL"
                    s.ModelIcon = "POWERSWITCH"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*POWERSWITCH-SYSATRO*" Then
                    s.Model = "SYSATRO-POWERSWITCH-SXL"
                    s.ModelIcon = "POWERSWITCH"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*MICRO-SXL*" Then
                    s.Model = "XT-MICRO-SXL"
                    s.ModelIcon = "MINIC"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"9100"}
                    Dim p1() As String = {"11111"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*MINI-SXL*" Then
                    s.Model = "XT-MINI-SXL"
                    s.ModelIcon = "MINIC"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"9100"}
                    Dim p1() As String = {"11111"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*OEM6*" Then
                    s.Model = "PP2000"
                    s.ModelIcon = "PRINTER"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"9100"}
                    Dim p1() As String = {"11111"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*EVA*" Then
                    s.Model = "EVA-KIT-SXL"
                    s.ModelIcon = "EVA-KIT"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                Else
                    Family = "SXL"
                    s.Model = "NORNERIO-CUSTOMER-SXL"
                    s.ModelIcon = "ANDERE"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                End If

            ElseIf s.Description Like "*NORNERIO-STACK-XXL*" Then
                Dim Dx() As String = s.Description.Split(","c)
                If Dx.Count >= 5 Then
                    s.Release = Trim(Dx(3))
                    s.Version = Trim(Dx(4))
                End If
                s.AKProduct = True

                ' Family is fixed here from the -XXR marker and then appended to most model names
                ' in the next chain, so a -XXR description that also contains PICO gets a model
                ' name ending in -XXR. The default set here stays when none of the later tests
                ' match.
                If s.Description Like "*-XXR*" Then
                    Family = "XXR"
                    s.Model = "NORNERIO-CUSTOMER-XXR"
                    s.ModelIcon = "ANDERE"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                Else
                    Family = "XXL"
                    s.Model = "NORNERIO-CUSTOMER-XXL"
                    s.ModelIcon = "ANDERE"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                End If

                ' The first three tests also require DEVICE SERVER; without it an EVA, NANO or
                ' COMPOINT description falls through to the remaining tests and otherwise keeps
                ' the customer default set above.
                If s.Description Like "*EVA*" And s.Description Like "*DEVICE SERVER*" Then
                    s.Model = "EVA-KIT-" & Family
                    s.ModelIcon = "EVA-KIT"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*NANO*" And s.Description Like "*DEVICE SERVER*" Then
                    s.Model = "XT-NANO-" & Family
                    s.ModelIcon = "XT-NANO"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*COMPOINT*" And s.Description Like "*DEVICE SERVER*" Then
                    s.Model = "COMPOINT-" & Family
                    s.ModelIcon = "COMPOINT-" & Family
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*PICO*" Then
                    s.Model = "XT-PICO-" & Family
                    s.ModelIcon = "XT-PICO"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*CONLINE*" Then
                    s.Model = "NORNERIO-CONLINE-V24-" & Family
                    s.ModelIcon = "CONLINE-V24"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002"}
                    Dim p1() As String = {"11011"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*DINRAIL*" Then
                    s.Model = "NORNERIO-DINRAIL-" & Family
                    s.ModelIcon = "DINRAIL"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*RAILPORT*" Then
                    s.Model = "NORNERIO-RAILPORT-" & Family
                    s.ModelIcon = "RAILPORT"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*POWERSWITCH-AKN*" Then
                    s.Model = "NORNERIO-POWERSWITCH-XXR"
                    s.ModelIcon = "POWERSWITCH"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*POWERSWITCH-SYSATRO*" Then
                    s.Model = "SYSATRO-POWERSWITCH-XXR"
                    s.ModelIcon = "POWERSWITCH"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                ElseIf s.Description Like "*POWERSWITCH*" Then
                    s.Model = "NORNERIO-POWERSWITCH-XXR"
                    s.ModelIcon = "POWERSWITCH"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11011", "22022"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.REL"
                End If

            ElseIf s.Description Like "*XT-MACRO*" Then
                Dim Dx() As String = s.Description.Split(","c)
                If Dx.Count >= 5 Then
                    s.Release = Trim(Dx(3))
                    s.Version = Trim(Dx(4))
                End If
                s.AKProduct = True
                ' Cleared first so that a description with no recognised numbered suffix ends with
                ' no update file pattern; its Model, icons and ports then stay Nothing.
                s.UpdateFile = ""

                ' Each numbered suffix selects its own model, port lists and update file
                ' extension; if a description contained several suffixes, the first one in this
                ' order would win.
                If s.Description Like "*XT-MACRO-01*" Then
                    s.Model = "NORNERIO-COMPOINT-II-AS"
                    s.ModelIcon = "COMPOINT-AS"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11111", "22222"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.MV2"
                ElseIf s.Description Like "*XT-MACRO-02*" Then
                    s.Model = "XT-MICRO-II-C"
                    s.ModelIcon = "XT-MINI-C"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002"}
                    ' SPorts holds one empty string here, so callers see a Length of 1 rather than
                    ' 0.
                    Dim p1() As String = {""}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.MC1"
                ElseIf s.Description Like "*XT-MACRO-03*" Then
                    s.Model = "NORNERIO-COMPOINT-II-S"
                    s.ModelIcon = "COMPOINT-AS"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002", "1003"}
                    Dim p1() As String = {"11111", "22222"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.MV1"
                ElseIf s.Description Like "*XT-MACRO-04*" Then
                    s.Model = "XT-MICRO-II-OEM"
                    s.ModelIcon = "XT-OEM"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002"}
                    Dim p1() As String = {"11111"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.MV1"
                ElseIf s.Description Like "*XT-MACRO-05*" Then
                    s.Model = "XT-MICRO-II-SOC"
                    s.ModelIcon = "XT-SOC"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002"}
                    Dim p1() As String = {""}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.MV1"
                ElseIf s.Description Like "*XT-MACRO-06*" Then
                    s.Model = "NORNERIO-CONLINE-USB"
                    s.ModelIcon = "CONLINE-USB"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002"}
                    Dim p1() As String = {""}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.MU1"
                ElseIf s.Description Like "*XT-MACRO-07*" Then
                    s.Model = "NORNERIO-CONLINE-V24"
                    s.ModelIcon = "CONLINE-V24"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002"}
                    Dim p1() As String = {"11111"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.MV1"
                ElseIf s.Description Like "*XT-MACRO-08*" Then
                    s.Model = "XT-MICRO-II-V"
                    s.ModelIcon = "XT-MINI-V"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002"}
                    Dim p1() As String = {"11111"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.MV1"
                ElseIf s.Description Like "*XT-MACRO-09*" Then
                    s.Model = "XT-NANO"
                    s.ModelIcon = "XT-NANO"
                    s.DeviceIcon = "BOARD"
                    Dim p() As String = {"1002"}
                    Dim p1() As String = {"11111"}
                    s.NPorts = p
                    s.SPorts = p1
                    s.UpdateFile = "*.MN1"
                End If

            ElseIf s.Description Like "*HP ETHERNET*" Or s.Description Like "*KYOCERA*" Or s.Description Like "*BROTHER*" Then
                s.AKProduct = False
                ' Overwrites any Host value read through Binding2 with the whole uppercased
                ' description.
                s.Host = s.Description
                s.Model = "PRINTER"
                s.ModelIcon = "PRINTER"
                s.DeviceIcon = "CARD"
                Dim p() As String = {"9100"}
                Dim p1() As String = {""}
                s.NPorts = p
                s.SPorts = p1
                s.UpdateFile = ""
                ' Cleared explicitly because no comma parsing runs in this branch.
                s.Release = ""
                s.Version = ""
            Else
                s.AKProduct = False
                s.Host = s.Description
                s.Model = "UNKNOWN"
                s.ModelIcon = "UNKNOWN"
                s.DeviceIcon = "UNKNOWN"
                Dim p() As String = {""}
                Dim p1() As String = {""}
                s.NPorts = p
                s.SPorts = p1
                s.UpdateFile = ""
                s.Release = ""
                s.Version = ""
            End If

            ' Reached only if no step above threw; any exception skips it and the function returns
            ' False.
            Res = True
        Catch ex As Exception

        End Try
        Return Res
    End Function

#Region "Socket events"
    ''' <summary>
    ''' Asynchronous receive is started from the socket's connect event rather than from PingV4
    ''' itself, and the replies it receives arrive in SNMPSock_DataArrivalV4.
    ''' </summary>
    Private Sub SNMPSock_ConnectV4() Handles SNMPSockV4.onConnect
        SNMPSockV4.StartAsyncReceive()
    End Sub

    Private Sub SNMPSock_DisconnectV4() Handles SNMPSockV4.onDisconnect
        RaiseEvent onDisconnect()
    End Sub

    Private Sub SNMPSock_ErrorV4(ByVal Description As String) Handles SNMPSockV4.onError
        RaiseEvent onError(Description)
    End Sub

    ''' <summary>
    ''' Converts the datagram with this socket's BytesToString, the same conversion ModelDecode
    ''' applies to its templates, and raises onDataArrival with the sender's IP only when
    ''' ModelDecode returns True.
    ''' </summary>
    Private Sub SNMPSock_DataArrivalV4(ByVal Data() As Byte, ByVal Count As Integer, ByVal IP As String, ByVal Port As Integer) Handles SNMPSockV4.onDataArrival
        Dim ModelStr As String
        ' A new sModel per datagram keeps fields from an earlier reply out of this one.
        Dim ModelInfo As New sModel
        ModelStr = SNMPSockV4.BytesToString(Data)
        If ModelDecode(ModelStr, IP, ModelInfo, SNMPSockV4) Then RaiseEvent onDataArrival(ModelInfo, IP)
    End Sub

    ''' <summary>
    ''' IPv6 counterpart of SNMPSock_ConnectV4, started from the IPv6 socket's connect event.
    ''' </summary>
    Private Sub SNMPSock_ConnectV6() Handles SNMPSockV6.onConnect
        SNMPSockV6.StartAsyncReceive()
    End Sub

    Private Sub SNMPSock_DisconnectV6() Handles SNMPSockV6.onDisconnect
        RaiseEvent onDisconnect()
    End Sub

    Private Sub SNMPSock_ErrorV6(ByVal Description As String) Handles SNMPSockV6.onError
        RaiseEvent onError(Description)
    End Sub

    ''' <summary>
    ''' Same decoding path as SNMPSock_DataArrivalV4, using the IPv6 socket for the string
    ''' conversion.
    ''' </summary>
    Private Sub SNMPSock_DataArrivalV6(ByVal Data() As Byte, ByVal Count As Integer, ByVal IP As String, ByVal Port As Integer) Handles SNMPSockV6.onDataArrival
        Dim ModelStr As String
        Dim ModelInfo As New sModel
        ModelStr = SNMPSockV6.BytesToString(Data)
        If ModelDecode(ModelStr, IP, ModelInfo, SNMPSockV6) Then RaiseEvent onDataArrival(ModelInfo, IP)
    End Sub
#End Region
End Class
