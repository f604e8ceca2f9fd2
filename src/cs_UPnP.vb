' Finds devices on the local network with SSDP and reports the ones that look like network
' cameras. DiscoverMain multicasts an M-SEARCH for root devices, collects the UDP replies and
' pulls out each distinct LOCATION URL. For each URL, GetLocationData fetches the device
' description, GetDataFromXml flattens it into a labelled text block, and CheckAndSetData parses
' that block and reports matches through the SetData delegate with type 1. Reaching discoverEnd
' sends one call with type -1 and empty strings to mark the end. F1.stopFlg is read atomically at
' each loop, so a nonzero value stops discovery at whichever stage it is in.
Imports System.IO

Public Class cs_UPnP

    Private UDP As System.Net.Sockets.UdpClient

    Private remoteHost As String
    Private remotePort As Integer

    ''' <summary>
    ''' Bound to F1.SetDataFromUPnP in the constructor; every result reaches F1 through this
    ''' delegate, passed to F1.Invoke.
    ''' </summary>
    Private SetData As SetDataFromUPnPDelegate
    Private F1 As Form1
    ''' <summary>
    ''' Argument order matters: CheckAndSetData fills MAC with the last 12 characters of the UDN,
    ''' CamTitle with the model name and CamName with the model number; type is 1 for a found device
    ''' and -1 for the end call.
    ''' </summary>
    Delegate Sub SetDataFromUPnPDelegate(ByVal type As Integer, ByVal MAC As String, ByVal IP As String, ByVal Port As String, ByVal CamTitle As String, ByVal Manufacturer As String, ByVal CamName As String)

    Public Sub New(ByVal Form As Form1)
        F1 = Form
        SetData = AddressOf F1.SetDataFromUPnP
    End Sub

    ''' <summary>
    ''' Runs the whole discovery on the calling thread and returns only after the search, the HTTP
    ''' fetches and the final type -1 call are done.
    ''' </summary>
    Public Sub StartDiscover()
        Call DiscoverMain()
    End Sub

    Private Sub DiscoverMain()

        '検索文字列送信エンドポイント設定
        Me.remoteHost = cs_IniFileHandler.GetIniString("MULTICAST")
        ' An empty MULTICAST value in the GENERAL section falls back to the standard SSDP
        ' multicast group; the port is fixed at 1900.
        If Me.remoteHost = "" Then Me.remoteHost = "239.255.255.250"
        Me.remotePort = 1900

        Dim i As Integer
        Dim j As Integer
        Dim RecNum As Integer
        Dim buf As Byte()
        Dim strReply As String
        Dim strRecData As String()
        ReDim strRecData(0)

        ' Counts receive errors, timeouts included, across all attempts; with no replies each
        ' attempt costs up to 3 s plus a 0.1 s pause, so 10 failures end the search after about 31
        ' s.
        Dim failCount As Integer
        failCount = 0

        Dim RecCount As Integer
        'ルートデバイスから返答を受信できるまでループ
        RecCount = 0

        Dim szSendData As String
        szSendData = "M-SEARCH * HTTP/1.1" & vbCrLf
        ' The Host header always names the standard group, even when remoteHost comes from the ini
        ' file.
        szSendData = szSendData & "Host:239.255.255.250:1900" & vbCrLf
        szSendData = szSendData & "ST:upnp:rootdevice" & vbCrLf
        szSendData = szSendData & "Man:""ssdp:discover""" & vbCrLf
        ' MX:3 lets devices delay their reply by up to 3 seconds; each read below waits up to 3000
        ' ms.
        szSendData = szSendData & "MX:3" & vbCrLf & vbCrLf

        Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(szSendData)

        RecNum = 0
        ' The search is resent only while nothing has been kept (RecCount = 0), fewer than 10
        ' reads have failed and no stop was requested.
        While (Threading.Interlocked.CompareExchange(F1.stopFlg, 0, 0) = 0) And (failCount < 10) And (RecCount = 0)
            Try
                ' A new socket is made for each attempt; it is closed at retry, or in the Catch
                ' when creating it or sending fails.
                Me.UDP = New System.Net.Sockets.UdpClient()

                ' ルートデバイス検索メッセージ送信
                Me.UDP.Send(buffer, buffer.Length, Me.remoteHost, Me.remotePort)

                Me.UDP.Client.ReceiveTimeout = 3000

                Dim remoteEP As System.Net.IPEndPoint = Nothing
                ' 受信データ受信処理
                While (Threading.Interlocked.CompareExchange(F1.stopFlg, 0, 0) = 0)
                    Try
                        Threading.Thread.Sleep(5)
                        ' Blocks until a datagram arrives or the timeout passes; a timeout throws
                        ' and is counted as a failure below.
                        buf = Me.UDP.Receive(remoteEP)
                        strReply = System.Text.Encoding.UTF8.GetString(buf)
                        ' A reply naming 127.0.0.1 is skipped, and receiving goes on.
                        If strReply.IndexOf("127.0.0.1") > 0 Then
                            Continue While
                        End If
                        ' 受信データ格納
                        ReDim Preserve strRecData(RecNum)
                        strRecData(RecNum) = strReply
                        RecCount = RecCount + 1 ' 受注数
                        RecNum = RecNum + 1     ' 配列数
                    Catch ex As Exception
                        failCount = failCount + 1
                        System.Diagnostics.Trace.WriteLine("failCount=" & failCount)
                        ' After at least one reply, the first timeout ends listening; RecCount > 0
                        ' then also ends the outer loop, so parsing starts. With no reply yet, the
                        ' search is resent.
                        If (RecCount > 0) Then
                            Exit While
                        Else
                            GoTo retry
                        End If
                    End Try
                End While
            Catch
                ' A failure to create the socket or send skips parsing and goes straight to the
                ' end notification.
                If Me.UDP IsNot Nothing Then Me.UDP.Close()
                GoTo discoverEnd
            End Try
' Reached by GoTo on an early timeout, by Exit While after replies, or when stopFlg ends the inner
' loop; each path closes this attempt's socket.
retry:
            Me.UDP.Close()
            UDP = Nothing
            Threading.Thread.Sleep(100)
        End While
        System.Diagnostics.Trace.WriteLine("SSDP返答受付終了")
        ' Slot 0 stays Nothing when no reply was kept, so Len is 0 and parsing is skipped.
        If Len(strRecData(0)) = 0 Then
            GoTo discoverEnd
        End If
        Dim strLocation As String
        Dim strReader As System.IO.StringReader
        Dim bolFlg As Boolean

        Dim strData As String
        Dim strLocations As String()
        ReDim strLocations(0)
        Dim strDatas As String

        ' Number of distinct locations stored so far; slot 0 of strLocations stays Nothing until
        ' the first one is found.
        Dim LastNum As Integer
        LastNum = 0
        For i = 0 To UBound(strRecData)
            If (Threading.Interlocked.CompareExchange(F1.stopFlg, 0, 0) <> 0) Then GoTo discoverEnd

            strReader = New System.IO.StringReader(strRecData(i))

            Do

                strLocation = strReader.ReadLine

                If strLocation = Nothing Then
                    Exit Do
                End If

                ' Header names are case-insensitive.
                If InStr(strLocation, "LOCATION:", CompareMethod.Text) > 0 Then

                    strLocation = Trim(Replace(strLocation, "LOCATION:", "", Compare:=CompareMethod.Text))

                    bolFlg = False

                    ' A linear search keeps each URL once, even when a device answers several
                    ' times.
                    For j = 0 To UBound(strLocations)
                        If strLocation = strLocations(j) Then
                            bolFlg = True
                            Exit For
                        End If
                    Next j

                    If bolFlg = False Then
                        ReDim Preserve strLocations(LastNum)
                        strLocations(LastNum) = strLocation
                        LastNum = LastNum + 1
                        System.Diagnostics.Trace.WriteLine("UPnP:" & strLocation)
                    End If

                End If
            Loop

        Next i

        'ここで各LOCATIONに問い合わせ開始
        For i = 0 To UBound(strLocations)
            If (Threading.Interlocked.CompareExchange(F1.stopFlg, 0, 0) <> 0) Then Exit For

            ' Skips the Nothing slot left when no LOCATION header was found, and a device whose
            ' description cannot be fetched or read.
            If Len(strLocations(i)) > 0 Then
                Try
                    ' Any failure in fetching, XML parsing or reporting is caught below, so one
                    ' bad device does not stop the rest.
                    strData = GetLocationData(strLocations(i))
                    strDatas = GetDataFromXml(strData)
                    CheckAndSetData(strDatas)
                Catch
                End Try
            End If
        Next i

discoverEnd:
        UDP = Nothing

        ' Sent after normal completion and after every GoTo discoverEnd, so F1 learns that
        ' discovery is over.
        Call F1.Invoke(SetData, -1, "", "", "", "", "", "")

    End Sub

    ''' <summary>
    ''' Downloads the description at URL with a 10-second timeout and reads the body as UTF-8,
    ''' whatever charset the server declares; web errors propagate to the caller's Try.
    ''' </summary>
    Private Function GetLocationData(ByVal URL As String) As String

        Dim strRet As String

        ' サーバーからの応答を受け取るためのオブジェクトを作成
        Dim res As System.Net.HttpWebResponse
        Dim requestToGetRes As System.Net.HttpWebRequest

        requestToGetRes = System.Net.HttpWebRequest.Create(URL)
        requestToGetRes.Timeout = 10000

        res = requestToGetRes.GetResponse()

        Dim enc As System.Text.Encoding
        enc = System.Text.Encoding.UTF8
        Dim resStream As Stream = res.GetResponseStream()
        Dim Reader As New StreamReader(resStream, enc)
        strRet = Reader.ReadToEnd
        Reader.Close()
        resStream.Close()

        Return strRet

    End Function

    ''' <summary>
    ''' Builds one block, opened by "===" and followed by seven "Label: value" lines, which is the
    ''' format CheckAndSetData reads. GetElementsByTagName also matches embedded devices, so a later
    ''' device element overwrites fields found earlier, and fields it lacks keep the earlier value.
    ''' </summary>
    Private Function GetDataFromXml(ByVal XML As String) As String
        Dim vFriendlyName As String = ""
        Dim vManufacturer As String = ""
        Dim vModelDescription As String = ""
        Dim vModelName As String = ""
        Dim vModelNumber As String = ""

        Dim vPresentationURL As String = ""
        Dim vUDN As String = ""

        Dim xmlSearchElement As System.Xml.XmlElement
        Dim xmlSearchList1 As System.Xml.XmlNodeList
        Dim xmlSearchList2 As System.Xml.XmlNodeList

        Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        ' With no resolver, external DTDs and entities named in the description are not fetched.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(XML)
        Dim root As System.Xml.XmlElement = xmlDoc.DocumentElement

        Dim temp As String = ""

        Dim node1 As System.Xml.XmlElement
        If (Not root Is Nothing) Then
            xmlSearchList1 = root.GetElementsByTagName("device")
            If Not xmlSearchList1 Is Nothing Then
                For Each node1 In xmlSearchList1
                    xmlSearchList2 = node1.GetElementsByTagName("friendlyName")
                    xmlSearchElement = xmlSearchList2(0)
                    If Not xmlSearchElement Is Nothing Then
                        vFriendlyName = xmlSearchElement.InnerText
                    End If

                    xmlSearchList2 = node1.GetElementsByTagName("manufacturer")
                    xmlSearchElement = xmlSearchList2(0)
                    If Not xmlSearchElement Is Nothing Then
                        vManufacturer = xmlSearchElement.InnerText
                    End If

                    xmlSearchList2 = node1.GetElementsByTagName("modelDescription")
                    xmlSearchElement = xmlSearchList2(0)
                    If Not xmlSearchElement Is Nothing Then
                        vModelDescription = xmlSearchElement.InnerText
                    End If

                    xmlSearchList2 = node1.GetElementsByTagName("modelName")
                    xmlSearchElement = xmlSearchList2(0)
                    If Not xmlSearchElement Is Nothing Then
                        vModelName = xmlSearchElement.InnerText
                    End If

                    xmlSearchList2 = node1.GetElementsByTagName("modelNumber")
                    xmlSearchElement = xmlSearchList2(0)
                    If Not xmlSearchElement Is Nothing Then
                        vModelNumber = xmlSearchElement.InnerText
                    End If

                    xmlSearchList2 = node1.GetElementsByTagName("UDN")
                    xmlSearchElement = xmlSearchList2(0)
                    If Not xmlSearchElement Is Nothing Then
                        vUDN = xmlSearchElement.InnerText
                    End If

                    xmlSearchList2 = node1.GetElementsByTagName("presentationURL")
                    xmlSearchElement = xmlSearchList2(0)
                    If Not xmlSearchElement Is Nothing Then
                        vPresentationURL = xmlSearchElement.InnerText
                    End If
                Next
            End If

            ' The block is built even when no device element exists; all its values are then
            ' empty, and CheckAndSetData rejects it because the manufacturer is empty.
            temp = temp + "===" + vbCrLf + _
                "FriendlyName: " + vFriendlyName + vbCrLf + _
                "Description: " + vModelDescription + vbCrLf + _
                "ManufacturerName: " + vManufacturer + vbCrLf + _
                "ModelName: " + vModelName + vbCrLf + _
                "ModelNumber: " + vModelNumber + vbCrLf + _
                "PresentationURL: " + vPresentationURL + vbCrLf + _
                "UniqueDeviceName: " + vUDN + vbCrLf

        End If
        Return temp

    End Function

    ''' <summary>
    ''' Splits the text on "===" and handles each block on its own, resetting all fields first, so
    ''' values never carry over from one block to the next.
    ''' </summary>
    Private Sub CheckAndSetData(ByVal strResult As String)

        Dim strArray As String()

        ' The part before the "===" marker is empty and never passes the check below.
        strArray = strResult.Split(New String() {"==="}, StringSplitOptions.None)

        If UBound(strArray) >= 0 Then
            Dim i As Integer
            Dim strLine As String
            Dim reader As System.IO.StringReader
            Dim strModelName As String
            Dim strModelNumber As String
            Dim strManufacturerName As String
            Dim strUniqueDeviceName As String
            Dim strPort As String
            Dim strIP As String
            Dim isNetworkCam As Boolean
            Dim strString As String
            Dim strTemp As String

            For i = 0 To UBound(strArray)
                strUniqueDeviceName = ""
                strIP = ""
                strPort = ""
                strModelName = ""
                strModelNumber = ""
                strManufacturerName = ""
                isNetworkCam = False
                strString = ""

                reader = New System.IO.StringReader(strArray(i))

                Do While reader.Peek() > -1
                    strLine = reader.ReadLine()

                    strTemp = "ModelName:"
                    If strLine.StartsWith(strTemp) Then
                        strModelName = LTrim(strLine.Replace(strTemp, ""))
                    End If

                    strTemp = "ModelNumber:"
                    If strLine.StartsWith(strTemp) Then
                        strModelNumber = LTrim(strLine.Replace(strTemp, ""))
                    End If

                    strTemp = "ManufacturerName:"
                    If strLine.StartsWith(strTemp) Then
                        strManufacturerName = LTrim(strLine.Replace(strTemp, ""))
                    End If

                    strTemp = "PresentationURL:"
                    If strLine.StartsWith(strTemp) Then
                        strString = LTrim(strLine.Replace(strTemp, ""))

                        strString = strString.Replace("http://", "").Split("/")(0)
                        If strString.IndexOf(":") > 0 Then
                            If strString.IndexOf(":") < strString.Length Then
                                strIP = strString.Substring(0, strString.IndexOf(":"))
                                strPort = strString.Substring(strString.IndexOf(":") + 1)
                            End If
                        Else
                            strIP = strString
                            strPort = "80"
                        End If

                    End If

                    strTemp = "UniqueDeviceName:"
                    If strLine.StartsWith(strTemp) Then
                        strString = LTrim(strLine.Replace(strTemp, ""))
                        ' Only values longer than 12 characters are used; colons are removed and
                        ' the last 12 characters kept, e.g.
                        ' "uuid:abcd-0123-4567-89ab-112233445566" gives "112233445566".
                        If strString.Length > 12 Then
                            strString = strString.Replace(":", "")
                            strUniqueDeviceName = strString.Substring(strString.Length - 12)
                        End If
                    End If

                    ' Tested on every line in any letter case, so the phrase may come from the
                    ' friendly name, the description or the model name.
                    If UCase(strLine).IndexOf("NETWORK CAMERA") >= 0 Or _
                        UCase(strLine).IndexOf("VIDEO ENCODER") >= 0 Then
                        isNetworkCam = True
                    End If
                Loop

                reader.Close()

                If Len(strManufacturerName) > 0 And isNetworkCam = True And strIP <> "0.0.0.0" Then

                    Call F1.Invoke(SetData, 1, strUniqueDeviceName, strIP, strPort, strModelName, strManufacturerName, strModelNumber)

                End If

            Next i

        End If

    End Sub

End Class
