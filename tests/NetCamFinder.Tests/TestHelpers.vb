''' <summary>Helpers of the tests that drive Form1 as the program makes it.</summary>
Module TestHelpers

    ''' <summary>Writes NetCamFinder.ini's [GENERAL] section in the working directory, where IniPath() points under Mono.</summary>
    Sub WriteIni(ParamArray lines As String())
        IO.File.WriteAllText("NetCamFinder.ini", "[GENERAL]" & vbCrLf & String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    Function Rows(f As Form1) As String()
        Return f.DataGridView1.Rows.Cast(Of DataGridViewRow)().Select(
            Function(r) String.Join(",", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) CStr(c.Value)))).ToArray()
    End Function

    ''' <summary>Runs a search button's click; after each tick of a timer that the click's DoEvents loop serves, presses 中止 (or runs stopBy) once stopWhen holds.</summary>
    Sub Search(f As Form1, button As Button, Optional stopWhen As Func(Of Boolean) = Nothing, Optional stopBy As Action = Nothing)
        Using t As New Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   If stopWhen IsNot Nothing AndAlso stopWhen() Then
                                       t.Stop()
                                       If stopBy Is Nothing Then stopBy = AddressOf f.ButtonStop.PerformClick
                                       stopBy()
                                   End If
                               End Sub
            f.Show()
            t.Start()
            button.PerformClick()
        End Using
    End Sub

End Module

''' <summary>Starts the camera stand-in (stubs/cameras) on loopback for the search tests.</summary>
Public Class CameraStandInFixture
    Implements IDisposable

    Private ReadOnly StandIn As Process

    Public Sub New()
        StandIn = Process.Start(New ProcessStartInfo("mono", "CameraStandIn.exe cameras.txt") With {
                                .UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.StartsWith("ready", StandIn.StandardOutput.ReadLine())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StandIn.Kill()
        StandIn.WaitForExit()
    End Sub
End Class

