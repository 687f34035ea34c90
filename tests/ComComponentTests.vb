Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports ComComponent
Imports Xunit

Public Class ComComponentTests
    Const Port = 8087

    ' Waits for the open message box, closes it and returns its text.
    Shared Function Box() As String
        ' The search polls 100 times with 100 ms pauses, so it waits about ten seconds before
        ' giving up and returning Nothing.
        For i = 1 To 100
            ' The first open form whose window handle exists is taken to be the message box.
            Dim f = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.IsHandleCreated)
            If f IsNot Nothing Then
                ' The text is read through reflection from the form's private msgbox_text field.
                Dim text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                ' Close runs through Invoke so that it executes on the thread that owns the form.
                f.Invoke(New MethodInvoker(AddressOf f.Close))
                Return text
            End If
            Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    ' Writes the numbers in one write to the listener, closes the client and returns the box that follows.
    Shared Function Serve(ByVal ParamArray numbers As Integer()) As String
        ' The pause gives the listener time to begin accepting before the client connects.
        Thread.Sleep(500)
        Using client As New TcpClient("127.0.0.1", Port)
            ' Each Integer becomes four bytes in machine byte order, so Serve(1, -7, 300, 70000)
            ' sends 16 bytes in one write.
            Dim bytes = numbers.SelectMany(AddressOf BitConverter.GetBytes).ToArray()
            client.GetStream().Write(bytes, 0, bytes.Length)
        End Using
        Return Box()
    End Function

    <Fact>
    Public Sub Listener_RaisesEachNumberThenShowsStreamError()
        Dim listener As New NET_Listener(), got As New List(Of Object)
        AddHandler listener.MyEvent, Sub(sender, e) got.Add(sender)
        listener.Start()
        Dim text = Serve(1, -7, 300, 70000)
        listener.Abort()
        Assert.Equal(New Object() {1, -7, 300, 70000}, got)
        ' Once the four numbers are raised, the next read finds the stream closed, and the box
        ' text must begin with this error heading and the end-of-stream message.
        Assert.StartsWith("Ошибка TCP/IP" & vbCrLf & "Unable to read beyond the end of the stream." & vbCrLf, text)
    End Sub

    <Fact>
    Public Sub Abort_LetsStartServeANewClient()
        Dim listener As New NET_Listener(), got As New List(Of Object)
        AddHandler listener.MyEvent, Sub(sender, e) got.Add(sender)
        listener.Start()
        ' The pause lets the first Start get under way, so the Abort stops a running listener and
        ' not one that is still starting.
        Thread.Sleep(500)
        listener.Abort()
        listener.Start()
        Serve(42)
        listener.Abort()
        Assert.Equal(New Object() {42}, got)
    End Sub

    ' Runs Start in a domain of its own and hands back its box.
    Shared Sub StartInDomain()
        ' The watcher starts before Start, so a box shown during Start is closed and its text is
        ' captured.
        Dim text = Task.Run(AddressOf Box)
        Call New NET_Listener().Start()
        ' SetData carries the text out of the created domain so the test can read it with GetData.
        AppDomain.CurrentDomain.SetData("box", text.Result)
    End Sub

    <Theory>
    <InlineData("<add key='IP' value='127.0.0.1'/>", "Нет ключей")>
    <InlineData("<add key='IP' value='127.0.0.1x'/><add key='PORT' value='8087'/>", "Неверно заданы ключи")>
    <InlineData("<add key='IP' value='127.0.0.1'/><add key='PORT' value='65536'/>", "Неверно заданы ключи")>
    <InlineData(Nothing, "Нет файла конфигурации")>
    Public Sub Start_RefusesBadConfig(ByVal settings As String, ByVal expected As String)
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        If settings IsNot Nothing Then IO.File.WriteAllText(file, "<configuration><appSettings>" & settings & "</appSettings></configuration>")
        Dim setup As New AppDomainSetup() With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = file}
        ' Each case runs in its own domain, whose configuration file is the temp file, or a path
        ' that was never written when settings is Nothing.
        Dim domain = AppDomain.CreateDomain("config", Nothing, setup)
        domain.DoCallBack(AddressOf StartInDomain)
        Assert.Contains(expected, domain.GetData("box"))
        ' The refused Start must leave the port closed, so connecting fails.
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", Port))
        AppDomain.Unload(domain)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Hello_ShowsTextThreadAndApartment()
        Dim text = Task.Run(AddressOf Box)
        Call New NET_Listener().Hello("hi")
        Assert.Equal("hi" & vbCrLf & "Поток : " & AppDomain.GetCurrentThreadId() & vbCrLf &
                     "Thread Apartment State: " & Thread.CurrentThread.GetApartmentState().ToString(), text.Result)
    End Sub

    <Fact>
    Public Sub CallBack_MessageShowsCreationTime_Message1RaisesAfterBox()
        Dim before = DateTime.Now
        Dim callBack As New VB6_CallBack()
        Dim after = DateTime.Now, fired As New ManualResetEventSlim(), sender As Object = Nothing
        AddHandler callBack.MyEvent, Sub(s, e)
                                         sender = s
                                         fired.Set()
                                     End Sub
        Dim text = Task.Run(AddressOf Box)
        callBack.Message("hi")
        Assert.True(Task.Run(AddressOf callBack.Message1).Wait(3000))
        ' Message1 has returned, but the event must not fire while its box is still open.
        Assert.False(fired.Wait(500))
        Assert.StartsWith("Привет из нового потока", Box())
        Assert.True(fired.Wait(5000))
        ' The sender is a date that lies between the times taken just before and just after the
        ' object was constructed.
        Assert.InRange(CDate(sender), before, after)
        Assert.Equal("hi" & vbCrLf & CStr(sender), text.Result)
    End Sub
End Class
