''' <summary>
''' Finds network cameras by sending discovery packets over several protocols, or by passively
''' listening to DHCP traffic, and lists each camera that answers as a row in a grid that can be
''' saved as CSV or opened in a browser. Each search button starts a listener on a background
''' thread, and the UI thread then spins on DoEvents and Join(0) until that thread ends. Listeners
''' pass each received packet to a parser through Me.Invoke, so all grid changes happen on the UI
''' thread, and DataGridAddLine merges rows by MAC address. The shared stopFlg, changed through
''' Interlocked, tells listeners to quit. Each per-protocol state field is 1 while its listener runs
''' and is reset when the listener reports type -1, which lets FormClosing delay the close until all
''' listeners have ended.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' 0 lets listener loops keep receiving and 1 tells them to stop; the UI thread writes it with
    ''' Interlocked.Exchange and listeners read it with CompareExchange(stopFlg, 0, 0), which
    ''' returns the value without changing it.
    ''' </summary>
    Public stopFlg As Integer = 0
    ''' <summary>
    ''' False only while a search is running; Stop sets it True, which makes ButtonStart skip its
    ''' remaining stages and ends the DHCP wait loop early.
    ''' </summary>
    Dim searchStopFlag As Boolean = True
    ''' <summary>
    ''' Each state field is set to 1 just before its listener thread starts and back to 0 when the
    ''' parser gets the type -1 end marker; FormClosing and TimerFrmClose_Tick check all four.
    ''' </summary>
    Dim UdpThreadState As Integer = 0
    Dim UPnPThreadState As Integer = 0
    Dim DHCPThreadState As Integer = 0
    Dim OnvifThreadState As Integer = 0
    ''' <summary>
    ''' Shared between ButtonStart and UdpListener; ButtonStart creates a new client for each stage
    ''' and closes it once the listener thread has ended.
    ''' </summary>
    Dim UDP As Net.Sockets.UdpClient
    Dim UDPDHCP As Net.Sockets.UdpClient
    Dim UDPOnvif As Net.Sockets.UdpClient
    Dim UdpListenerThread As System.Threading.Thread
    Dim UPnPFinderThread As System.Threading.Thread
    Dim DHCPListenerThread As System.Threading.Thread
    Dim OnvifListenerThread As System.Threading.Thread
    Dim remoteHost As String
    Dim remotePort As Integer
    Dim localPort As Integer
    ''' <summary>
    ''' Per-protocol hit counters used for the progress text: index 0 Panasonic, 1 SONY, 2 UPnP, 3
    ''' Onvif.
    ''' </summary>
    Dim findCount(3) As Integer
    ''' <summary>
    ''' Must run before every search: because the wait loops call DoEvents, disabling the start
    ''' buttons here is what stops a second search from starting while one is still running.
    ''' </summary>
    Private Sub SearchInitialize()
        Dim i As Integer

        For i = 0 To UBound(findCount)
            findCount(i) = 0
        Next
        TextBox1.Clear()
        ButtonStart.Enabled = False
        ButtonStartDhcp.Enabled = False
        ButtonStartOnvif.Enabled = False
        ButtonCSV.Enabled = False
        DataGridView1.Rows.Clear()
        DataGridView1.Enabled = False
        searchStopFlag = False
        PictureBoxSearching.Visible = True
        ' A previous Stop leaves stopFlg at 1, and without this reset every new listener loop
        ' would exit at once.
        Threading.Interlocked.Exchange(stopFlg, 0)
    End Sub
    ''' <summary>
    ''' Reports the total from the grid's row count, not from findCount, so rows merged from several
    ''' protocols count once, and DHCP hits are included even though they are never added to
    ''' findCount.
    ''' </summary>
    Private Sub SearchFinish()
        If DataGridView1.Rows.Count = 0 Then
            TextBox1.AppendText("カメラを検出できませんでした。" & System.Environment.NewLine)
        Else
            TextBox1.AppendText(CStr(DataGridView1.Rows.Count) & "台のカメラを検出しました。" & System.Environment.NewLine)
        End If
            TextBox1.AppendText("【検出終了】")
            PictureBoxSearching.Visible = False
            ButtonStart.Enabled = True
            ButtonStartDhcp.Enabled = True
            ButtonStartOnvif.Enabled = True
            ButtonCSV.Enabled = True
            DataGridView1.Enabled = True
        searchStopFlag = True
        ' Changing the height by one pixel, updating, then restoring it forces a layout and
        ' repaint of the grid at its original size.
        DataGridView1.Height = DataGridView1.Height + 1
        DataGridView1.Update()
        DataGridView1.Height = DataGridView1.Height - 1
    End Sub
    Private Sub ButtonStop_Click(sender As System.Object, e As System.EventArgs) Handles ButtonStop.Click
        ' Listeners only see this flag between Receive calls, so they exit once the current
        ' Receive times out (2 or 3 seconds).
        Threading.Interlocked.Exchange(stopFlg, 1)
        ' The message is shown only while a search is running; ButtonStop is not disabled by
        ' SearchInitialize, so this click can arrive through the DoEvents loops.
        If searchStopFlag <> True Then
            TextBox1.AppendText("終了処理中です。しばらくお待ち下さい。" & System.Environment.NewLine)
            TextBox1.Update()
            searchStopFlag = True
        End If
    End Sub
    ''' <summary>
    ''' Runs three stages in order (Panasonic broadcast, SONY broadcast, UPnP). Each later stage
    ''' runs only if searchStopFlag is still False, and SearchFinish runs at the end whether or not
    ''' the user stopped.
    ''' </summary>
    Private Sub ButtonStart_Click(sender As System.Object, e As System.EventArgs) Handles ButtonStart.Click
        Dim Flg As Boolean
        Dim DataString As String = ""
        Dim x As String = ""
        Dim SendBytes(0) As Byte
        Dim i As Integer
        Dim CsUpnp As cs_UPnP

        Call SearchInitialize()
        TextBox1.AppendText("Panasonicプロトコルで検出中・・・ ")
        ' The broadcast target can be set in the ini file; when it is empty, the limited broadcast
        ' address is used.
        remoteHost = cs_IniFileHandler.GetIniString("BROADCAST")
        If remoteHost = "" Then remoteHost = "255.255.255.255"
        remotePort = 10670
        localPort = 10669
        Try
            ' Binding to a fixed local port throws if another program already holds it, and the
            ' Catch then reports the port as busy.
            UDP = New Net.Sockets.UdpClient(localPort)
            ' The 2-second timeout makes Receive throw after 2 seconds of silence, which is the
            ' only thing that ends UdpListener's loop during a normal search.
            UDP.Client.ReceiveTimeout = 2000
            DataString = "0001" & "0000" & "000d" & "00000000000000000000000000000000000020111e11231f1e1913000002000000000000000000000000"
            ' The upper bound is half the hex length minus one; for example, a 28-character string
            ' gives SendBytes(13), which holds 14 bytes.
            ReDim SendBytes((Len(DataString) / 2) - 1)
            For i = 0 To Len(DataString) - 1 Step 2
                x = Trim(Mid(DataString, i + 1, 2))
                ' Each pair of hex characters becomes one byte at index i/2; for example, i = 4
                ' takes the fifth and sixth characters into SendBytes(2). i is always even, so the
                ' division is exact.
                SendBytes(i / 2) = CLng("&H" & x)
            Next
            UDP.Send(SendBytes, SendBytes.Length, remoteHost, remotePort)
            ' Set before the thread starts so that FormClosing sees a running listener even before
            ' its first packet arrives.
            UdpThreadState = 1
            UdpListenerThread = New System.Threading.Thread(AddressOf UdpListener)
            UdpListenerThread.Start()
            Flg = False
            ' Join(0) only polls; a blocking Join would deadlock, because the listener's Me.Invoke
            ' waits for the UI thread to run SetData, and that only happens inside DoEvents.
            While Not Flg
                System.Windows.Forms.Application.DoEvents()
                Flg = UdpListenerThread.Join(0)
            End While
            ' Closed only after the listener thread has ended, so the listener never receives on a
            ' closed client during a normal finish.
            UDP.Close()
        Catch ex As Exception
            ' Any failure in the stage, not only a busy port, lands here and shows the port
            ' message; the stage's count is still printed if the search goes on.
            If UDP IsNot Nothing Then UDP.Close()
            TextBox1.AppendText("エラー：ポートが使用されています。他の検知ツールが動作していませんか？" & System.Environment.NewLine)
            Beep()
        End Try

        If searchStopFlag = False Then
            TextBox1.AppendText(CStr(findCount(0)) & "台" & System.Environment.NewLine)
            TextBox1.AppendText("SONYプロトコルで検出中・・・ ")
            remoteHost = cs_IniFileHandler.GetIniString("BROADCAST")
            If remoteHost = "" Then remoteHost = "255.255.255.255"
            ' Same steps as the Panasonic stage, but with a different port pair and payload; the
            ' same UDP field and listener are reused.
            remotePort = &H94C
            localPort = &HE128
            Try
                UDP = New Net.Sockets.UdpClient(localPort)
                UDP.Client.ReceiveTimeout = 2000
                DataString = "02454e513a616c6c696e666fff03"
                ' Same hex-to-byte conversion as above; this payload yields 14 bytes.
                ReDim SendBytes((Len(DataString) / 2) - 1)
                For i = 0 To Len(DataString) - 1 Step 2
                    x = Trim(Mid(DataString, i + 1, 2))
                    SendBytes(i / 2) = CLng("&H" & x)
                Next
                UDP.Send(SendBytes, SendBytes.Length, remoteHost, remotePort)
                UdpThreadState = 1
                UdpListenerThread = New System.Threading.Thread(AddressOf UdpListener)
                UdpListenerThread.Start()
                Flg = False
                While Not Flg
                    System.Windows.Forms.Application.DoEvents()
                    Flg = UdpListenerThread.Join(0)
                End While
                UDP.Close()
            Catch ex As Exception
                If UDP IsNot Nothing Then UDP.Close()
                TextBox1.AppendText("エラー：ポートが使用されています。他の検知ツールが動作していませんか？" & System.Environment.NewLine)
                Beep()
            End Try

            If searchStopFlag = False Then
                TextBox1.AppendText(CStr(findCount(1)) & "台" & System.Environment.NewLine)
                TextBox1.AppendText("UPnPプロトコルで検出中・・・ ")
                ' UPnPThreadState goes back to 0 only when SetDataFromUPnP receives type -1.
                CsUpnp = New cs_UPnP(Me)
                UPnPThreadState = 1
                UPnPFinderThread = New System.Threading.Thread(AddressOf CsUpnp.StartDiscover)
                UPnPFinderThread.Start()
                Flg = False
                While Not Flg
                    System.Windows.Forms.Application.DoEvents()
                    Flg = UPnPFinderThread.Join(0)
                End While
                ' findCount(2) is incremented only in SetDataFromUPnP.
                TextBox1.AppendText(CStr(findCount(2)) & "台" & System.Environment.NewLine)
            End If
        End If
        Call SearchFinish()
    End Sub

    ''' <summary>
    ''' Sends nothing; binds the local port and passively parses DHCP packets from devices that are
    ''' starting up, for up to 70 seconds or until Stop, then gives the listener up to 3 seconds to
    ''' exit.
    ''' </summary>
    Private Sub ButtonStartDhcp_Click(sender As System.Object, e As System.EventArgs) Handles ButtonStartDhcp.Click
        Dim Flg As Boolean
        Dim OldTime As Double

        Call SearchInitialize()
        remotePort = 68
        localPort = 67
        Try
            UDPDHCP = New Net.Sockets.UdpClient(localPort)
            UDPDHCP.Client.ReceiveTimeout = 2000
            DHCPThreadState = 1
            DHCPListenerThread = New System.Threading.Thread(AddressOf DHCPListener)
            DHCPListenerThread.Start()
        Catch ex As Exception
            ' If binding fails, no thread is started; the wait loops still run, and the Nothing
            ' checks below cover the missing client and thread.
            TextBox1.AppendText("エラー：ポートが使用されています。他の検知ツールが動作していませんか？" & System.Environment.NewLine)
            Beep()
        End Try

        TextBox1.AppendText("DHCPプロトコルで検出中・・・。（約70秒かかります）このプロトコルでは起動直後のCanonカメラしか検出できません。また、ポート番号は正確に取得できません。" & System.Environment.NewLine)
        Flg = False
        ' DateAndTime.Timer is seconds since midnight, so the >= OldTime condition ends the wait
        ' if the counter wraps at midnight instead of waiting again from zero.
        OldTime = DateAndTime.Timer()
        ' Flg is never set inside this loop; it ends after 70 seconds, on a midnight wrap, or when
        ' Stop sets searchStopFlag.
        While DateAndTime.Timer() - OldTime < 70 And DateAndTime.Timer() >= OldTime And Flg = False
            System.Windows.Forms.Application.DoEvents()
            If searchStopFlag = True Then Exit While
        End While
        ' DHCPListener ignores receive timeouts, so this flag is the only thing that ends its
        ' loop; it exits within one 2-second ReceiveTimeout, which the 3-second wait below covers.
        Threading.Interlocked.Exchange(stopFlg, 1)
        OldTime = DateAndTime.Timer()
        While DateAndTime.Timer() - OldTime < 3 And DateAndTime.Timer() >= OldTime And Flg = False
            System.Windows.Forms.Application.DoEvents()
            ' DHCPListenerThread is Nothing if no DHCP search has ever started a thread.
            Flg = DHCPListenerThread Is Nothing OrElse DHCPListenerThread.Join(0)
        End While
        Try
            ' Wrapped in Try because UDPDHCP is Nothing when the bind failed.
            UDPDHCP.Close()
        Catch ex As Exception

        End Try
        UDPDHCP = Nothing
        Call SearchFinish()
    End Sub

    ''' <summary>
    ''' Builds the whole CSV text from the seven grid columns in display order, then writes it with
    ''' Shift_JIS encoding to a user-chosen file.
    ''' </summary>
    Private Sub ButtonCSV_Click(sender As System.Object, e As System.EventArgs) Handles ButtonCSV.Click
        Dim I As Integer
        Dim CsvOut As String = "No.,IPアドレス,Port,カメラタイトル,カメラ品番,メーカー,MAC" & System.Environment.NewLine
        Dim CsvFileWriter As System.IO.StreamWriter
        Dim sfdCsv As SaveFileDialog

        ' With no rows, nothing is written and no dialog is shown.
        If DataGridView1.RowCount = 0 Then
            TextBox1.AppendText("データがありません" & System.Environment.NewLine)
            Beep()
            Exit Sub
        End If

        For I = 0 To DataGridView1.RowCount - 1
            CsvOut += DataGridView1.Rows(I).Cells(0).Value & ","
            CsvOut += DataGridView1.Rows(I).Cells(1).Value & ","
            CsvOut += DataGridView1.Rows(I).Cells(2).Value & ","
            CsvOut += DataGridView1.Rows(I).Cells(3).Value & ","
            CsvOut += DataGridView1.Rows(I).Cells(4).Value & ","
            CsvOut += DataGridView1.Rows(I).Cells(5).Value & ","
            CsvOut += DataGridView1.Rows(I).Cells(6).Value & System.Environment.NewLine
        Next

        sfdCsv = New SaveFileDialog()
        sfdCsv.FileName = "NetCamList.csv"
        sfdCsv.Filter = "CSVファイル(*.csv)|*.csv|すべてのファイル(*.*)|*.*"
        ' FilterIndex is 1-based, so 2 selects the "all files" filter.
        sfdCsv.FilterIndex = 2
        sfdCsv.Title = "保存先のファイルを選択してください"
        sfdCsv.RestoreDirectory = True
        sfdCsv.OverwritePrompt = True
        sfdCsv.CheckPathExists = True

        If sfdCsv.ShowDialog() = DialogResult.OK Then
            Console.WriteLine(sfdCsv.FileName)
            ' False makes the writer overwrite an existing file, which the dialog has already
            ' confirmed through OverwritePrompt.
            CsvFileWriter = New System.IO.StreamWriter(sfdCsv.FileName, False, System.Text.Encoding.GetEncoding("shift_jis"))
            CsvFileWriter.Write(CsvOut)
            CsvFileWriter.Close()
        End If
    End Sub

    ''' <summary>
    ''' Opens the camera's web page for the row that was double-clicked, using the IP column as host
    ''' and the Port column as port.
    ''' </summary>
    Private Sub DataGridView1_CellDoubleClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellDoubleClick
        Dim WebAddress As String
        Dim ServerPort As String
        Dim ServerHost As String
        Dim PortValue As Integer = -1
        Dim ex As Exception

        ' Acts only when exactly one row is selected; the host and port are read from the current
        ' cell's row.
        If DataGridView1.SelectedRows.Count = 1 Then
            ServerHost = DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(1).Value
            ServerPort = DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex).Cells(2).Value
            If String.IsNullOrEmpty(ServerHost) OrElse Uri.CheckHostName(ServerHost) = UriHostNameType.Unknown Then
                Exit Sub
            End If
            If Not String.IsNullOrEmpty(ServerPort) AndAlso ServerPort <> "80" Then
                If Not Integer.TryParse(ServerPort, PortValue) OrElse PortValue < 1 OrElse PortValue > 65535 Then
                    Exit Sub
                End If
            End If
            Try
                ' Any failure while building the URI or starting the browser is swallowed by the
                ' empty Catch.
                WebAddress = New UriBuilder(Uri.UriSchemeHttp, ServerHost, PortValue).Uri.AbsoluteUri
                ' Mono (6.6 and later) no longer hands a URL to xdg-open itself.
                If Environment.OSVersion.Platform = PlatformID.Unix Then
                    System.Diagnostics.Process.Start("xdg-open", WebAddress)
                Else
                    System.Diagnostics.Process.Start(WebAddress)
                End If
            Catch ex
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Restores the window position saved by FormClosing and clamps it to a rough box built from
    ''' all screens.
    ''' </summary>
    Private Sub SetStartPosition()
        Dim iniLeft As Integer
        Dim iniTop As Integer

        Dim i As Integer
        Dim ScreenArray() As Screen
        Dim UpperBound As Integer
        Dim TotalScreenRight As Int64 = 0
        Dim TotalScreenBottom As Int64

        ' Val of an empty or missing value is 0, so the first run opens at the top-left corner.
        iniLeft = Val(cs_IniFileHandler.GetIniString("LEFT", ""))
        iniTop = Val(cs_IniFileHandler.GetIniString("TOP", ""))
        ' すべてのスクリーンに収まるようにフォーム位置を設定
        ScreenArray = Screen.AllScreens
        UpperBound = ScreenArray.GetUpperBound(0)
        ' The box is the sum of all working-area widths and heights; for example, two 1920x1040
        ' screens give 3840 by 2080.
        For i = 0 To UpperBound
            TotalScreenRight += ScreenArray(i).WorkingArea.Width
            TotalScreenBottom += ScreenArray(i).WorkingArea.Height
        Next
        If iniLeft < 0 Then
            iniLeft = 0
        End If
        If iniLeft > TotalScreenRight Then
            ' A left edge past the total width is pulled back 50 pixels inside it.
            iniLeft = TotalScreenRight - 50
        End If
        ' Tops down to -1100 are kept; anything above that is reset to 0.
        If iniTop < -1100 Then
            iniTop = 0
        End If
        If iniTop > TotalScreenBottom Then
            iniTop = TotalScreenBottom
        End If

        Me.Left = iniLeft
        Me.Top = iniTop

    End Sub
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Appends the assembly version to the title text that the designer set.
        Me.Text = Me.Text & "  " & My.Application.Info.Version.ToString
        Call SetStartPosition()
    End Sub

    ''' <summary>
    ''' Keeps the grid, logo and text box at fixed offsets from the form's size.
    ''' </summary>
    Private Sub Form1_Resize(sender As System.Object, e As System.EventArgs) Handles MyBase.Resize
        DataGridView1.Width = Me.Width - 40
        DataGridView1.Height = Me.Height - 164
        PictureBoxLogo.Left = Me.Width - 300
        PictureBoxLogo.Top = Me.Height - 100
        TextBox1.Top = Me.Height - 104

    End Sub

    Private Sub Form1_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' While any listener is running, the close is cancelled, Stop is pressed, and the timer is
        ' started; the timer calls Application.Exit once all states are 0, which runs this handler
        ' again and reaches the Else branch.
        If (UdpThreadState > 0) Or (UPnPThreadState > 0) Or (DHCPThreadState > 0) Or (OnvifThreadState > 0) Then
            Call ButtonStop.PerformClick()
            TimerFrmClose.Start()
            e.Cancel = True
        Else
            TimerFrmClose.Stop()
            ' The position is saved only on a close that is allowed, and SetStartPosition reads it
            ' back.
            Call cs_IniFileHandler.WriteIniString("LEFT", CStr(Me.Left), "")
            Call cs_IniFileHandler.WriteIniString("TOP", CStr(Me.Top), "")
        End If
    End Sub

    ''' <summary>
    ''' Adds or updates one camera row. An existing row with the same lowercase MAC is reused;
    ''' otherwise a new row is placed in ascending IP order, and row numbers are rebuilt afterwards.
    ''' </summary>
    Private Sub DataGridAddLine(MAC As String, IP As String, Port As String, CamTitle As String, Manufacturer As String, CamName As String)
        ' DATAGRIDに行を追加

        Dim i As Integer
        Dim LineIndex As Integer
        Dim updownIP As String = ""
        Dim dataIP As String = ""
        Dim ipSplit() As String
        Dim ipSplit2() As String

        ipSplit = IP.Split(".")
        If UBound(ipSplit) >= 3 Then
            updownIP = String.Format("{0:000}", CInt(ipSplit(0))) + "." + String.Format("{0:000}", CInt(ipSplit(1))) + "." + String.Format("{0:000}", CInt(ipSplit(2))) + "." + String.Format("{0:000}", CInt(ipSplit(3)))
        End If

        If DataGridView1.Rows.Count > 0 Then
            For LineIndex = 0 To DataGridView1.Rows.Count - 1
                ' The MAC match is checked before ordering, so a known camera keeps its row. An
                ' empty MAC matches an existing row whose MAC cell is empty.
                If DataGridView1.Rows(LineIndex).Cells(6).Value = LCase(MAC) Then
                    Exit For
                End If
                ipSplit2 = Split(DataGridView1.Rows(LineIndex).Cells(1).Value, ".")
                If UBound(ipSplit2) >= 3 Then
                    dataIP = String.Format("{0:000}", CInt(ipSplit2(0))) + "." + String.Format("{0:000}", CInt(ipSplit2(1))) + "." + String.Format("{0:000}", CInt(ipSplit2(2))) + "." + String.Format("{0:000}", CInt(ipSplit2(3)))
                    If String.Compare(updownIP, dataIP) < 0 Then
                        ' Inserting shifts later rows down, and LineIndex now points at the new
                        ' empty row.
                        DataGridView1.Rows.Insert(LineIndex)
                        Exit For
                    End If
                End If
            Next
            ' A For loop that runs to the end leaves LineIndex at Rows.Count, which means no match
            ' and no insert point, so the row is appended.
            If LineIndex = DataGridView1.Rows.Count Then
                DataGridView1.Rows.Add()
                LineIndex = DataGridView1.Rows.Count - 1
            End If
        Else
            DataGridView1.Rows.Add()
            LineIndex = DataGridView1.Rows.Count - 1
        End If

        If (Len(IP) > 0) And (IP <> "0.0.0.0") Then
            DataGridView1.Rows(LineIndex).Cells(1).Value = IP
        End If
        ' Port, title, model and maker are filled only while the cell is still empty (a Nothing
        ' cell compares equal to ""), so the first non-empty value from any protocol is kept.
        If DataGridView1.Rows(LineIndex).Cells(2).Value = "" Then
            DataGridView1.Rows(LineIndex).Cells(2).Value = Port
        End If
        If DataGridView1.Rows(LineIndex).Cells(3).Value = "" Then
            DataGridView1.Rows(LineIndex).Cells(3).Value = CamTitle
        End If
        If DataGridView1.Rows(LineIndex).Cells(4).Value = "" Then
            DataGridView1.Rows(LineIndex).Cells(4).Value = CamName
        End If
        If DataGridView1.Rows(LineIndex).Cells(5).Value = "" Then
            DataGridView1.Rows(LineIndex).Cells(5).Value = Manufacturer
        End If
        ' The MAC is always rewritten in lowercase, which keeps later matches in this method and
        ' in SetDataOnvif consistent.
        DataGridView1.Rows(LineIndex).Cells(6).Value = LCase(MAC)

        ' All numbers are rebuilt because an insert shifts every later row.
        For i = 0 To DataGridView1.Rows.Count - 1
            DataGridView1.Rows(i).Cells(0).Value = i + 1
        Next
        DataGridView1.CurrentCell = Nothing
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through Invoke from UdpListener. Type 1 carries a received packet,
    ''' whose first byte selects the Panasonic binary format (0) or the SONY text format (2); type
    ''' -1 marks the listener's end.
    ''' </summary>
    Private Sub SetData(type As Integer, rcvBytes() As Byte)
        Dim DataString As String = ""
        Dim MacAddress As String = ""
        Dim IPAddress As String = ""
        Dim PortNumber As String = ""
        Dim CamTitle As String = ""
        Dim CamName As String = ""
        Dim Manufacturer As String = ""
        Dim i As Integer

        If type = 1 Then
            If rcvBytes(0) = 0 Then
                If UBound(rcvBytes) >= 47 Then
                    ' With at least 48 bytes, bytes 6 to 11 become the MAC as lowercase hex.
                    MacAddress = rcvBytes(6).ToString("x2") & rcvBytes(7).ToString("x2") & rcvBytes(8).ToString("x2") & rcvBytes(9).ToString("x2") & rcvBytes(10).ToString("x2") & rcvBytes(11).ToString("x2")
                End If
                If UBound(rcvBytes) >= 52 Then
                    ' Records start at offset 48, each with a 2-byte type, a 2-byte big-endian
                    ' length and then the value.
                    If rcvBytes(4) = 0 And rcvBytes(5) = 14 Then
                        i = 48
                        While i < UBound(rcvBytes)
                            If rcvBytes(i) = 0 And rcvBytes(i + 1) = 32 Then
                                ' Type 0x0020 holds the IPv4 address in the four value bytes.
                                IPAddress = rcvBytes(i + 4).ToString() + "." + rcvBytes(i + 5).ToString() + "." + rcvBytes(i + 6).ToString() + "." + rcvBytes(i + 7).ToString()
                            End If
                            If rcvBytes(i) = 0 And rcvBytes(i + 1) = 37 Then
                                ' Type 0x0025 holds a big-endian port; for example, value bytes
                                ' 0x1F and 0x90 give 31*256+144 = 8080.
                                PortNumber = (rcvBytes(i + 4) * 256 + rcvBytes(i + 5)).ToString()
                            End If
                            If rcvBytes(i) = 0 And rcvBytes(i + 1) = &HA7 Then
                                Dim CamTitleBytes(15) As Byte
                                ' Title and model are fixed 16-byte UTF-8 fields, and padding NULs
                                ' are removed after decoding.
                                Array.Copy(rcvBytes, i + 4, CamTitleBytes, 0, 16)
                                CamTitle = System.Text.Encoding.UTF8.GetString(CamTitleBytes)
                                CamTitle = CamTitle.Replace(Chr(0), "")
                            End If
                            If rcvBytes(i) = 0 And rcvBytes(i + 1) = &HA8 Then
                                Dim CamNameBytes(15) As Byte
                                Array.Copy(rcvBytes, i + 4, CamNameBytes, 0, 16)
                                CamName = System.Text.Encoding.UTF8.GetString(CamNameBytes)
                                CamName = CamName.Replace(Chr(0), "")
                            End If
                            ' Skips the 4-byte header plus the value length; for example, a record
                            ' at 48 with length bytes 0 and 8 moves i to 60.
                            i += rcvBytes(i + 2) * 256 + rcvBytes(i + 3) + 4
                        End While
                    End If


                    ' Only replies whose model starts with "S" are added and counted; all others
                    ' are dropped without a row.
                    If Mid(CamName, 1, 1) = "S" Then
                        Manufacturer = "Panasonic"
                        Call DataGridAddLine(MacAddress, IPAddress, PortNumber, CamTitle, Manufacturer, CamName)
                        findCount(0) += 1
                    End If
                End If
            ElseIf rcvBytes(0) = 2 Then
                If UBound(rcvBytes) >= 22 Then
                    For i = 0 To UBound(rcvBytes)
                        ' The buffer is changed in place: bytes 2 and 3 become spaces and 255
                        ' becomes CR, so StringReader splits the text into lines at those
                        ' positions.
                        If rcvBytes(i) = 2 Or rcvBytes(i) = 3 Then rcvBytes(i) = 32
                        If rcvBytes(i) = 255 Then rcvBytes(i) = 13
                    Next
                    DataString = LTrim(System.Text.Encoding.UTF8.GetString(rcvBytes))
                    Dim sr As IO.StringReader
                    Dim line As String
                    Dim st As String

                    sr = New IO.StringReader(DataString)
                    While sr.Peek() > -1
                        'データを一行ずつ読み取る
                        line = sr.ReadLine()
                        Trace.WriteLine(line)
                        st = "MAC:"
                        If line.StartsWith(st) Then
                            ' Replace removes every occurrence of the prefix, not only the leading
                            ' one; the dashes are removed, so "aa-bb-cc-dd-ee-ff" becomes
                            ' "aabbccddeeff".
                            MacAddress = LTrim(line.Replace(st, "")).Replace("-", "")
                        End If
                        st = "MODEL:"
                        If line.StartsWith(st) Then
                            CamName = LTrim(line.Replace(st, ""))
                        End If
                        st = "IPADR:"
                        If line.StartsWith(st) Then
                            IPAddress = LTrim(line.Replace(st, ""))
                        End If
                        st = "WEBPORT:"
                        If line.StartsWith(st) Then
                            PortNumber = LTrim(line.Replace(st, ""))
                        End If
                    End While
                    ' A row is added even if no known line was found, in which case all its fields
                    ' except the maker are empty.
                    Manufacturer = "SONY"
                    Call DataGridAddLine(MacAddress, IPAddress, PortNumber, CamTitle, Manufacturer, CamName)
                    findCount(1) += 1
                End If
            End If
        End If

        If type = -1 Then
            Trace.WriteLine("UDPListener終了")
            ' Clearing the state lets a pending form close go ahead.
            UdpThreadState = 0
        End If
    End Sub

    Delegate Sub UdpListenerDelegate(ByVal type As Integer, ByVal rcvBytes As Byte())
    ''' <summary>
    ''' Runs on a background thread until stopFlg is set or Receive throws; with the 2-second
    ''' ReceiveTimeout, a stage ends after 2 seconds with no packet or when ButtonStart closes the
    ''' client.
    ''' </summary>
    Sub UdpListener()
        Dim d As UdpListenerDelegate = New UdpListenerDelegate(AddressOf SetData)
        Dim rcvBytes As Byte()
        Dim remoteIP As Net.IPEndPoint = Nothing

        While Threading.Interlocked.CompareExchange(stopFlg, 0, 0) = 0
            System.Threading.Thread.Sleep(5)
            Try
                rcvBytes = UDP.Receive(remoteIP)
                ' Invoke is synchronous, so this thread waits until SetData has finished on the UI
                ' thread before it receives again.
                Me.Invoke(d, 1, rcvBytes)
            Catch ex As Exception
                Exit While
            End Try
        End While
        Dim tmp(0) As Byte
        ' The one-byte array is a placeholder, because SetData ignores the bytes for type -1.
        Me.Invoke(d, -1, tmp)
    End Sub

    ''' <summary>
    ''' Parses a DHCP packet on the UI thread and adds a row only when a Canon "VB-" model string is
    ''' found; DHCP hits are not added to findCount.
    ''' </summary>
    Private Sub SetDataDHCP(type As Integer, rcvBytes() As Byte)
        Dim CamName As String = ""
        Dim DataString As String = ""
        Dim MacAddress As String = ""
        Dim IPAddress As String = ""
        Dim PortNumber As String = ""
        Dim CamTitle As String = ""
        Dim Manufacturer As String = ""
        Dim i As Integer

        If type = 1 Then
            If UBound(rcvBytes) >= 243 Then
                ' Options begin at offset 240, after the 236-byte fixed header and the 4-byte
                ' magic cookie; the first option must be 53 with length 1 and value 1, which is a
                ' DHCPDISCOVER.
                i = &HF0
                If rcvBytes(i) = &H35 And rcvBytes(i + 1) = &H1 And rcvBytes(i + 2) = &H1 Then
                    Dim TargetDataFlg As Boolean = False
                    i += 3
                    ' Walks the options as code, length and data; the 255 end option stops the
                    ' walk.
                    While i < UBound(rcvBytes)
                        Dim tagCode As Integer = rcvBytes(i)
                        Trace.WriteLine("Index=" & i & " TagCode=" & tagCode.ToString("X2"))
                        If tagCode = &HFF Then
                            Exit While
                        End If
                        If tagCode = &H3D Then
                            ' Option 61: the bytes after the code, length and hardware-type byte
                            ' are taken as the MAC in uppercase hex, and DataGridAddLine
                            ' lowercases it.
                            MacAddress = rcvBytes(i + 3).ToString("X2") & rcvBytes(i + 4).ToString("X2") & rcvBytes(i + 5).ToString("X2") & _
                                         rcvBytes(i + 6).ToString("X2") & rcvBytes(i + 7).ToString("X2") & rcvBytes(i + 8).ToString("X2")

                        ElseIf tagCode = &H32 Then
                            ' Option 50 carries the requested IPv4 address in its four data bytes.
                            IPAddress = rcvBytes(i + 2).ToString() + "." + rcvBytes(i + 3).ToString() + "." + rcvBytes(i + 4).ToString() + "." + rcvBytes(i + 5).ToString()
                        ElseIf tagCode = &HF1 Then
                            ' Collects only the printable ASCII bytes (32 to 126) of option 0xF1
                            ' into DataString.
                            For j As Integer = 1 To rcvBytes(i + 1)
                                If rcvBytes(i + 1 + j) >= 32 And rcvBytes(i + 1 + j) <= 126 Then
                                    DataString += Chr(rcvBytes(i + 1 + j))
                                End If
                            Next
                            Trace.WriteLine("DHCP:" & DataString)
                            If DataString.IndexOf("VB-") >= 0 Then
                                ' Walks the same option's data again, starting at its first data
                                ' byte, as nested code/length entries, looking for entry 0x21,
                                ' whose length sets how many characters to keep from "VB-".
                                Dim tagIndex As Integer = i + 2
                                While tagIndex < UBound(rcvBytes)
                                    tagCode = rcvBytes(tagIndex)
                                    If tagCode = &HFF Then Exit While
                                    If tagCode = &H21 Then
                                        Dim Length As Integer = rcvBytes(tagIndex + 1)
                                        Dim pos As Integer = DataString.IndexOf("VB-")
                                        Try
                                            ' If the length runs past the end of the string,
                                            ' Substring throws and DataString keeps the whole
                                            ' printable text.
                                            DataString = DataString.Substring(pos, Length)
                                        Catch ex As Exception

                                        End Try
                                        If DataString.Length < 3 Then
                                            ' A result shorter than three characters is replaced
                                            ' with a fixed placeholder model.
                                            DataString = "VB-Cxxx"
                                        End If
                                        CamName = DataString
                                        Exit While
                                    End If
                                    tagIndex += rcvBytes(tagIndex + 1) + 2
                                End While
                                Manufacturer = "Canon"
                                PortNumber = "80"
                                TargetDataFlg = True
                                ' Once a Canon packet is recognised, the outer option walk stops,
                                ' so options after 0xF1 are never read.
                                Exit While
                            End If
                        End If
                        ' Advances past the code byte, the length byte and the data.
                        i += rcvBytes(i + 1) + 2
                    End While
                    If TargetDataFlg Then
                        Call DataGridAddLine(MacAddress, IPAddress, PortNumber, CamTitle, Manufacturer, CamName)
                    End If
                End If
            End If
        End If
        If type = -1 Then
            Trace.WriteLine("DHCPListener終了")
            DHCPThreadState = 0
        End If


    End Sub

    Delegate Sub DHCPListenerDelegate(ByVal type As Integer, ByVal rcvBytes As Byte())
    ''' <summary>
    ''' Unlike UdpListener, receive errors are swallowed, so timeouts do not end the loop; only
    ''' stopFlg ends it, within one 2-second ReceiveTimeout after it is set.
    ''' </summary>
    Sub DHCPListener()
        Dim d As DHCPListenerDelegate = New DHCPListenerDelegate(AddressOf SetDataDHCP)
        Dim rcvBytes As Byte()
        Dim remoteIP As Net.IPEndPoint = Nothing

        While Threading.Interlocked.CompareExchange(stopFlg, 0, 0) = 0
            System.Threading.Thread.Sleep(5)
            Try
                rcvBytes = UDPDHCP.Receive(remoteIP)
                ' Traces the sender's address.
                Trace.WriteLine(remoteIP.Address.ToString)
                Me.Invoke(d, 1, rcvBytes)
            Catch ex As Exception
            End Try
        End While
        Dim tmp(0) As Byte
        Me.Invoke(d, -1, tmp)
    End Sub

    ''' <summary>
    ''' Ticks only after FormClosing has cancelled a close, and exits the application once every
    ''' listener has reported its end.
    ''' </summary>
    Private Sub TimerFrmClose_Tick(sender As System.Object, e As System.EventArgs) Handles TimerFrmClose.Tick
        If (UdpThreadState = 0) And (UPnPThreadState = 0) And (DHCPThreadState = 0) And (OnvifThreadState = 0) Then
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Runs a single Onvif stage, waiting in a DoEvents loop for OnvifListener to finish before
    ''' reporting the count.
    ''' </summary>
    Private Sub ButtonStartOnvif_Click(sender As System.Object, e As System.EventArgs) Handles ButtonStartOnvif.Click
        Dim Flg As Boolean

        Call SearchInitialize()
        TextBox1.AppendText("Onvifプロトコルで検出中・・・ ")
        OnvifThreadState = 1
        OnvifListenerThread = New System.Threading.Thread(AddressOf OnvifListener)
        OnvifListenerThread.Start()
        Flg = False
        While Not Flg
            System.Windows.Forms.Application.DoEvents()
            Flg = OnvifListenerThread.Join(0)
        End While
        TextBox1.AppendText(CStr(findCount(3)) & "台" & System.Environment.NewLine)
        Call SearchFinish()
    End Sub

    ''' <summary>
    ''' Parses one Onvif probe reply on the UI thread. It takes the MAC from the endpoint address,
    ''' the model and title from the scopes, and the port from the first service URL; the IP comes
    ''' from the UDP sender.
    ''' </summary>
    Private Sub SetDataOnvif(type As Integer, rcvBytes() As Byte, IP As String)
        Dim DataString As String
        Dim i As Integer
        Dim MacAddress As String = ""
        Dim IPAddress As String = ""
        Dim PortNumber As String = ""
        Dim CamTitle As String = ""
        Dim CamName As String = ""
        Dim Manufacturer As String = ""
        Dim XmlDoc As System.Xml.XmlDocument
        Dim XmlScopes As String
        Dim XmlNodes As System.Xml.XmlNodeList
        Dim XmlNode As System.Xml.XmlNode
        Dim XmlValue As String
        Dim UrlArray() As String
        Dim XmlXAddrs As String

        If type = 1 Then
            DataString = System.Text.Encoding.UTF8.GetString(rcvBytes)
            XmlDoc = New System.Xml.XmlDocument()
            ' With no resolver, the parser does not fetch external DTDs or entities.
            XmlDoc.XmlResolver = Nothing
            ' Invalid XML throws here; because Invoke passes the exception back to OnvifListener,
            ' it counts there as a failed receive and ends that round.
            XmlDoc.LoadXml(DataString)

            XmlScopes = ""
            XmlValue = ""
            XmlNodes = XmlDoc.GetElementsByTagName("wsa:Address")
            For Each XmlNode In XmlNodes
                XmlValue = XmlNode.InnerText
            Next
            If XmlValue.Length > 12 Then
                ' The last 12 characters of the last wsa:Address, lowercased, become the MAC; for
                ' example, an address ending in "-001122334455" gives "001122334455". An address
                ' of 12 characters or fewer leaves the MAC empty.
                MacAddress = XmlValue.Substring(XmlValue.Length - 12).ToLower
            End If

            For i = 0 To DataGridView1.Rows.Count - 1
                ' A camera already listed by MAC is skipped entirely, so repeated replies are not
                ' counted again.
                If DataGridView1.Rows(i).Cells(6).Value = LCase(MacAddress) Then
                    Exit Sub
                End If
            Next

            ' Element names are matched with their literal prefix, so only the "wsdd:" and "d:"
            ' prefixes are recognised, and the last element found wins.
            If DataString.IndexOf("wsdd:Scopes") > 0 Then
                XmlNodes = XmlDoc.GetElementsByTagName("wsdd:Scopes")
            Else
                XmlNodes = XmlDoc.GetElementsByTagName("d:Scopes")
            End If
            For Each XmlNode In XmlNodes
                XmlScopes = XmlNode.InnerText
            Next
            UrlArray = XmlScopes.Split(" ")
            If UBound(UrlArray) >= 0 Then
                For i = 0 To UBound(UrlArray)
                    ' The hardware scope becomes the model with an "Onvif " prefix, and the name
                    ' scope becomes the title; only "%20" is decoded.
                    If UrlArray(i).IndexOf("hardware") > 0 Then
                        XmlValue = UrlArray(i).Replace("onvif://www.onvif.org/hardware/", "")
                        CamName = "Onvif " & XmlValue
                    ElseIf UrlArray(i).IndexOf("name") > 0 Then
                        XmlValue = UrlArray(i).Replace("onvif://www.onvif.org/name/", "")
                        XmlValue = XmlValue.Replace("%20", " ")
                        CamTitle = XmlValue
                    End If
                Next
            End If

            XmlXAddrs = ""
            If DataString.IndexOf("wsdd:XAddrs") > 0 Then
                XmlNodes = XmlDoc.GetElementsByTagName("wsdd:XAddrs")
            Else
                XmlNodes = XmlDoc.GetElementsByTagName("d:XAddrs")
            End If
            For Each XmlNode In XmlNodes
                XmlXAddrs = XmlNode.InnerText
            Next
            Trace.WriteLine("XAddrs:" & XmlXAddrs)
            If XmlXAddrs.IndexOf("device_service") > 0 Then
                UrlArray = XmlXAddrs.Split(" ")
                If UBound(UrlArray) >= 0 Then
                    XmlValue = UrlArray(0).Replace("http://", "").Replace("/onvif/device_service", "")
                    If XmlValue.IndexOf(":") > 0 Then
                        PortNumber = XmlValue.Substring(XmlValue.IndexOf(":") + 1)
                    Else
                        PortNumber = "80"
                    End If
                End If
            End If

            Call DataGridAddLine(MacAddress, IP, PortNumber, CamTitle, Manufacturer, CamName)
            ' Manufacturer is left empty, so an Onvif hit fills the maker column only if another
            ' protocol supplies it later.
            findCount(3) += 1
        End If

        If type = -1 Then
            OnvifThreadState = 0
        End If

    End Sub
    Delegate Sub OnvifListenerDelegate(ByVal type As Integer, ByVal rcvBytes() As Byte, ByVal IP As String)
    ''' <summary>
    ''' Repeats send-and-listen rounds, each on a new client with a new MessageID. A round ends at
    ''' the first receive failure (3-second timeout), and rounds stop after one that got a reply,
    ''' after 10 failures, or when stopFlg is set.
    ''' </summary>
    Sub OnvifListener()
        Dim d As OnvifListenerDelegate = New OnvifListenerDelegate(AddressOf SetDataOnvif)
        Dim rcvBytes As Byte()
        Dim failCount As Integer = 0
        Dim successCount As Integer = 0
        Dim remoteIP As Net.IPEndPoint = Nothing
        Dim RemoteIPAddress As String
        Dim RequestDataString As String
        Dim RequestGuid As Guid
        Dim RequestBytes As Byte()
        Dim MulticastHost As String = cs_IniFileHandler.GetIniString("MULTICAST")
        ' The multicast target can be set in the ini file; when it is empty, the standard
        ' discovery multicast address is used.
        If MulticastHost = "" Then MulticastHost = "239.255.255.250"

        While (Threading.Interlocked.CompareExchange(stopFlg, 0, 0) = 0) And ((failCount < 10) And (successCount = 0))
            Try
                UDPOnvif = New Net.Sockets.UdpClient()
                UDPOnvif.Client.ReceiveTimeout = 3000

                RequestGuid = Guid.NewGuid
                RequestDataString = "<s:Envelope xmlns:s=""http://www.w3.org/2003/05/soap-envelope"" xmlns:a=""http://schemas.xmlsoap.org/ws/2004/08/addressing""><s:Header><a:Action s:mustUnderstand=""1"">http://schemas.xmlsoap.org/ws/2005/04/discovery/Probe</a:Action><a:MessageID>uuid:" +
                                     RequestGuid.ToString +
                                    "</a:MessageID><a:ReplyTo><a:Address>http://schemas.xmlsoap.org/ws/2004/08/addressing/role/anonymous</a:Address></a:ReplyTo><a:To s:mustUnderstand=""1"">urn:schemas-xmlsoap-org:ws:2005:04:discovery</a:To></s:Header><s:Body><Probe xmlns=""http://schemas.xmlsoap.org/ws/2005/04/discovery""><d:Types xmlns:d=""http://schemas.xmlsoap.org/ws/2005/04/discovery"" xmlns:dp0=""http://www.onvif.org/ver10/network/wsdl"">dp0:NetworkVideoTransmitter</d:Types></Probe></s:Body></s:Envelope>"

                RequestBytes = System.Text.Encoding.UTF8.GetBytes(RequestDataString)
                ' The client is not bound first, so Send binds it to a free local port, and
                ' replies come back to that port.
                UDPOnvif.Send(RequestBytes, RequestBytes.Length, MulticastHost, 3702)
                While Threading.Interlocked.CompareExchange(stopFlg, 0, 0) = 0
                    Try
                        System.Threading.Thread.Sleep(5)
                        rcvBytes = UDPOnvif.Receive(remoteIP)
                        RemoteIPAddress = remoteIP.Address.ToString
                        Me.Invoke(d, 1, rcvBytes, RemoteIPAddress)
                        ' successCount only ends the outer loop; the inner loop keeps collecting
                        ' replies until a receive fails.
                        successCount += 1
                    Catch ex As Exception
                        ' Each round ends with exactly one failure, either the timeout after the
                        ' last reply or any exception from SetDataOnvif, so with no replies 10
                        ' rounds take at least 30 seconds.
                        failCount += 1
                        Trace.WriteLine("failCount=" & failCount)
                        Exit While
                    End Try
                End While
            Catch ex As Exception
                ' The lambda is needed because the text box belongs to the UI thread.
                Me.Invoke(Sub() TextBox1.AppendText("エラー：ポートが使用されています。他の検知ツールが動作していませんか？" & System.Environment.NewLine))
                If UDPOnvif IsNot Nothing Then UDPOnvif.Close()
                Exit While
            End Try
            ' The client is closed before each new round; the 100-millisecond pause separates the
            ' probes.
            UDPOnvif.Close()
            UDPOnvif = Nothing
            System.Threading.Thread.Sleep(100)
        End While
        Dim tmp(0) As Byte
        ' Sends the end marker so that SetDataOnvif clears OnvifThreadState.
        Me.Invoke(d, -1, tmp, "")
    End Sub

    ''' <summary>
    ''' Entry point for UPnP results. Type 1 adds a row and counts it, and type -1 is the only place
    ''' where UPnPThreadState goes back to 0.
    ''' </summary>
    Friend Sub SetDataFromUPnP(type As Integer, MAC As String, IP As String, Port As String, CamTitle As String, Manufacturer As String, CamName As String)
        If type = 1 Then
            Call DataGridAddLine(MAC, IP, Port, CamTitle, Manufacturer, CamName)
            findCount(2) += 1
        ElseIf type = -1 Then
            UPnPThreadState = 0
        End If
    End Sub
End Class
