<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Start, CSV save, close and resize through Form1 as My.Application makes it, before any search.
''' </summary>
Public Class Form1Tests

    <Fact>
    Public Sub StartShowsTitleWithVersionAtIniPosition()
        ' The form must open at the ini's LEFT and TOP, and its title carries the assembly version
        ' after two spaces.
        WriteIni("LEFT=150", "TOP=90")
        Using f As New Form1()
            f.Show()
            Assert.Equal("NetCam Finder V2  " & GetType(Form1).Assembly.GetName().Version.ToString(), f.Text)
            Assert.Equal(150, f.Left)
            Assert.Equal(90, f.Top)
        End Using
    End Sub

    <Fact>
    Public Sub StartClampsIniPositionToTheScreens()
        WriteIni("LEFT=-40", "TOP=99999")
        Using f As New Form1()
            f.Show()
            ' LEFT=-40 is raised to 0, and TOP=99999 drops to the summed working-area heights of
            ' all screens.
            Assert.Equal(0, f.Left)
            Assert.Equal(Screen.AllScreens.Sum(Function(s) s.WorkingArea.Height), f.Top)
        End Using
    End Sub

    <Fact>
    Public Sub CloseWritesPositionToIni()
        WriteIni("LEFT=10", "TOP=20")
        Dim f As New Form1()
        f.Show()
        f.Left = 210
        f.Top = 105
        ' Close disposes the shown form, so there is no Using, and the ini must hold the moved
        ' position afterwards.
        f.Close()
        Dim ini As String = IO.File.ReadAllText("NetCamFinder.ini")
        Assert.Contains("LEFT=210", ini)
        Assert.Contains("TOP=105", ini)
    End Sub

    <Fact>
    Public Sub ResizeMovesGridLogBoxAndLogo()
        Using f As New Form1()
            f.Show()
            ' If the size is applied as asked, the grid must be 960 by 476, the log box top 536
            ' and the logo left 700.
            f.Size = New Drawing.Size(1000, 640)
            Assert.Equal(f.Width - 40, f.DataGridView1.Width)
            Assert.Equal(f.Height - 164, f.DataGridView1.Height)
            Assert.Equal(f.Height - 104, f.TextBox1.Top)
            Assert.Equal(f.Width - 300, f.PictureBoxLogo.Left)
        End Using
    End Sub

    <Fact>
    Public Sub CsvOnEmptyGridSaysNoDataAndWritesNoFile()
        Using f As New Form1()
            f.Show()
            ' On an empty grid CSV must only log the message, and no NetCamList.csv may appear in
            ' the working directory.
            f.ButtonCSV.PerformClick()
            Assert.Contains("データがありません", f.TextBox1.Text)
            Assert.False(IO.File.Exists("NetCamList.csv"))
        End Using
    End Sub

End Class
