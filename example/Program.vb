' Stands in for the VB6 program: it creates the library's classes, hands them its config file and handles their events.
Module Program
    WithEvents Listener As New ComComponent.NET_Listener
    WithEvents CallBack As New ComComponent.VB6_CallBack

    Sub Main(ByVal args As String())
        Dim text = String.Join(" ", args)
        Listener.Hello(text)
        CallBack.Message(text)
        CallBack.Message1()
        Listener.Start()
        Console.ReadLine()
        Listener.Abort()
    End Sub

    Sub MyEvent(ByVal sender As Object, ByVal e As EventArgs) Handles Listener.MyEvent, CallBack.MyEvent
        Console.WriteLine(sender)
    End Sub
End Module
