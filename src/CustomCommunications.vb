Option Strict On
Option Explicit On

Imports System.Net


''' <summary>
''' Wraps one accepted TCP connection. Incoming bytes are raised as text through LineReceived,
''' and text or single bytes can be sent back. m_Connected gates everything; once it is cleared,
''' this object never sends or reads again.
''' </summary>
Public Class TCPIPClient
    Public Event LineReceived(ByVal Sender As TCPIPClient, ByVal Data As String)

    Private Const READ_BUFFERSIZE As Integer = 255

    Private m_oClient As System.Net.Sockets.TcpClient
    ''' <summary>
    ''' A VB array bound is the upper index, so this holds 256 bytes. Reads ask for 255, so
    ''' index 255 is never written.
    ''' </summary>
    Private m_bReadBuffer(READ_BUFFERSIZE) As Byte

    Private m_Connected As Boolean = False

    Private m_sName As String = ""

    Private m_iType As ClientType

    Public Sub New(ByVal Client As System.Net.Sockets.TcpClient, ByVal Type As ClientType, ByVal eventhandler As LineReceivedEventHandler)
        Try
            m_oClient = Client
            Me.Type = Type

            ' The handler is attached before the first read is started, so no received data
            ' can be raised without a subscriber.
            AddHandler LineReceived, eventhandler

            ' This is the only place m_Connected can become True. It is set before the first read
            ' is started, so data that arrives at once is read and not dropped.
            m_Connected = m_oClient.Connected

            'Start the thread that waits for incoming data with an asynchronous callback to StreamReceiver()
            m_oClient.GetStream.BeginRead(m_bReadBuffer, 0, READ_BUFFERSIZE, AddressOf StreamReceiver, Nothing)
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            frmMain.LogExceptionError(ex, Environment.StackTrace)
        End Try
    End Sub

    Public Sub SendData(ByVal Data As String)
        Try
            ' Nothing is sent before a connection has been marked active. After a drop has
            ' been reported, later calls do nothing, so the message box appears only once.
            If m_Connected Then
                If m_oClient.Connected = False Then
                    If (m_iType = ClientType.LinescanViewer) Then
                        MsgBox("Error: The connection to Linescan Viewer was lost unexpectedly." & vbNewLine & _
                        "Please restart the Linescan Viewer application.")
                    ElseIf (m_iType = ClientType.TriggerSync) Then
                        MsgBox("Error: The connection to TriggerSync was lost unexpectedly." & vbNewLine & _
                        "Please restart the TriggerSync application.")
                    Else
                        ' ZeissMTB, PrairieView and Unknown all get this generic message.
                        MsgBox("Error: A connection was lost unexpectedly." & vbNewLine & _
                        "Please restart the Prairie View application.")
                    End If
                    m_Connected = False
                    m_oClient.Close()
                Else
                    'Write to the stream in between stream reads
                    SyncLock (m_oClient.GetStream)
                        ' Text goes out as UTF-8, the StreamWriter default, but is read back
                        ' as ASCII. The writer is not disposed because disposing a
                        ' StreamWriter closes the network stream.
                        Dim oStreamWriter As New System.IO.StreamWriter(m_oClient.GetStream)
                        oStreamWriter.Write(Data)
                        oStreamWriter.Flush()
                    End SyncLock
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            frmMain.LogExceptionError(ex, Environment.StackTrace)
        End Try
    End Sub

    Public Sub SendData(ByVal Data As Byte)
        Try
            If m_Connected Then
                If m_oClient.Connected = False Then
                    If (m_iType = ClientType.LinescanViewer) Then
                        MsgBox("Error: The connection to Linescan Viewer was lost unexpectedly." & vbNewLine & _
                        "Please restart the Linescan Viewer application.")
                    ElseIf (m_iType = ClientType.TriggerSync) Then
                        MsgBox("Error: The connection to TriggerSync was lost unexpectedly." & vbNewLine & _
                        "Please restart the TriggerSync application.")
                    Else
                        MsgBox("Error: A connection was lost unexpectedly." & vbNewLine & _
                        "Please restart the Prairie View application.")
                    End If
                    m_Connected = False
                    m_oClient.Close()
                Else
                    'Write to the stream in between stream reads
                    SyncLock (m_oClient.GetStream)
                        Dim oBinaryWriter As New System.IO.BinaryWriter(m_oClient.GetStream)
                        ' Writing a Byte through BinaryWriter sends exactly one byte with no
                        ' length prefix.
                        oBinaryWriter.Write(Data)
                        oBinaryWriter.Flush()
                    End SyncLock
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            frmMain.LogExceptionError(ex, Environment.StackTrace)
        End Try
    End Sub


    Private Sub StreamReceiver(ByVal ar As IAsyncResult)
        Try
            Dim iBytesRead As Integer = 0
            Dim sAsciiData As String = String.Empty

            'If the connection isn't active, get out
            If ((m_Connected = True) AndAlso (m_oClient.Connected = False)) Then
                m_Connected = False
                m_oClient.Close()
                Exit Sub
            End If

            If (m_Connected = False) Then Exit Sub

            'Lock the stream during the reading (clause), this ensures the stream won't change in mid-read.
            SyncLock (m_oClient.GetStream)
                ' A result of 0 means the remote side closed, and no event is raised for it.
                iBytesRead = m_oClient.GetStream.EndRead(ar)
            End SyncLock

            If iBytesRead > 0 Then
                ' Each read is raised as it arrives, with no line framing. One message may
                ' span several events, or several messages may share one. Bytes above 127
                ' decode as '?'.
                sAsciiData = System.Text.Encoding.ASCII.GetString(m_bReadBuffer, 0, iBytesRead)

                'Fire an event if there was ascii data to fire
                RaiseEvent LineReceived(Me, sAsciiData)
            Else
                ' The remote side closed, so this end closes too and no further read is started.
                m_Connected = False
                m_oClient.Close()
            End If

            'Tell the stream to start asynchronously waiting for data
            If (m_Connected) AndAlso (m_oClient.Connected = True) Then
                SyncLock (m_oClient.GetStream)
                    m_oClient.GetStream.BeginRead(m_bReadBuffer, 0, _
                        READ_BUFFERSIZE, AddressOf StreamReceiver, Nothing)
                End SyncLock

            End If
        Catch ex As Exception
            ' This only logs because it runs off the UI thread.
            frmMain.LogExceptionError(ex, Environment.StackTrace)
        End Try
    End Sub


    Public Property Name() As String
        Get
            Return m_sName
        End Get
        Set(ByVal value As String)
            m_sName = value
        End Set
    End Property

    Public Enum ClientType
        Unknown
        TriggerSync
        LinescanViewer
        ZeissMTB
        PrairieView
    End Enum

    Public Property Type() As ClientType
        Get
            Return m_iType
        End Get
        Set(ByVal value As ClientType)
            m_iType = value
        End Set
    End Property

    Public Sub Close()
        ' Calling this again, or after a drop, does nothing.
        If (m_Connected) Then
            m_Connected = False
            m_oClient.Client.Disconnect(True)
            m_oClient.Close()
        End If
    End Sub
End Class

''' <summary>
''' Accepts connections on one port and forwards every client's data through a single
''' LineReceived event. Sender identifies the client.
''' </summary>
Public Class TCPIPListener
    'Fires whenever data is received.
    Public Event LineReceived(ByVal Sender As TCPIPClient, ByVal Data As String)

    Private m_thrdCurrent As System.Threading.Thread
    Private m_oListener As System.Net.Sockets.TcpListener
    Private m_iPortNumber As Integer = -1

    Private m_stopping As Boolean = False

    Sub New(ByVal PortNumber As Integer, ByVal Type As TCPIPClient.ClientType)
        m_iPortNumber = PortNumber
        Me.Type = Type
    End Sub

    Public Sub StartListening()
        Try
            ' Restarting stops any earlier listening thread first.
            If m_thrdCurrent IsNot Nothing Then StopListening()
            m_thrdCurrent = New System.Threading.Thread(AddressOf DoListen)
            m_thrdCurrent.Priority = Threading.ThreadPriority.BelowNormal
            ' The flag is reset before Start so the new loop runs.
            m_stopping = False
            m_thrdCurrent.Start()
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)
            frmMain.LogExceptionError(ex, Environment.StackTrace)
        End Try
    End Sub

    Public Sub StopListening()
        Try
            m_stopping = True
            m_oListener.Stop()
            ' Each loop pass sleeps at most 1.2 s, so a normal exit fits well within 5000 ms.
            If Not m_thrdCurrent.Join(5000) Then
                'The thread has not closed in the allotted time. This is probably because it is in the middle 
                'of handling an incoming connection, and that process has spun off thread. Since the listener 
                'is closed it will never receive another connection, but if the thread is not closed it will 
                'lock up the library. So, force it closed.
                m_thrdCurrent.Abort()
            End If
            m_thrdCurrent = Nothing
        Catch ex As Exception
            'I expect that closing the thread may result in various errors. We can ignore these.
        End Try
    End Sub

    Private Sub DoListen()
        Try
            ' Listens on every IPv4 interface, loopback included, so local applications can connect.
            m_oListener = New System.Net.Sockets.TcpListener(IPAddress.Any, m_iPortNumber)
            m_oListener.Start()

            ' Polling Pending instead of blocking on Accept lets m_stopping be checked on
            ' every pass.
            Do Until m_stopping
                Try
                    If m_oListener.Pending Then
                        ' No reference is kept here; the pending read keeps the client alive.
                        ' StopListening does not close accepted clients, and each client gets
                        ' the listener's Type.
                        Dim oClient As New TCPIPClient(m_oListener.AcceptTcpClient, m_iType, AddressOf OnLineReceived)

                    Else
                        System.Threading.Thread.Sleep(1000)
                    End If
                Catch
                End Try
                ' This pause follows every pass, so at most one connection is accepted per 200
                ' ms.
                System.Threading.Thread.Sleep(200)
            Loop
        Catch ex As Exception
            ' A port that can't be bound is logged; this only logs because it runs off the UI thread.
            frmMain.LogExceptionError(ex, Environment.StackTrace)
        End Try
    End Sub

    Private Sub OnLineReceived(ByVal Sender As TCPIPClient, ByVal Data As String)
        RaiseEvent LineReceived(Sender, Data)
    End Sub

    Public ReadOnly Property CurrentThread() As System.Threading.Thread
        Get
            Return m_thrdCurrent
        End Get
    End Property

    Private m_iType As TCPIPClient.ClientType

    Public Property Type() As TCPIPClient.ClientType
        Get
            Return m_iType
        End Get
        Set(ByVal value As TCPIPClient.ClientType)
            m_iType = value
        End Set
    End Property
End Class
