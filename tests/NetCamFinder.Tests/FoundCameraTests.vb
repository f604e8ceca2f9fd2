''' <summary>CSV save, opening a camera and closing, on the rows of an ONVIF search of the stand-in's cameras, or on a running search.</summary>
Public Class FoundCameraTests
    Implements IClassFixture(Of CameraStandInFixture)

    Public Sub New(standIn As CameraStandInFixture)
        ' Each test starts from an ini that aims the searches at loopback, where the fixture's
        ' camera process answers.
        WriteIni("BROADCAST=127.0.0.1", "MULTICAST=127.0.0.1")
    End Sub

    <Fact>
    Public Sub CsvSaveWritesHeaderAndRowsInShiftJisToTheChosenFile()
        ' A fresh temporary name makes sure the file is absent before the save and keeps it apart
        ' from other runs.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".csv")
        ' A WinForms Timer keeps firing while the save dialog's modal loop runs, so its ticks can
        ' fill in the dialog that ButtonCSV opens.
        Using f As New Form1(), answer As New Timer With {.Interval = 300}
            Search(f, f.ButtonStartOnvif)
            ' Answers the save dialog as a user does: types the file name, then presses Save.
            AddHandler answer.Tick, Sub()
                                        ' The dialog is the only open form other than f, and ticks
                                        ' that come before it appears just return.
                                        Dim dialog As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(o) o IsNot f)
                                        If dialog Is Nothing Then Exit Sub
                                        ' Stopping first keeps a later tick from acting on the
                                        ' dialog again after Save closes it.
                                        answer.Stop()
                                        ' The file-name field is the ComboBox that shows the
                                        ' default name NetCamList.csv, and its text is replaced by
                                        ' the full path.
                                        dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.Text = "NetCamList.csv").Text = path
                                        CType(dialog.AcceptButton, Button).PerformClick()
                                    End Sub
            answer.Start()
            f.ButtonCSV.PerformClick()
        End Using
        ' The trailing empty item makes the expected text end with a newline after the last row,
        ' and the bytes are compared in Shift_JIS because of the Japanese header.
        Dim expected As String = String.Join(Environment.NewLine, {"No.,IPアドレス,Port,カメラタイトル,カメラ品番,メーカー,MAC",
            "1,127.0.0.61,80,Front Door,Onvif M3045-V,,accc8ed50061", "2,127.0.0.62,8000,Warehouse,Onvif DS-2CD2043G0-I,,4cbd8fd50062", ""})
        Assert.Equal(Text.Encoding.GetEncoding("shift_jis").GetBytes(expected), IO.File.ReadAllBytes(path))
        IO.File.Delete(path)
    End Sub

    <Fact>
    Public Sub DoubleClickOpensTheCameraAndNothingForAnInvalidHost()
        ' A stand-in for the browser, first on PATH: under Mono the program hands the URL to xdg-open.
        Dim bin As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Dim opened As String = IO.Path.Combine(bin, "opened")
        ' The script appends each call's arguments as one line of the opened file, so its lines
        ' list every URL handed over.
        IO.File.WriteAllText(IO.Path.Combine(bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$@"" >> """ & opened & """" & vbLf)
        Process.Start("chmod", "+x " & IO.Path.Combine(bin, "xdg-open")).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", bin & ":" & Environment.GetEnvironmentVariable("PATH"))
        ' OnCellDoubleClick is protected, so reflection is used to raise the grid's
        ' CellDoubleClick as a real double-click would.
        Dim onCellDoubleClick = GetType(DataGridView).GetMethod("OnCellDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Using f As New Form1()
            Search(f, f.ButtonStartOnvif)
            f.DataGridView1.CurrentCell = f.DataGridView1.Rows(1).Cells(1)
            onCellDoubleClick.Invoke(f.DataGridView1, {New DataGridViewCellEventArgs(1, 1)})
            ' An IP cell that holds no valid host must open nothing, so only the first URL may
            ' appear.
            f.DataGridView1.Rows(0).Cells(1).Value = "no host!"
            f.DataGridView1.CurrentCell = f.DataGridView1.Rows(0).Cells(1)
            onCellDoubleClick.Invoke(f.DataGridView1, {New DataGridViewCellEventArgs(1, 0)})
        End Using
        ' xdg-open runs as its own process, so the test waits up to 10 s for the file, then 500 ms
        ' more so that a second, unwanted line would have time to arrive.
        Dim until As Date = Now.AddSeconds(10)
        While Not IO.File.Exists(opened) AndAlso Now < until
            Threading.Thread.Sleep(50)
        End While
        Threading.Thread.Sleep(500)
        Assert.Equal({"http://127.0.0.62:8000/"}, IO.File.ReadAllLines(opened))
    End Sub

    <Fact>
    Public Sub ClosingDuringASearchStopsItThenExitsWritingThePosition()
        Dim f As New Form1()
        f.Show()
        f.Left = 230
        f.Top = 115
        ' f.Close runs as stopBy on the first tick, while the search runs, so Form1 must log the
        ' stop message and stay visible rather than close at once.
        Search(f, f.ButtonStart, Function() True, AddressOf f.Close)
        Assert.Contains("終了処理中です。しばらくお待ち下さい。", f.TextBox1.Text)
        Assert.True(f.Visible)
        Dim until As Date = Now.AddSeconds(10)
        ' Pumping messages lets the search wind down and the pending close finish, and that close
        ' writes the position to the ini.
        While f.Visible AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Assert.False(f.Visible)
        Dim ini As String = IO.File.ReadAllText("NetCamFinder.ini")
        Assert.Contains("LEFT=230", ini)
        Assert.Contains("TOP=115", ini)
    End Sub

End Class
