''' <summary>
''' Holds the runtime pieces the game is built from: a shared name-to-object registry, thin form and
''' control subclasses that expose "Да"/"Нет" strings instead of Booleans, helpers for messages and
''' dice, and a line-based TCP peer. runCS does its socket work on background tasks. It sends every
''' join and every received line through BeginInvoke on a hidden control, so its events fire on the
''' thread that called Start. Objects are found by keys of the form "Window.Name", which the startup
''' code fills.
''' </summary>
Public Class RunProj
    Public Shared isINITIALIZATED As Boolean
    ''' <summary>
    ''' Keys look like "Окно1.Текст1"; values are the live controls and helper objects themselves.
    ''' </summary>
    Public Shared Objs As New Dictionary(Of String, Object)
    Public isCLOSING As Boolean
    Public Shared Function GetObjFromUniqName(ByVal name As String) As Object
        ' A name that was never registered makes the indexer throw KeyNotFoundException; there is
        ' no fallback value.
        Return Objs(name)
    End Function
End Class

' Nothing in this program reads an event's properties, so the record keeps none.
Public Class PropertysSobyt
    Public Sub New(ByVal obj As Object, ByVal args As Object, ByVal value As Object, ByVal name As String)
    End Sub
    Public Sub Zavershit()
    End Sub
End Class

Module RunLib
    Public Function trans(ByVal text As String, ByVal a As Boolean, ByVal b As Boolean, ByVal c As Boolean, ByVal d As Boolean) As String
        Return text
    End Function
    Public Function DaOrNet(ByVal text As String) As Boolean
        ' Both sides go through UCase, so "да" and "ДА" match too; any other text, including
        ' empty, gives False.
        Return UCase(text) = UCase("Да")
    End Function
    Public Function ToDouble(ByVal text As Object) As Double
        ' Val reads the leading number and stops at the first character it cannot use, so "12
        ' очков" gives 12 and "" gives 0.
        Return Val(text)
    End Function
    Public Function TextBoxAllow(ByVal sender As Object, ByVal e As KeyPressEventArgs) As Boolean
        ' True means the key should be rejected: OnlyNumbers on the sender is "Да" and the key is
        ' neither a digit nor a control key such as Backspace. For example, 'a' on such a box
        ' gives True and '5' gives False.
        Return DaOrNet(sender.OnlyNumbers) And Not (Char.IsDigit(e.KeyChar) Or Char.IsControl(e.KeyChar))
    End Function
End Module

Public Class runF
    Inherits Form
    Public ReadOnly Props As Object = Me
    Public MainForm As String = "Нет", CancelClose As String = "Нет"
    Private inClosing As Boolean
    ' Mono's Application.Exit raises FormClosing again on the form whose handler called it.
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' A nested call that arrives while the base handler is still running returns here, so
        ' FormClosing subscribers run once per outer close.
        If inClosing Then Return
        inClosing = True
        MyBase.OnFormClosing(e)
        inClosing = False
    End Sub
End Class

Public Class runB
    Inherits Button
    Public ReadOnly Props As Object = Me, MyObj As Object = Me
    ''' <summary>
    ''' Shadows the Boolean Enabled: code typed as runB sees "Да"/"Нет", while code typed as Button
    ''' still sees the Boolean.
    ''' </summary>
    Public Shadows Property Enabled As String
        Get
            Return If(MyBase.Enabled, "Да", "Нет")
        End Get
        Set(ByVal value As String)
            MyBase.Enabled = DaOrNet(value)
        End Set
    End Property
End Class

Public Class runL
    Inherits Label
    Public ReadOnly Props As Object = Me
End Class

Public Class runT
    Inherits TextBox
    Public OnlyNumbers As String = "Нет"
End Class

Public Class runM
    Public Event ChangedValue(ByVal sender As Object, ByVal e As EventArgs)
    Public ReadOnly MyObj As Object = Me
End Class

Public Class runPO
    Public ReadOnly Props As Object = Me
    Private ReadOnly rnd As New Random
    Public Function Split(ByVal text As String, ByVal separator As String, ByVal n As Integer) As String
        Dim parts = Strings.Split(text, separator)
        ' n counts from 1. Split("ЧужиеОчки: 15", " ", 2) yields "15", while n = 3 exceeds the two
        ' parts and yields "".
        Return If(n <= parts.Length, parts(n - 1), "")
    End Function
    Public Sub Showmessage(ByVal text As String, ByVal buttons As String, ByVal icon As String, ByVal title As String)
        MessageBox.Show(text, title)
    End Sub
    Public Function RandomNumber(ByVal max As Integer) As Integer
        ' Random.Next excludes its upper bound, hence max + 1: max = 6 gives 1 to 6.
        Return rnd.Next(1, max + 1)
    End Function
End Class

Public Class runCS
    Public Event ConnectionClient(ByVal sender As Object, ByVal e As WinsockConnectionRequestEventArgs)
    Public Event ConnectedToServer(ByVal sender As Object, ByVal e As WinsockConnectedEventArgs)
    Public Event TextReceived(ByVal sender As Object, ByVal e As EventArgs)
    Public ReadOnly Props As Object = Me, MyObj As Object = Me
    Public Clientservertype As String = "сервер", Receivedtext As String = ""
    ''' <summary>
    ''' Never shown; it exists only so BeginInvoke can carry socket results onto the thread that
    ''' called Start.
    ''' </summary>
    Private ReadOnly sync As New Control
    Private ReadOnly writers As New List(Of StreamWriter)
    Private listener As TcpListener

    ''' <summary>As "сервер" listens on port on all interfaces, else connects to address:port.</summary>
    Public Sub Start(ByVal address As String, ByVal port As Integer)
        ' Must come before any task starts, because BeginInvoke on a control without a handle
        ' throws.
        sync.CreateControl()
        If UCase(Clientservertype) = UCase("сервер") Then
            listener = New TcpListener(IPAddress.Any, port)
            listener.Start()
            Task.Run(Sub() Accept())
        Else
            ' The TcpClient constructor blocks while connecting, so it runs inside the task, and
            ' ConnectedToServer is raised only once the connection exists.
            Task.Run(Sub() Receive(New TcpClient(address, port), Sub() RaiseEvent ConnectedToServer(Me, New WinsockConnectedEventArgs)))
        End If
    End Sub
    Private Sub Accept()
        Do
            ' Blocks until a peer connects, and each peer gets its own receive task and
            ' ConnectionClient event. Stopping the listener makes this call throw, which ends the
            ' loop.
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Receive(client, Sub() RaiseEvent ConnectionClient(Me, New WinsockConnectionRequestEventArgs)))
        Loop
    End Sub
    Private Sub Receive(ByVal client As TcpClient, ByVal joined As Action)
        Dim writer As New StreamWriter(client.GetStream(), New UTF8Encoding) With {.AutoFlush = True}
        Dim reader As New StreamReader(client.GetStream())
        SyncLock writers
            ' Registered before the join event is posted, so a handler reacting to the join can
            ' already send to this peer.
            writers.Add(writer)
        End SyncLock
        sync.BeginInvoke(joined)
        Try
            Dim line = reader.ReadLine()
            Do Until line Is Nothing
                ' Lines are posted in arrival order and handled one at a time on the Start thread.
                ' The writer is removed once ReadLine returns Nothing or the read fails.
                sync.BeginInvoke(New Action(Of String)(AddressOf Received), line)
                line = reader.ReadLine()
            Loop
        Finally
            SyncLock writers
                writers.Remove(writer)
            End SyncLock
        End Try
    End Sub
    Private Sub Received(ByVal text As String)
        ' Set before the event is raised so TextReceived handlers can read the current line from
        ' Receivedtext.
        Receivedtext = text
        RaiseEvent TextReceived(Me, EventArgs.Empty)
    End Sub
    Public Sub Sendtoclients(ByVal text As String)
        SyncLock writers
            For Each writer In writers
                writer.WriteLine(text)
            Next
        End SyncLock
    End Sub
    Public Sub Sendtoserver(ByVal text As String)
        ' In client mode the only writer is the server connection, so the shared broadcast reaches
        ' just the server.
        Sendtoclients(text)
    End Sub
    Public Sub Closelistener()
        listener.Stop()
    End Sub
End Class
