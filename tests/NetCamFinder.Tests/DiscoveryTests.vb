''' <summary>The three searches and 中止 through Form1, with the ini pointing BROADCAST and MULTICAST at 127.0.0.1.</summary>
Public Class DiscoveryTests
    Implements IClassFixture(Of CameraStandInFixture)

    ''' <summary>
    ''' Asking for the fixture makes xUnit start CameraStandInFixture once, before the first test of
    ''' this class, and dispose it after the last one, so every test finds the camera process
    ''' already answering.
    ''' </summary>
    Public Sub New(standIn As CameraStandInFixture)
        WriteIni("BROADCAST=127.0.0.1", "MULTICAST=127.0.0.1")
    End Sub

    <Fact>
    Public Sub UpnpUdpSearchListsPanasonicSonyAndUpnpCamerasSortedByIp()
        Using f As New Form1()
            ' With no stopWhen the timer never presses 中止, so the click returns only when Form1
            ' has gone through all three protocols itself.
            Search(f, f.ButtonStart)
            ' Rows joins each row's cells with commas in the order No., IP, port, title, model,
            ' maker and MAC, and the Sony rows have an empty title.
            Assert.Equal({"1,127.0.0.31,80,,SNC-CH110,SONY,080046a20031",
                          "2,127.0.0.32,8000,,SNC-EB600,SONY,080046a20032",
                          "3,127.0.0.41,80,AXIS M1065-LW,M1065-LW,AXIS,00408cb30041",
                          "4,127.0.0.42,8081,AXIS P1365,P1365,AXIS,00408cb30042",
                          "5,127.0.0.71,8080,Parking,SP306H,Panasonic,0080f0a10071",
                          "6,127.0.0.72,80,Entrance,SW396,Panasonic,0080f0a10072"}, Rows(f))
            ' Replacing Environment.NewLine with vbCrLf lets one expected text match even where
            ' Environment.NewLine is LF, as under Mono.
            Assert.Equal("Panasonicプロトコルで検出中・・・ 2台" & vbCrLf & "SONYプロトコルで検出中・・・ 2台" & vbCrLf &
                         "UPnPプロトコルで検出中・・・ 3台" & vbCrLf & "6台のカメラを検出しました。" & vbCrLf & "【検出終了】",
                         f.TextBox1.Text.Replace(Environment.NewLine, vbCrLf))
        End Using
    End Sub

    <Fact>
    Public Sub DhcpSearchListsCanonCamerasOnceEach()
        ' Long enough for the stand-in's cameras to send their requests twice: the second is merged by MAC, also for the camera with no address yet.
        Dim until As Date = Now.AddSeconds(7)
        Using f As New Form1()
            ' The timer checks every 200 ms, so 中止 is pressed on the first tick after the seven
            ' seconds have passed.
            Search(f, f.ButtonStartDhcp, Function() Now > until)
            ' The camera that sends without option 50 has an empty IP cell and comes first, ahead
            ' of 127.0.0.51.
            Assert.Equal({"1,,80,,VB-S30D,Canon,00001ec40053",
                          "2,127.0.0.51,80,,VB-M40,Canon,00001ec40051",
                          "3,127.0.0.52,80,,VB-H43,Canon,00001ec40052"}, Rows(f))
            Assert.EndsWith("3台のカメラを検出しました。" & Environment.NewLine & "【検出終了】", f.TextBox1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub OnvifSearchListsEachMacOnce()
        Using f As New Form1()
            Search(f, f.ButtonStartOnvif)
            Assert.Equal({"1,127.0.0.61,80,Front Door,Onvif M3045-V,,accc8ed50061",
                          "2,127.0.0.62,8000,Warehouse,Onvif DS-2CD2043G0-I,,4cbd8fd50062"}, Rows(f))
            Assert.StartsWith("Onvifプロトコルで検出中・・・ 2台", f.TextBox1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub StopEndsARunningSearchEarly()
        Using f As New Form1()
            ' A stopWhen that always holds presses 中止 on the first 200 ms tick, while the
            ' Panasonic search runs, so the log must show the stop message and no SONY line.
            Search(f, f.ButtonStart, Function() True)
            Assert.Contains("終了処理中です。しばらくお待ち下さい。", f.TextBox1.Text)
            Assert.DoesNotContain("SONY", f.TextBox1.Text)
            Assert.EndsWith("【検出終了】", f.TextBox1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TakenPortIsReportedAndTheSearchGoesOn()
        ' Holding 10669 makes Form1's Panasonic bind fail, and the log must report the port error
        ' with 0台 and still go on to SONY.
        Using taken As Net.Sockets.Socket = Hold(10669), f As New Form1()
            Search(f, f.ButtonStart)
            Assert.StartsWith("Panasonicプロトコルで検出中・・・ エラー：ポートが使用されています。他の検知ツールが動作していませんか？" &
                              Environment.NewLine & "0台" & Environment.NewLine & "SONYプロトコルで検出中・・・ 2台", f.TextBox1.Text)
        End Using
        ' CameraStandIn's cameras send their DHCP requests to port 67, so holding it keeps the
        ' DHCP search from binding, and 中止 on the first tick then ends it with none found.
        Using taken As Net.Sockets.Socket = Hold(67), f As New Form1()
            Search(f, f.ButtonStartDhcp, Function() True)
            Assert.StartsWith("エラー：ポートが使用されています。", f.TextBox1.Text)
            Assert.EndsWith("カメラを検出できませんでした。" & Environment.NewLine & "【検出終了】", f.TextBox1.Text)
        End Using
    End Sub

    ''' <summary>Holds the UDP port as another tool holds it: Mono's own sockets allow address reuse, which would let Form1 bind too.</summary>
    Private Shared Function Hold(port As Integer) As Net.Sockets.Socket
        Hold = New Net.Sockets.Socket(Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)
        Hold.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReuseAddress, False)
        ' Binding to IPAddress.Any takes the port on every local address, loopback included.
        Hold.Bind(New Net.IPEndPoint(Net.IPAddress.Any, port))
    End Function

End Class
