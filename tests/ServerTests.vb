Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

' Black-box tests: each starts the built program under mono on the X display, talks to it over
' its fixed ports and reads its log files, so they run one at a time in this one class.
Public Class ServerTests
    Implements IDisposable

    ''' <summary>
    ''' Four levels up from the test binaries' folder is taken as the repository root, which holds
    ''' src and stubs.
    ''' </summary>
    Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../"))
    Shared ReadOnly ExeFolder As String = Path.Combine(Root, "src/bin/Debug/net48")
    ''' <summary>
    ''' Each field must keep this exact length; the first test sends a copy whose second field is
    ''' one character shorter and expects no answer.
    ''' </summary>
    Const Punch As String = "BA100,TRU1AH00003003,P,1700000000,2007/03/24"
    ''' <summary>
    ''' Each test instance gets its own HOME, so the settings and log files of one test never reach
    ''' the next.
    ''' </summary>
    ReadOnly m_strHome As String = Directory.CreateTempSubdirectory().FullName
    ReadOnly m_strLog1 As String = Path.Combine(m_strHome, "log1.txt")
    ReadOnly m_strLog2 As String = Path.Combine(m_strHome, "log2.txt")
    Dim m_objProcess As Process

    ' Writes the settings and TR.mdb (holding the given INSERTs), starts the program and waits for its TCP listener.
    Private Sub m_vStart(Optional ByVal strSecond As String = "0", Optional ByVal strRecorders As String = "", Optional ByVal strPath As String = Nothing)
        ' Under HOME, Mono keeps registry values in values.xml files, so writing this file sets
        ' the three settings the program reads at startup.
        Dim strKey As String = Path.Combine(m_strHome, ".mono/registry/CurrentUser/software/vb and vba program settings/time recorder utility/tr51x")
        Directory.CreateDirectory(strKey)
        File.WriteAllText(Path.Combine(strKey, "values.xml"), "<values><value name=""RealTimeFile"" type=""string"">" & m_strLog1 &
            "</value><value name=""RealTimeFileSecondPath"" type=""string"">" & m_strLog2 &
            "</value><value name=""RealTimeReceivingSecondPath"" type=""string"">" & strSecond & "</value></values>")
        ' TR.mdb lives in the shared build folder, so it is rebuilt from TR.sql plus the test's
        ' extra INSERTs on every start; this shared file and the fixed ports are why tests cannot
        ' overlap.
        File.Delete(Path.Combine(ExeFolder, "TR.mdb"))
        m_objRun("sqlite3", Path.Combine(ExeFolder, "TR.mdb"), File.ReadAllText(Path.Combine(Root, "stubs/TR.sql")) & strRecorders).WaitForExit()
        m_objProcess = m_objRun("mono", Path.Combine(ExeFolder, "TRUCommunicationServer.exe"), Nothing, strPath)
        ' Polls up to 60 times at half-second steps, so the program has about 30 seconds to open
        ' TCP 1001.
        For i As Integer = 1 To 60
            If m_bTcpOpen() Then Exit Sub
            Thread.Sleep(500)
        Next
        Throw New TimeoutException("the program did not start listening on TCP 1001")
    End Sub

    Private Function m_objRun(ByVal strFile As String, ByVal strArg1 As String, ByVal strArg2 As String, Optional ByVal strPath As String = Nothing) As Process
        ' Standard output is redirected so the burst test can later read the program's console
        ' output.
        Dim objInfo As New ProcessStartInfo(strFile) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        objInfo.ArgumentList.Add(strArg1)
        If strArg2 IsNot Nothing Then objInfo.ArgumentList.Add(strArg2)
        objInfo.Environment("HOME") = m_strHome
        ' Prepending the given folder puts a fake executable there ahead of any real one of the
        ' same name.
        If strPath IsNot Nothing Then objInfo.Environment("PATH") = strPath & ":" & objInfo.Environment("PATH")
        Return Process.Start(objInfo)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill is skipped for a process that already exited, as after the remote exit command, but
        ' WaitForExit still runs so the database file is no longer in use when it is deleted.
        If m_objProcess IsNot Nothing AndAlso Not m_objProcess.HasExited Then m_objProcess.Kill()
        m_objProcess?.WaitForExit()
        File.Delete(Path.Combine(ExeFolder, "TR.mdb"))
        Directory.Delete(m_strHome, True)
    End Sub

    Private Shared Function m_bTcpOpen() As Boolean
        Try
            ' Connecting and closing at once is only a probe: a refused connection raises
            ' SocketException and counts as closed.
            Using c As New TcpClient("127.0.0.1", 1001)
            End Using
            Return True
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Private Shared Function m_bAryFrame(ByVal strMsg As String) As Byte()
        ' A frame is the message wrapped in STX (2) and CR (13), which is why senders pass
        ' Punch.Length + 2 as the byte count.
        Return Encoding.ASCII.GetBytes(Chr(2) & strMsg & Chr(13))
    End Function

    ' Sends one frame over TCP and returns the answer, or Nothing when none comes.
    Private Shared Function m_bAryPunchTcp(ByVal c As Socket, ByVal strMsg As String) As Byte()
        c.Send(m_bAryFrame(strMsg))
        ' Poll waits up to 2,000,000 microseconds, so two seconds of silence returns Nothing; the
        ' short sleep lets the whole answer arrive before one Receive reads it.
        If Not c.Poll(2000000, SelectMode.SelectRead) Then Return Nothing
        Thread.Sleep(200)
        Dim bAry(15) As Byte
        Return bAry.Take(c.Receive(bAry)).ToArray
    End Function

    Private Shared Function m_strAryWaitLines(ByVal strFile As String) As String()
        ' Waits up to 40 x 250 ms = 10 seconds for a non-empty file and returns an empty array if
        ' it never comes, so a following Single or count assertion fails.
        For i As Integer = 1 To 40
            If File.Exists(strFile) AndAlso File.ReadAllText(strFile) <> "" Then Return File.ReadAllLines(strFile)
            Thread.Sleep(250)
        Next
        Return New String() {}
    End Function

    Private Shared Sub m_vCommand(ByVal strCommand As String)
        Using u As New UdpClient()
            ' Only the first byte of the command is sent; the two-second sleep gives the program
            ' time to act before the caller checks.
            u.Send(Encoding.ASCII.GetBytes(strCommand), 1, "127.0.0.1", 1002)
        End Using
        Thread.Sleep(2000)
    End Sub

    ' Clicks at a place of frmMain.Designer.vb's 752x526 layout, scaled as the form was by its font.
    Private Shared Sub m_vClick(ByVal x As Integer, ByVal y As Integer)
        Dim objInfo As New ProcessStartInfo("xdotool", "search --sync --onlyvisible --name ^TRU-Communication getwindowgeometry --shell %1") With {.RedirectStandardOutput = True}
        ' The shell output's lines are WINDOW, X, Y, WIDTH and HEIGHT as name=value pairs, so
        ' indexes 0, 3 and 4 give the window id and its size.
        Dim strAry() As String = Process.Start(objInfo).StandardOutput.ReadToEnd.Split(CChar(vbLf))
        Dim strWindow As String = strAry(0).Split("="c)(1)
        ' For example a window 940 pixels wide turns x = 192 into 192 * 940 \ 752 = 240.
        x = x * CInt(strAry(3).Split("="c)(1)) \ 752
        y = y * CInt(strAry(4).Split("="c)(1)) \ 526
        Process.Start("xdotool", "mousemove --window " & strWindow & " " & x & " " & y & " click 1").WaitForExit()
        Thread.Sleep(2000)
    End Sub

    <Fact>
    Public Sub TcpPunchIsAnsweredAndLoggedButWrongFieldLengthIsNot()
        m_vStart()
        Using c As New TcpClient("127.0.0.1", 1001)
            Assert.Null(m_bAryPunchTcp(c.Client, "BA100,TRU1AH0000300,P,1700000000,2007/03/24"))
            ' The four expected bytes include a trailing 0 that the UDP answer does not carry.
            Assert.Equal(New Byte() {2, &H61, 13, 0}, m_bAryPunchTcp(c.Client, Punch))
        End Using
        Dim strAryLines() As String = m_strAryWaitLines(m_strLog1)
        Assert.Single(strAryLines)
        Assert.Equal("127000000001,TRU1AH00003003,P,1700000000,2007/03/24", strAryLines(0))
    End Sub

    ' The window's list and counter are updated on the form's own thread: a burst of records leaves no UI error in the program's output.
    <Fact>
    Public Sub BurstOfPunchesIsLoggedWithoutUiErrors()
        m_vStart()
        Using u As New UdpClient()
            For i As Integer = 1 To 600
                ' 600 frames with 2 ms gaps, all to UDP port 2001.
                u.Send(m_bAryFrame(Punch), Punch.Length + 2, "127.0.0.1", 2001)
                Thread.Sleep(2)
            Next
        End Using
        For i As Integer = 1 To 60
            If m_strAryWaitLines(m_strLog1).Length = 600 Then Exit For
            Thread.Sleep(500)
        Next
        ' The process is killed before its output is read, because ReadToEnd only returns once the
        ' output stream ends.
        m_objProcess.Kill()
        Assert.Equal(600, File.ReadAllLines(m_strLog1).Length)
        Assert.DoesNotContain("Exception", m_objProcess.StandardOutput.ReadToEnd)
    End Sub

    <Fact>
    Public Sub UdpPunchIsAnsweredOnPort1001AndLogged()
        m_vStart()
        ' The test binds local port 1001, because the program answers a UDP punch on port 1001 of
        ' the sender rather than on the sending port.
        Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1001))
            u.Client.ReceiveTimeout = 5000
            u.Send(m_bAryFrame(Punch), Punch.Length + 2, "127.0.0.1", 2001)
            Assert.Equal(New Byte() {2, &H61, 13}, u.Receive(Nothing))
        End Using
        Assert.StartsWith("127000000001,TRU1AH00003003,P,1700000000,", m_strAryWaitLines(m_strLog1).Single)
    End Sub

    <Theory>
    <InlineData("1")>
    <InlineData("0")>
    Public Sub SecondFileIsWrittenOnlyWhenTurnedOn(ByVal strSecond As String)
        m_vStart(strSecond)
        Using c As New TcpClient("127.0.0.1", 1001)
            m_bAryPunchTcp(c.Client, Punch)
        End Using
        Assert.Single(m_strAryWaitLines(m_strLog1))
        ' The extra second gives the second file time to appear before its absence is taken as
        ' proof it is never written.
        Thread.Sleep(1000)
        Assert.Equal(strSecond = "1", File.Exists(m_strLog2))
        If strSecond = "1" Then Assert.Equal(File.ReadAllLines(m_strLog1), File.ReadAllLines(m_strLog2))
    End Sub

    <Theory>
    <InlineData("INSERT INTO Connections VALUES (1,'10.0.0.5'); INSERT INTO TimeRecorders VALUES (3,1);", "127000000001,")>
    <InlineData("INSERT INTO Connections VALUES (1,'127.0.0.1'); INSERT INTO TimeRecorders VALUES (7,1);", "7,")>
    Public Sub PunchIsLoggedUnderMachineNumberOrElseItsAddress(ByVal strRecorders As String, ByVal strMachine As String)
        m_vStart(, strRecorders)
        Using c As New TcpClient("127.0.0.1", 1001)
            m_bAryPunchTcp(c.Client, Punch)
        End Using
        Assert.StartsWith(strMachine & "TRU1AH00003003,P,", m_strAryWaitLines(m_strLog1).Single)
    End Sub

    <Fact>
    Public Sub RemoteStopStartAndExit()
        m_vStart()
        ' S must close the listener, G reopen it, and E end the program within ten seconds.
        m_vCommand("S")
        Assert.False(m_bTcpOpen())
        m_vCommand("G")
        Assert.True(m_bTcpOpen())
        m_vCommand("E")
        Assert.True(m_objProcess.WaitForExit(10000))
    End Sub

    <Fact>
    Public Sub RemoteHideAndShowLeaveCommandsWorking()
        m_vStart()
        ' Hiding and showing the window must not stop the program from handling later commands,
        ' checked by S closing the listener.
        m_vCommand("H")
        m_vCommand("P")
        m_vCommand("S")
        Assert.False(m_bTcpOpen())
    End Sub

    <Fact>
    Public Sub ViewLogOpensNotepadWithFirstFile()
        Dim strRecord As String = Path.Combine(m_strHome, "opened.txt")
        ' The fake notepad.exe only writes its first argument to opened.txt, and m_vStart puts
        ' HOME first on PATH so the program starts this script.
        File.WriteAllText(Path.Combine(m_strHome, "notepad.exe"), "#!/bin/sh" & vbLf & "echo ""$1"" > " & strRecord & vbLf)
        File.SetUnixFileMode(Path.Combine(m_strHome, "notepad.exe"), CType(&H1ED, UnixFileMode))
        m_vStart(,, m_strHome)
        m_vClick(192, 388)
        Assert.Equal(m_strLog1, File.ReadAllText(strRecord).Trim)
    End Sub

    <Fact>
    Public Sub StartStopButtonStopsAndStartsListener()
        m_vStart()
        ' The same button toggles: the first click stops the listener and the second starts it
        ' again, proven by a punch being answered.
        m_vClick(422, 387)
        Assert.False(m_bTcpOpen())
        m_vClick(422, 387)
        Using c As New TcpClient("127.0.0.1", 1001)
            Assert.NotNull(m_bAryPunchTcp(c.Client, Punch))
        End Using
    End Sub
End Class
