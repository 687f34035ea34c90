' Reads an IP address and port from the application's configuration and starts one background
' thread that accepts a single TCP client. It then raises MyEvent for every 32-bit integer read
' from that client, passing the integer as the event sender. Abort closes the client and listener
' and aborts the thread. Errors are shown in message boxes rather than thrown.
Imports System.Configuration
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.IO

<ComClass("6372182F-800A-4BFF-A2AC-2994EA24BF99", "B59CCCFB-0F42-4205-8826-676536E931B3", "849AEA57-4378-4A54-B06F-7A7F585906E8")> _
Public Class NET_Listener
    Public Event MyEvent As EventHandler
    Dim ValidIP As Regex = New Regex("^[1-2]?\d{1,2}\.[1-2]?\d{1,2}\.[1-2]?\d{1,2}\.[1-2]?\d{1,2}$")
    Dim NewThread As Thread
    Dim LocalIP As IPAddress
    Dim Listener As TcpListener
    Dim BinReader As BinaryReader
    Dim TCPClient As TcpClient
    Dim NetStream As NetworkStream
    Dim Config As Collections.Specialized.NameValueCollection
    Dim Result As Integer

    Public Function Hello(ByVal b As String)
        MsgBox(b & vbCrLf & "Поток : " & AppDomain.GetCurrentThreadId.ToString & vbCrLf & "Thread Apartment State: " & Thread.CurrentThread.ApartmentState.ToString)
    End Function

    Public Function Start()
        ' Start does nothing while NewThread is set. Abort clears it so that Start can run again.
        If NewThread Is Nothing Then
            Config = ConfigurationSettings.AppSettings
            If Config.Count = 0 Then
                MsgBox("Ошибка. Нет файла конфигурации " & vbCrLf & AppDomain.CurrentDomain.SetupInformation.ConfigurationFile & _
                       vbCrLf & "в каталоге " & vbCrLf & AppDomain.CurrentDomain.SetupInformation.ApplicationBase)
            Else
                If Len(Config("IP")) = 0 Or Len(Config("PORT")) = 0 Then
                    MsgBox("Ошибка. В файле конфигурации " & vbCrLf & AppDomain.CurrentDomain.SetupInformation.ConfigurationFile & _
                           vbCrLf & "в каталоге " & vbCrLf & AppDomain.CurrentDomain.SetupInformation.ApplicationBase() & _
                           vbCrLf & "Нет ключей - """ & "IP" & """ или """ & "PORT" & """ ")
                Else
                    ' Val reads leading digits, so "80abc" gives 80 and a non-numeric port gives
                    ' 0. And evaluates both sides.
                    If ValidIP.IsMatch(Config("IP")) And Val(Config("PORT")) <= IPEndPoint.MaxPort Then
                        NewThread = New Thread(AddressOf TCP_Listener)
                        NewThread.Start()
                    Else
                        MsgBox("Ошибка. В файле конфигурации " & vbCrLf & AppDomain.CurrentDomain.SetupInformation.ConfigurationFile & _
                               vbCrLf & "в каталоге " & vbCrLf & AppDomain.CurrentDomain.SetupInformation.ApplicationBase() & _
                               vbCrLf & "Неверно заданы ключи - """ & "IP" & """ или """ & "PORT" & """ ")
                    End If
                End If
            End If
        End If
    End Function

    Public Sub Abort()
        ' Closing the client and stopping the listener first releases the socket before the worker
        ' thread is aborted.
        If Not TCPClient Is Nothing Then TCPClient.Close()
        If Not Listener Is Nothing Then Listener.Stop()
        Listener = Nothing
        BinReader = Nothing
        TCPClient = Nothing
        If Not NewThread Is Nothing Then NewThread.Abort()
        NewThread = Nothing

    End Sub

    Private Sub TCP_Listener()
        Try
            LocalIP = IPAddress.Parse(Config("IP"))
            Listener = New TcpListener(LocalIP, Val(Config("PORT")))
            Listener.Start()
            TCPClient = Listener.AcceptTcpClient()
            NetStream = TCPClient.GetStream()
            BinReader = New BinaryReader(NetStream)
            ' The loop ends only by exception, for example EndOfStreamException when the client
            ' disconnects. NewThread still refers to the finished thread afterwards, so Start
            ' won't restart until Abort is called.
            While True
                ' ReadInt32 consumes exactly four bytes as a little-endian integer.
                Result = BinReader.ReadInt32()
                RaiseEvent MyEvent(Result, EventArgs.Empty)
            End While
        Catch ex As Exception
            ' The exception raised by Abort is ignored silently. Every other failure is reported.
            If TypeName(ex) = "ThreadAbortException" Then
            Else
                MsgBox("Ошибка TCP/IP" & vbCrLf & ex.Message() & vbCrLf & "Поток : " & AppDomain.GetCurrentThreadId.ToString & vbCrLf & "Thread Apartment State: " & Thread.CurrentThread.ApartmentState.ToString())
            End If
        End Try

    End Sub
End Class
