' Stand-in for network cameras (devices): plays every camera in cameras.txt on its own loopback
' address. It answers Panasonic (UDP 10670), Sony (UDP 2380), SSDP (UDP 1900, with an HTTP device
' description on port 49152 of the camera's address; an "ssdp" device answers the search but serves
' no description) and WS-Discovery (UDP 3702), replying from the camera's address, and sends each
' Canon camera's DHCP request to UDP 67 of 127.0.0.1 every three seconds (a camera with no address
' yet sends it from any address, without option 50). Every packet is built from the camera data, in
' the formats Form1.vb and cs_UPnP.vb parse.
Module CameraStandIn

    Class Camera
        Public Protocol, Address, MAC, Port, Title, Model, Maker, Description As String
    End Class

    Private Cameras As New List(Of Camera)

    Sub Main(args As String())
        Dim dataFile As String = If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cameras.txt"))
        For Each line As String In IO.File.ReadAllLines(dataFile)
            If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
            Dim f As String() = line.Split(","c)
            Cameras.Add(New Camera With {.Protocol = f(0), .Address = f(1), .MAC = f(2), .Port = f(3), .Title = f(4),
                                         .Model = f(5), .Maker = f(6), .Description = If(f.Length > 7, f(7), "")})
        Next
        Listen(10670, "panasonic", AddressOf PanasonicReply)
        Listen(2380, "sony", AddressOf SonyReply)
        Listen(1900, "ssdp upnp", AddressOf SsdpReply)
        Listen(3702, "onvif", AddressOf OnvifReply)
        For Each c As Camera In CamerasOf("upnp")
            ServeDescription(c)
        Next
        Console.WriteLine("ready: " & Cameras.Count & " cameras from " & dataFile)
        Do
            For Each c As Camera In CamerasOf("dhcp")
                Dim request As Byte() = DhcpRequest(c)
                Using sender As New UdpClient(New IPEndPoint(If(c.Address = "", IPAddress.Any, IPAddress.Parse(c.Address)), 0))
                    sender.Send(request, request.Length, "127.0.0.1", 67)
                End Using
            Next
            Threading.Thread.Sleep(3000)
        Loop
    End Sub

    ''' <summary>The cameras of the protocol, or of any of the protocols that it names separated by spaces.</summary>
    Private Function CamerasOf(protocol As String) As IEnumerable(Of Camera)
        Return Cameras.Where(Function(c) protocol.Split(" "c).Contains(c.Protocol))
    End Function

    ''' <summary>Answers each request to the port with one reply per camera of the protocol, sent from the camera's address.</summary>
    Private Sub Listen(port As Integer, protocol As String, reply As Func(Of Camera, Byte(), Byte()))
        Dim server As New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
        Dim t As New Threading.Thread(
            Sub()
                Do
                    Dim from As IPEndPoint = Nothing
                    Dim request As Byte() = server.Receive(from)
                    For Each c As Camera In CamerasOf(protocol)
                        Dim answer As Byte() = reply(c, request)
                        If answer Is Nothing Then Continue For
                        Using sender As New UdpClient(New IPEndPoint(IPAddress.Parse(c.Address), 0))
                            sender.Send(answer, answer.Length, from)
                        End Using
                    Next
                Loop
            End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Function MacBytes(c As Camera) As Byte()
        Return Enumerable.Range(0, 6).Select(Function(i) Convert.ToByte(c.MAC.Substring(i * 2, 2), 16)).ToArray()
    End Function

    Private Function Uuid(c As Camera) As String
        Return "uuid:00000000-0000-1000-8000-" & c.MAC.ToLower()
    End Function

    ' Reply: byte 0 = 0, bytes 4-5 = 00 0E, MAC at 6-11, entries [00, tag, length hi, length lo, value] from 48.
    Private Function PanasonicReply(c As Camera, request As Byte()) As Byte()
        If request.Length < 6 OrElse request(5) <> &HD Then Return Nothing
        Dim packet As New List(Of Byte)(New Byte(47) {})
        packet(1) = 1
        packet(5) = &HE
        Dim mac As Byte() = MacBytes(c)
        For i As Integer = 0 To 5
            packet(6 + i) = mac(i)
        Next
        Dim port As Integer = CInt(c.Port)
        AddEntry(packet, &H20, IPAddress.Parse(c.Address).GetAddressBytes())
        AddEntry(packet, &H25, {CByte(port \ 256), CByte(port Mod 256)})
        AddEntry(packet, &HA7, Padded(c.Title))
        AddEntry(packet, &HA8, Padded(c.Model))
        Return packet.ToArray()
    End Function

    Private Sub AddEntry(packet As List(Of Byte), tag As Byte, value As Byte())
        packet.AddRange({0, tag, CByte(value.Length \ 256), CByte(value.Length Mod 256)})
        packet.AddRange(value)
    End Sub

    Private Function Padded(text As String) As Byte()
        Dim value(15) As Byte
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
        Array.Copy(bytes, value, Math.Min(16, bytes.Length))
        Return value
    End Function

    ' Reply: 02, lines "KEY:value" each ended by FF, then 03.
    Private Function SonyReply(c As Camera, request As Byte()) As Byte()
        If Not Encoding.ASCII.GetString(request).Contains("ENQ:allinfo") Then Return Nothing
        Dim mac As String = String.Join("-", MacBytes(c).Select(Function(b) b.ToString("X2")))
        Dim packet As New List(Of Byte) From {2}
        For Each line As String In {"MAC:" & mac, "MODEL:" & c.Model, "IPADR:" & c.Address, "WEBPORT:" & c.Port}
            packet.AddRange(Encoding.ASCII.GetBytes(line))
            packet.Add(&HFF)
        Next
        packet.Add(3)
        Return packet.ToArray()
    End Function

    Private Function DescriptionUrl(c As Camera) As String
        Return "http://" & c.Address & ":49152/rootdesc.xml"
    End Function

    Private Function SsdpReply(c As Camera, request As Byte()) As Byte()
        ' Every M-SEARCH gets a reply whatever its ST header asks for, and the reply always says
        ' upnp:rootdevice, unlike a real UPnP device, which answers only a search target it
        ' matches.
        If Not Encoding.ASCII.GetString(request).StartsWith("M-SEARCH") Then Return Nothing
        Return Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "CACHE-CONTROL: max-age=1800" & vbCrLf & "EXT:" & vbCrLf &
                                       "Location: " & DescriptionUrl(c) & vbCrLf & "ST: upnp:rootdevice" & vbCrLf &
                                       "USN: " & Uuid(c) & "::upnp:rootdevice" & vbCrLf & vbCrLf)
    End Function

    ''' <summary>Serves the camera's UPnP device description at its LOCATION.</summary>
    Private Sub ServeDescription(c As Camera)
        Dim x As Func(Of String, String) = AddressOf Security.SecurityElement.Escape
        Dim body As Byte() = Encoding.UTF8.GetBytes(
            "<?xml version=""1.0""?><root xmlns=""urn:schemas-upnp-org:device-1-0""><specVersion><major>1</major><minor>0</minor></specVersion>" &
            "<device><deviceType>urn:schemas-upnp-org:device:Basic:1</deviceType><friendlyName>" & x(c.Title) & "</friendlyName>" &
            "<manufacturer>" & x(c.Maker) & "</manufacturer><modelDescription>" & x(c.Description) & "</modelDescription>" &
            "<modelName>" & x(c.Title) & "</modelName><modelNumber>" & x(c.Model) & "</modelNumber><UDN>" & Uuid(c) & "</UDN>" &
            "<presentationURL>http://" & c.Address & ":" & c.Port & "/index.html</presentationURL></device></root>")
        Dim http As New HttpListener()
        http.Prefixes.Add(DescriptionUrl(c).Replace("rootdesc.xml", ""))
        http.Start()
        Dim t As New Threading.Thread(
            Sub()
                Do
                    Dim context As HttpListenerContext = http.GetContext()
                    context.Response.ContentType = "text/xml; charset=utf-8"
                    context.Response.OutputStream.Write(body, 0, body.Length)
                    context.Response.Close()
                Loop
            End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Function OnvifReply(c As Camera, request As Byte()) As Byte()
        Dim text As String = Encoding.UTF8.GetString(request)
        ' Any message that contains Probe gets a reply, with no check of the Types it asks for,
        ' unlike a real WS-Discovery device, which answers only probes whose types it matches.
        If Not text.Contains("Probe") Then Return Nothing
        Dim messageId As String = RegularExpressions.Regex.Match(text, "MessageID>([^<]*)<").Groups(1).Value
        Return Encoding.UTF8.GetBytes(
            "<?xml version=""1.0"" encoding=""UTF-8""?><s:Envelope xmlns:s=""http://www.w3.org/2003/05/soap-envelope"" " &
            "xmlns:wsa=""http://schemas.xmlsoap.org/ws/2004/08/addressing"" xmlns:d=""http://schemas.xmlsoap.org/ws/2005/04/discovery"" " &
            "xmlns:dn=""http://www.onvif.org/ver10/network/wsdl""><s:Header><wsa:MessageID>uuid:" & Guid.NewGuid().ToString() & "</wsa:MessageID>" &
            "<wsa:RelatesTo>" & messageId & "</wsa:RelatesTo><wsa:Action>http://schemas.xmlsoap.org/ws/2005/04/discovery/ProbeMatches</wsa:Action></s:Header>" &
            "<s:Body><d:ProbeMatches><d:ProbeMatch><wsa:EndpointReference><wsa:Address>urn:" & Uuid(c) & "</wsa:Address></wsa:EndpointReference>" &
            "<d:Types>dn:NetworkVideoTransmitter</d:Types><d:Scopes>onvif://www.onvif.org/type/video_encoder onvif://www.onvif.org/hardware/" &
            Uri.EscapeDataString(c.Model) & " onvif://www.onvif.org/name/" & Uri.EscapeDataString(c.Title) & "</d:Scopes>" &
            "<d:XAddrs>http://" & c.Address & ":" & c.Port & "/onvif/device_service</d:XAddrs><d:MetadataVersion>1</d:MetadataVersion>" &
            "</d:ProbeMatch></d:ProbeMatches></s:Body></s:Envelope>")
    End Function

    ' BOOTP request with options from 240: 53 (DHCPDISCOVER), 61 (type 1 + MAC), 50 (IP, when it has one), 241 (sub-entry 0x21: model), 255.
    Private Function DhcpRequest(c As Camera) As Byte()
        Dim header(239) As Byte
        header(0) = 1
        header(1) = 1
        header(2) = 6
        BitConverter.GetBytes(Environment.TickCount).CopyTo(header, 4)
        Dim mac As Byte() = MacBytes(c)
        mac.CopyTo(header, 28)
        Dim cookie As Byte() = {99, 130, 83, 99}
        cookie.CopyTo(header, 236)
        Dim model As Byte() = Encoding.ASCII.GetBytes(c.Model)
        Dim packet As New List(Of Byte)(header)
        packet.AddRange({53, 1, 1, 61, 7, 1})
        packet.AddRange(mac)
        If c.Address <> "" Then
            packet.AddRange({50, 4})
            packet.AddRange(IPAddress.Parse(c.Address).GetAddressBytes())
        End If
        packet.AddRange({241, CByte(model.Length + 2), &H21, CByte(model.Length)})
        packet.AddRange(model)
        packet.Add(255)
        Return packet.ToArray()
    End Function

End Module
