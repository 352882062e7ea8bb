Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Ports
Imports RA500NameSpace
Imports SerialIONamespace
Imports Xunit

Public Class SerialIOTests
    <Fact>
    Public Sub DownloadAnswersEachBlockUntilAllDone()
        ' Each run gets its own temporary folder, so the port link and the blocks file cannot
        ' collide with those of another run.
        Dim ls_Folder As String = Directory.CreateTempSubdirectory().FullName
        Dim ls_PortName As String = Path.Combine(ls_Folder, "port")
        File.WriteAllLines(Path.Combine(ls_Folder, "blocks"), {"\x011\x02first\x0300", "\x012\x02second\x0300"})
        ' The stub script is given the port path and the blocks file; the Finally block kills it
        ' and its child processes, so nothing outlives the test.
        Dim lo_Stub As Process = Process.Start("bash", {Path.Combine(AppContext.BaseDirectory, "ra500"), ls_PortName, Path.Combine(ls_Folder, "blocks")})
        Dim lo_Port As New SerialIO With {.PortName = ls_PortName, .BaudRate = 9600, .Parity = Parity.None, .DataBits = 8,
            .StopBits = StopBits.One, .HandShake = Handshake.None, .ReadTimeOut = 5000, .WriteTimeOut = 5000, .NewLine = ControlChars.Cr}
        Dim lo_Lines As New BlockingCollection(Of String)
        ' The handler acknowledges every line except const_ALL_DONE by writing RepeatCommand, as
        ' Program does, so the exchange moves one block at a time; the lines go into a
        ' BlockingCollection so the test thread can wait on them with a timeout.
        AddHandler lo_Port.ReceiveData, Sub(ls_Line)
                                            lo_Lines.Add(ls_Line)
                                            If ls_Line <> cRA500Commands.const_ALL_DONE Then lo_Port.WriteData(lo_Port.RepeatCommand)
                                        End Sub
        Try
            ' SpinUntil just returns False after 5000 ms rather than throwing, so a stub that
            ' never creates the port makes OpenPort fail instead.
            Threading.SpinWait.SpinUntil(Function() File.Exists(ls_PortName), 5000)
            lo_Port.OpenPort()
            lo_Port.WriteData(cRA500Commands.const_SEND_ALL_STORED_INFORMATION)

            Dim ls_Received As New List(Of String)
            Dim ls_Line As String = Nothing
            ' ls_Line is checked before TryTake, so const_ALL_DONE is still added before the loop
            ' ends; a 5 s gap with no line also ends it, and the Equal below then fails.
            Do While ls_Line <> cRA500Commands.const_ALL_DONE AndAlso lo_Lines.TryTake(ls_Line, 5000)
                ls_Received.Add(ls_Line)
            Loop
            ' With two blocks in the file, the expected list is both blocks as received, then
            ' const_ALL_DONE: three entries in that order.
            Assert.Equal({Chr(1) & "1" & Chr(2) & "first" & Chr(3) & "00", Chr(1) & "2" & Chr(2) & "second" & Chr(3) & "00", cRA500Commands.const_ALL_DONE}, ls_Received)
            lo_Port.ClosePort()
        Finally
            lo_Stub.Kill(True)
            lo_Stub.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub ALineLongerThanTheReadTimeOutIsReceivedWhole()
        Dim ls_Folder As String = Directory.CreateTempSubdirectory().FullName
        ' socat joins two raw pseudo-terminals, linked as port and device, so text written to
        ' device arrives on port.
        Dim lo_Pair As Process = Process.Start("socat", {"pty,raw,echo=0,link=" & ls_Folder & "/port", "pty,raw,echo=0,link=" & ls_Folder & "/device"})
        ' A 100 ms read timeout is far shorter than the 1500 ms pause below, so the line spans
        ' about fifteen timeouts.
        Dim lo_Port As New SerialIO With {.PortName = ls_Folder & "/port", .ReadTimeOut = 100, .NewLine = ControlChars.Cr}
        Dim lo_Lines As New BlockingCollection(Of String)
        AddHandler lo_Port.ReceiveData, Sub(ls_Line) lo_Lines.Add(ls_Line)
        Try
            Threading.SpinWait.SpinUntil(Function() File.Exists(ls_Folder & "/device"), 5000)
            lo_Port.OpenPort()
            Using lo_Device As New StreamWriter(ls_Folder & "/device") With {.AutoFlush = True}
                lo_Device.Write("first half, ")
                ' The assertion below requires the text read before the pause to be kept and
                ' joined with the rest, not dropped or raised as a separate line.
                Threading.Thread.Sleep(1500)
                lo_Device.Write("second half" & ControlChars.Cr)
            End Using

            Dim ls_Line As String = Nothing
            Assert.True(lo_Lines.TryTake(ls_Line, 5000))
            Assert.Equal("first half, second half", ls_Line)
            lo_Port.ClosePort()
        Finally
            lo_Pair.Kill()
            lo_Pair.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub OpenPortThrowsForAPortThatDoesNotExist()
        Dim lo_Port As New SerialIO With {.PortName = Path.Combine(Path.GetTempPath(), "no-such-port")}

        ' ThrowsAny accepts any exception type; the test pins only the exception's Source, which
        ' must be "OpenPort".
        Assert.Equal("OpenPort", Assert.ThrowsAny(Of Exception)(Sub() lo_Port.OpenPort()).Source)
    End Sub
End Class
