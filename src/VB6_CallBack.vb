' Exposes to COM a class that records its creation time, shows that time in a message box, and
' raises MyEvent with it from a separate thread.
Imports System.Threading

<ComClass("A51FA4BB-ED3E-4DB4-AE7D-742B83A91D8A", "B3182A98-068E-4AA1-AC72-B30F5922E1FE", "396F5E25-9344-4833-AE1C-3E0690F031D7")> _
Public Class VB6_CallBack

    Public Event MyEvent(ByVal sender As Object, ByVal e As EventArgs)
    Private CreationTime As DateTime = Nothing
    Sub New()
        CreationTime = DateTime.Now
    End Sub
    Public Function Message(ByVal b As String)
        MsgBox(b & vbCrLf & CreationTime)
    End Function

    Public Function Message1()
        ' MyEvent is raised on this new thread, not the caller's, and only after its message box
        ' is closed.
        Dim MyThread As New Thread(AddressOf MyPotok)
        MyThread.Start()
    End Function

    Sub MyPotok()
        MsgBox("Привет из нового потока " & AppDomain.GetCurrentThreadId.ToString & ". Press any key чтобы передать событие в VB")
        'вызываем событие
        RaiseEvent MyEvent(CreationTime, EventArgs.Empty) 'отправляет событие, отправитель - время создания объекта
    End Sub
End Class
