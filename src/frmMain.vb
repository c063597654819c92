Imports System.Net.Sockets
Imports System.Net
Imports System.IO
Imports System.Data.OleDb
Imports System.Threading


''' <summary>
''' Collects fixed-format records sent by devices over TCP port 1001 and UDP port 2001, shows the
''' latest ones in the window and appends each to one or two log files. The TCP listener thread
''' starts a ReceiveData thread for each connection, and StartUDPListener reads datagrams on its own
''' thread. Both add "record-senderAddress" strings to m_MessageQueue under m_objMessageQueueLock,
''' and the single m_vWriteMessage thread removes and writes them. m_vGetMachineID must refill
''' m_colMachineID before the listeners start, because the writer uses it to turn a sender address
''' into a machine number. A separate thread on UDP port 1002 takes one-letter commands to show,
''' hide, close, start or stop, and closing the window only hides it unless m_bClose is set or
''' Windows is shutting down.
''' </summary>
Public Class frmMain
    ''' <summary>
    ''' Started by StartTcpListener; m_vEnd calls Stop on it, which makes the blocked
    ''' AcceptTcpClient throw and ends the accept loop.
    ''' </summary>
    Dim m_objServer As New TcpListener(1001)
    Dim m_thdListen As Thread
    Dim m_thdListenUDP As Thread
    ''' <summary>
    ''' Bound when the form is built; StartUDPListener creates a new one on port 2001 when this is
    ''' Nothing or has no socket, so a later start can bind the port again.
    ''' </summary>
    Dim m_objUDPServer As New UdpClient(2001)
    ''' <summary>
    ''' Kept in step with m_TcpClientsThread: the client and its receive thread share an index, and
    ''' m_vEnd walks both lists by that index.
    ''' </summary>
    Dim m_TcpClients As New Collection
    Dim m_TcpClientsThread As New Collection
    ''' <summary>
    ''' Holds items in arrival order; the ReceiveData threads and StartUDPListener add items and
    ''' m_vWriteMessage removes them, all under m_objMessageQueueLock.
    ''' </summary>
    Dim m_MessageQueue As New Collection
    Dim m_objMessageQueueLock As New Object
    Dim m_thdWriteMsg As Thread
    Dim m_i32Totals As Integer = 0
    ''' <summary>
    ''' Keyed by sender address text, with the machine number text as the value.
    ''' </summary>
    Dim m_colMachineID As New Collection
    Dim m_thdWaitingCommand As Thread
    ''' <summary>
    ''' Set only by the "E" command, so that FormClosing really closes the window instead of hiding
    ''' it.
    ''' </summary>
    Dim m_bClose As Boolean = False
    Dim m_strSaveFile1 As String = ""
    Dim m_strSaveFile2 As String = ""
    ''' <summary>
    ''' The second log file is written only when this is exactly "1"; it is read from the registry
    ''' at load.
    ''' </summary>
    Dim m_strSaveToFile2 As String = "0"

    ''' <summary>
    ''' Resets the counters and reloads the address map before it starts the listener threads, so
    ''' new records use the current database contents.
    ''' </summary>
    Private Sub m_vStart()
        Try
            btnGo.Text = "Stop"
            labRecords.Text = "0"
            m_i32Totals = 0
            lstMessage.Items.Clear()
            m_vGetMachineID()

        Catch ex As Exception
            ' Errors in the reset or the reload are reported and startup goes on, possibly with an
            ' empty address map.
            MsgBox("Else")
        End Try

        Try

            ' A new thread is made on each start; if a thread fails to start, the later steps are
            ' skipped and the status label keeps its old state.
            m_thdListen = New Threading.Thread(AddressOf Me.StartTcpListener)
            m_thdListen.Start()
        Catch ex As Exception
            MsgBox("Listen:" & ex.Message)
            Exit Sub
        End Try

        Try
            m_thdListenUDP = New Threading.Thread(AddressOf Me.StartUDPListener)
            m_thdListenUDP.Start()

        Catch ex As Exception
            MsgBox("UDP:" & ex.Message)
            Exit Sub
        End Try

        With uxStatusMessage
            .BackColor = Color.GreenYellow
            .Text = "Running"
        End With
        
    End Sub
    

    Private Sub m_vStop()
        btnGo.Text = "Start"
        m_vEnd()

        With uxStatusMessage
            .BackColor = Color.Red
            .Text = "Stop"
        End With
    End Sub

    ''' <summary>
    ''' The LEFT JOIN keeps addresses that have no recorder row; their machine number is DBNull,
    ''' whose ToString gives an empty string.
    ''' </summary>
    Private Sub m_vGetMachineID()
        uxDeviceIPList.Items.Clear()
        Dim constr As String
        Dim dsData As DataSet
        constr = "Provider=Microsoft.Jet.Oledb.4.0;Data source=" & Application.StartupPath & "\TR.mdb;Jet OLEDB:Database Password=YOUR_DATABASE_PASSWORD;User Id=admin "
        m_colMachineID.Clear()
        dsData = m_dsGetDataTable("SELECT Connections.Address,TimeRecorders.MachNo FROM Connections LEFT JOIN TimeRecorders ON Connections.ID=TimeRecorders.ConID Order by TimeRecorders.MachNo, Connections.Address", constr)
        ' m_dsGetDataTable gives Nothing when the query fails; the map then stays empty and every
        ' sender gets an address-derived id.
        If dsData Is Nothing Then Exit Sub
        If dsData.Tables(0).Rows.Count <= 0 Then Exit Sub
        For i As Integer = 1 To dsData.Tables(0).Rows.Count
            If Not m_colMachineID.Contains(dsData.Tables(0).Rows(i - 1).Item(0).ToString) Then m_colMachineID.Add(dsData.Tables(0).Rows(i - 1).Item(1).ToString, dsData.Tables(0).Rows(i - 1).Item(0).ToString)
            uxDeviceIPList.Items.Add(dsData.Tables(0).Rows(i - 1).Item(1).ToString & " - " & dsData.Tables(0).Rows(i - 1).Item(0).ToString)
        Next
    End Sub

    ''' <summary>
    ''' Fill opens and closes the connection itself; on any error this shows a message and returns
    ''' Nothing instead of a DataSet.
    ''' </summary>
    Private Function m_dsGetDataTable(ByVal strSQL As String, ByVal strCon As String) As DataSet
        Dim dadData As OleDbDataAdapter

        Dim oleConnection As OleDbConnection
        Dim dsTemp As New DataSet
        Try
            oleConnection = New OleDbConnection(strCon)
            dadData = New OleDbDataAdapter(strSQL, oleConnection)
            dadData.Fill(dsTemp)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Cannot load database")
            dadData = Nothing
            oleConnection = Nothing
            Exit Function
        End Try
        dadData = Nothing
        oleConnection.Close()
        oleConnection = Nothing
        Return dsTemp
    End Function



    ''' <summary>
    ''' Runs on its own thread for the life of the form, polling once a second while the queue is
    ''' empty and otherwise handling one item per pass.
    ''' </summary>
    Private Sub m_vWriteMessage()
        Dim txtWrite As System.IO.StreamWriter
        Dim txtWrite2 As System.IO.StreamWriter
        Dim strMsg As String
        Dim strMachineID As String
        Dim strMsgIDAry() As String
        Dim strLog As String = ""
        Control.CheckForIllegalCrossThreadCalls = False
        Do

            Try
                Application.DoEvents()
                If m_MessageQueue.Count <= 0 Then
                    Threading.Thread.Sleep(1000)
                    Continue Do
                End If

                SyncLock m_objMessageQueueLock
                    ' Collection indexes start at 1, so item 1 is the oldest entry.
                    strMsg = m_MessageQueue.Item(1).ToString
                    m_MessageQueue.Remove(1)
                End SyncLock
                If strMsg.Length <= 0 Then Continue Do
                Dim strMsgAry() As String = strMsg.Split("-"c)
                ' The item must split on "-" into exactly the record and the sender address, so a
                ' "-" inside the record makes it be dropped.
                If strMsgAry.Length <> 2 Then Continue Do
                Dim strDateAry() As String = strMsgAry(0).Split(","c)
                If strDateAry.Length <> 5 Then Continue Do

                Threading.Thread.Sleep(10)
                ' Invoke waits for the UI thread; the list keeps only the newest 20 entries, while
                ' the counter counts every record.
                Me.Invoke(New MethodInvoker(Sub()
                                                lstMessage.Items.Add(strMsg)
                                                If lstMessage.Items.Count > 20 Then
                                                    lstMessage.Items.RemoveAt(0)
                                                End If
                                                m_i32Totals += 1
                                                labRecords.Text = m_i32Totals.ToString
                                            End Sub))

                strMsgIDAry = strMsg.Split(","c)
                strLog = strMsgIDAry(1) & "," & strMsgIDAry(2) & "," & strMsgIDAry(3) & "," & Mid(strMsgIDAry(4), 1, 10)
                strMsgIDAry = strMsg.Split("-"c)
                Try
                    ' A keyed Collection lookup throws for an address that is not in the map,
                    ' which sends control to the fallback below.
                    strMachineID = m_colMachineID(strMsgIDAry(1)).ToString
                    strLog = strMachineID & "," & strLog
                Catch ex As Exception
                    Try
                        'Convert IP to Machine ID
                        Dim ipAry() As String = strMsgIDAry(1).Split("."c)
                        strMachineID = ""
                        For i As Integer = 0 To ipAry.Length - 1
                            strMachineID = strMachineID & Strings.Right("00" & ipAry(i), 3)
                        Next
                        strLog = strMachineID & "," & strLog
                    Catch ex2 As Exception
                        Continue Do
                    End Try
                End Try
                
                ' The file is opened in append mode and closed for each record, so it is not held
                ' open between records; an unusable path goes to the general handler, which shows
                ' the error in the status label.
                txtWrite = New IO.StreamWriter(m_strSaveFile1, True)
                txtWrite.WriteLine(strLog)
                txtWrite.Close()
                txtWrite.Dispose()

                If m_strSaveToFile2 <> "1" Then Continue Do

                txtWrite2 = New IO.StreamWriter(m_strSaveFile2, True)
                txtWrite2.WriteLine(strLog)
                txtWrite2.Close()
                txtWrite2.Dispose()

            Catch ex As ArgumentOutOfRangeException
                SyncLock m_objMessageQueueLock
                    m_MessageQueue.Clear()
                    m_MessageQueue = New Collection
                End SyncLock
            Catch ex As ThreadAbortException
            Catch ex As Exception
                Me.Invoke(New MethodInvoker(Sub() uxStatusMessage.Text = "Write:" & ex.Message))
            End Try

        Loop
    End Sub

    ''' <summary>
    ''' Each accepted client gets its own ReceiveData thread, stored in the parallel collections
    ''' before it starts; any accept failure, including the one from Stop, ends the loop.
    ''' </summary>
    Private Sub StartTcpListener()

        Dim ClientSend As TcpClient
        Dim thdRECClient As Thread

       
        m_objServer.Start()


        Do While True
            Try
                ClientSend = m_objServer.AcceptTcpClient() 'wait here

                thdRECClient = New Threading.Thread(AddressOf Me.ReceiveData)
                m_TcpClients.Add(ClientSend)
                m_TcpClientsThread.Add(thdRECClient)
                thdRECClient.Start(ClientSend)
                Threading.Thread.Sleep(200)
            Catch ex As Exception
                Exit Do
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Reads one byte at a time: 0x02 bytes are skipped, 0x0D ends the frame and every other byte
    ''' is appended. A zero-byte read means the peer closed, and a 10-second silence makes Receive
    ''' throw; either one ends this connection.
    ''' </summary>
    Private Sub ReceiveData(ByVal objClient As Object)

        Dim c As TcpClient = CType(objClient, TcpClient)
        ' The bounds 0 to 3 give four bytes, and the whole array is sent, so the TCP reply is
        ' 0x02, "a", 0x0D and a trailing zero byte.
        Dim bAryTemp(3) As Byte
        ' Only element 0 is used, because each Receive call asks for a single byte.
        Dim bAry(256) As Byte

        Dim strMsg As String
        Dim strOrgMsg As String = ""
        bAryTemp(0) = &H2
        bAryTemp(1) = System.Text.Encoding.UTF8.GetBytes("a")(0)            '&H61
        bAryTemp(2) = &HD

        ' The remote address is read once and added to every record from this connection.
        Dim endP1 As IPEndPoint = CType(c.Client.RemoteEndPoint, IPEndPoint)

        Do
            Threading.Thread.Sleep(20)
            Try
                c.Client.ReceiveTimeout = 10000
                strOrgMsg = ""

                Do
                    If c.Client.Receive(bAry, 1, SocketFlags.None) = 0 Then Throw New IOException()

                    If bAry(0) = &HD Then 'CR

                        Exit Do

                    End If

                    If bAry(0) = &H2 Then Continue Do


                    strOrgMsg = strOrgMsg & System.Text.Encoding.UTF8.GetString(bAry, 0, 1)

                Loop

                Dim strMsgAry() As String = strOrgMsg.Split(","c)

                ' A frame must have exactly five comma fields with lengths 5, 14, 1, 10 and 10; a
                ' frame that fails gets no reply and reading goes on.
                If strMsgAry.Length <> 5 Then Continue Do
                If strMsgAry(0).Length <> 5 Then Continue Do    'BA100

                If strMsgAry(1).Length <> 14 Then Continue Do   'TRU1AH00003003

                If strMsgAry(2).Length <> 1 Then Continue Do    'P

                If strMsgAry(3).Length <> 10 Then Continue Do    '1700000000

                If strMsgAry(4).Length <> 10 Then Continue Do    '2007/03/24

                If strOrgMsg.Length <= 0 Or strOrgMsg = "" Then Continue Do

                ' The "-address" suffix is what m_vWriteMessage splits on to find the sender.
                strMsg = strOrgMsg & "-" & endP1.Address.ToString
                SyncLock m_objMessageQueueLock
                    m_MessageQueue.Add(strMsg)
                End SyncLock

                ' The reply is sent only after the record has been queued.
                c.Client.Send(bAryTemp)
                strOrgMsg = ""

            Catch exNull As NullReferenceException
                Exit Do
            Catch exIO As IOException
                Exit Do
            Catch ex As Exception
                Exit Do
            End Try
        Loop
        Try
            c.Close()
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Stopping the listener and closing the UDP socket first makes their blocked calls fail;
    ''' clients and their threads are then closed and aborted from last to first. Any exception
    ''' skips the remaining steps and shows a message.
    ''' </summary>
    Private Sub m_vEnd()
        Try
            m_objServer.Stop()
            m_thdListen.Abort()

            m_objUDPServer.Close()
            m_thdListenUDP.Abort()

            For iCounter As Integer = m_TcpClientsThread.Count To 1 Step -1
                CType(m_TcpClients(iCounter), TcpClient).Close()
                CType(m_TcpClientsThread(iCounter), Threading.Thread).Abort()
            Next
            m_TcpClients.Clear()
            m_TcpClientsThread.Clear()

        Catch ex As Exception
            MsgBox("Stop:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A user close only hides the window; a real shutdown needs the "E" command or Windows
    ''' shutting down. Each abort below has its own Try so that one failure does not skip the rest.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If m_bClose = False And e.CloseReason <> CloseReason.WindowsShutDown Then
            e.Cancel = True
            Me.Hide()
        Else
            Try
                If m_thdListen.IsAlive = True Then
                    m_vEnd()
                End If
            Catch ex As Exception

            End Try

            Try
                m_thdWriteMsg.Abort()
            Catch ex As Exception

            End Try

            Try
                m_thdWaitingCommand.Abort()
            Catch ex As Exception

            End Try
           
        End If
    End Sub

    ''' <summary>
    ''' Reads three current-user registry values, which are Nothing when missing. The command and
    ''' writer threads start only here and last for the life of the form, while m_vStart can run
    ''' again later.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_strSaveFile1 = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\Time Recorder Utility\TR51x", "RealTimeFile", Nothing)
        m_strSaveFile2 = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\Time Recorder Utility\TR51x", "RealTimeFileSecondPath", Nothing)
        m_strSaveToFile2 = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\Time Recorder Utility\TR51x", "RealTimeReceivingSecondPath", Nothing)

        uxDatabaseFile.Text = Application.StartupPath + "\TR.mdb"
        txtFile1.Text = m_strSaveFile1
        txtFile2.Text = m_strSaveFile2

        Try
            m_thdWaitingCommand = New Threading.Thread(AddressOf Me.m_vWaitingCommand)
            m_thdWriteMsg = New Threading.Thread(AddressOf Me.m_vWriteMessage)
            m_thdWaitingCommand.Start()
            m_thdWriteMsg.Start()
        Catch ex As Exception
            MsgBox("Load:" & ex.Message)
            Exit Sub
        End Try

        m_vStart()

    End Sub

    ''' <summary>
    ''' The whole datagram, read as ASCII, must exactly match one letter. The running state comes
    ''' from the button text, so "G" and "S" do nothing when the listeners are already in that
    ''' state.
    ''' </summary>
    Private Sub m_vWaitingCommand()
        Dim udp As New UdpClient(1002)
        Dim RemoteIpEndPoint As New IPEndPoint(IPAddress.Parse("255.255.255.255"), 0)
        udp.Client.ReceiveTimeout = 1000

        Control.CheckForIllegalCrossThreadCalls = False
        Do
            Try
                ' With the 1-second timeout this throws a SocketException, which is ignored so the
                ' loop keeps polling; any other exception ends the loop and closes the socket.
                Dim receiveBytes As [Byte]() = udp.Receive(RemoteIpEndPoint)
                Dim returnData As String = System.Text.Encoding.ASCII.GetString(receiveBytes)
                Select Case returnData
                    Case "P"
                        Me.Invoke(New MethodInvoker(AddressOf Me.Show))
                    Case "H"
                        Me.Invoke(New MethodInvoker(AddressOf Me.Hide))
                    Case "E"
                        ' The flag must be set before Close, or FormClosing would only hide the
                        ' window.
                        m_bClose = True
                        Me.Invoke(New MethodInvoker(AddressOf Me.Close))
                    Case "G"
                        If btnGo.Text = "Stop" Then Continue Do
                        Me.Invoke(New MethodInvoker(AddressOf m_vStart))
                    Case "S"
                        If btnGo.Text = "Start" Then Continue Do
                        Me.Invoke(New MethodInvoker(AddressOf m_vStop))
                End Select
                Application.DoEvents()
            Catch ex2 As SocketException
            Catch ex As Exception
                Exit Do
            End Try
        Loop
        Try
            udp.Close()
        Catch ex2 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The button text acts as the running flag, and it is also checked by the "G" and "S"
    ''' commands.
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        With btnGo
            If .Text = "Start" Then
                m_vStart()
            Else
                m_vStop()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Each datagram is one record: a leading 0x02 is removed, but no field checks are made here,
    ''' so m_vWriteMessage's checks are the only filter.
    ''' </summary>
    Private Sub StartUDPListener()
        Dim ipEP As IPEndPoint = New IPEndPoint(IPAddress.Parse("255.255.255.255"), 0)
        Dim bAryTemp(3) As Byte

        Dim strOrgMsg As String

        Try
            If m_objUDPServer Is Nothing Then
                m_objUDPServer = New UdpClient(2001)
            End If
            If m_objUDPServer.Client Is Nothing Then
                m_objUDPServer = New UdpClient(2001)
            End If
            m_objUDPServer.Client.ReceiveTimeout = 1000
            Control.CheckForIllegalCrossThreadCalls = False
            bAryTemp(0) = &H2
            bAryTemp(1) = System.Text.Encoding.UTF8.GetBytes("a")(0)        '&H61
            bAryTemp(2) = &HD
        Catch ex As Exception
            Exit Sub
        End Try
        Do
            Try
                ' Timeouts throw a SocketException, which is ignored; after m_vEnd closes the
                ' socket, a receive fails another way, and the handler then sets the field to
                ' Nothing and ends the loop.
                Dim receiveBytes As [Byte]() = m_objUDPServer.Receive(ipEP)

                strOrgMsg = System.Text.Encoding.ASCII.GetString(receiveBytes)

                If strOrgMsg.Length <= 0 Then Continue Do
                If Strings.Left(strOrgMsg, 1) = Chr(&H2) Then strOrgMsg = Mid(strOrgMsg, 2)

                strOrgMsg = strOrgMsg + "-" + ipEP.Address.ToString
                SyncLock m_objMessageQueueLock
                    m_MessageQueue.Add(strOrgMsg)
                End SyncLock

                ' The three-byte reply goes to the sender's address on port 1001, not to the port
                ' the datagram came from.
                Dim endPtmp As IPEndPoint = New IPEndPoint(ipEP.Address, 1001)

                m_objUDPServer.Send(bAryTemp, 3, endPtmp)
            Catch se As SocketException
            Catch ex As Exception
                m_objUDPServer.Close()
                m_objUDPServer = Nothing
                Exit Do
            End Try
        Loop
    End Sub


    ''' <summary>
    ''' Shows the error only when the runtime is about to end the process.
    ''' </summary>
    Public Sub UnhandledExceptionEventRaised( _
       ByVal sender As System.Object, _
       ByVal e As System.UnhandledExceptionEventArgs _
       )

        ' Panic if we're terminating because of an unhandled exception
        If (e.IsTerminating) Then
            Dim objError As Object = e.ExceptionObject
            MessageBox.Show("Error: " & objError.ToString())
        End If

    End Sub

    Public Sub New()

        ' The handler is registered before InitializeComponent, so exceptions raised while the
        ' form is being built are reported too.
        AddHandler System.AppDomain.CurrentDomain.UnhandledException, AddressOf Me.UnhandledExceptionEventRaised

        System.Windows.Forms.Application.EnableVisualStyles()


        System.Windows.Forms.Application.DoEvents()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub uxViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles uxViewLog.Click
        Try
            ' Opens the path currently in txtFile1, not the stored setting; if the program cannot
            ' be started, nothing is shown.
            System.Diagnostics.Process.Start("notepad.exe", txtFile1.Text)
        Catch ex As Exception
        End Try
    End Sub
End Class
