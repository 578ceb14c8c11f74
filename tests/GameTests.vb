''' <summary>
''' Drives the game through its module-level objects. Each test calls Zapusk or Main afresh and
''' often talks to the program over a real loopback TCP socket that acts as the other player.
''' Because runCS posts network results through BeginInvoke to the test thread, waits pump the
''' message queue with Application.DoEvents instead of sleeping. Helpers pick a free port, start
''' either side and wait for play to begin, and close the modal boxes the win check shows. Handlers
''' are also called directly with Nothing arguments to check game logic without the network.
''' </summary>
Public Class GameTests
    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Port 0 lets the OS pick an unused port, and the listener is stopped so the program can
        ' bind it.
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Private Shared Sub WaitFor(ByVal done As Func(Of Boolean))
        Dim until = Now.AddSeconds(10)
        Do Until done() Or Now > until
            ' Runs the posted BeginInvoke callbacks on this thread, where Zapusk created the sync
            ' control; without this pumping, received lines would never be handled.
            Application.DoEvents()
        Loop
        ' Checks again after the ten-second limit, so a timeout fails as an assertion.
        Assert.True(done())
    End Sub

    Private Shared Function Надпись(ByVal name As String) As Object
        Return RunProj.GetObjFromUniqName("Окно1.Надпись" & name)
    End Function

    ' Starts the program as type and returns the other player, once the game has begun.
    Private Shared Function Play(ByVal type As String) As TcpClient
        Dim port = FreePort()
        Dim other As TcpClient
        If type = "сервер" Then
            ' As server the program listens first and the test connects.
            Zapusk({type, "localhost", port})
            other = New TcpClient("localhost", port)
        Else
            ' As client the program connects during startup, so the test must already be
            ' listening.
            Dim listener As New TcpListener(IPAddress.Loopback, port)
            listener.Start()
            Zapusk({type, "localhost", port})
            other = listener.AcceptTcpClient()
            listener.Stop()
        End If
        ' A ReadLine on this socket then fails after ten seconds instead of hanging the test.
        other.ReceiveTimeout = 10000
        ' Waits until the program has reacted to the connection, seen as the roll button being
        ' enabled or showing "Ход игрока...".
        WaitFor(Function() Окно10КнопкаКубик0.Enabled = "Да" Or Окно10КнопкаКубик0.Text = "Ход игрока...")
        Return other
    End Function

    ' Runs show and returns the title of the message box it shows, closing the box.
    Private Shared Function CloseMessage(ByVal show As Action) As String
        Dim title As String = Nothing
        Using timer As New Windows.Forms.Timer With {.Interval = 50, .Enabled = True}
            AddHandler timer.Tick, Sub()
                                       ' The show call blocks in the modal box's loop, yet this
                                       ' timer still ticks on the same thread. It finds the first
                                       ' modal open form, records its title and closes it so show
                                       ' returns.
                                       Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal)
                                       If box IsNot Nothing Then title = box.Text : box.Close()
                                   End Sub
            show()
        End Using
        Return title
    End Function

    <Fact>
    Public Sub StartListensAsServerOnPort7777WithTheRollDisabled()
        Zapusk({})
        Assert.Equal("сервер", Окно10КлиентСервер10.Clientservertype)
        Assert.Equal("Нет", Окно10КнопкаКубик0.Enabled)
        ' Connecting succeeds only if the default server is listening on 7777.
        Using other As New TcpClient("localhost", 7777)
        End Using
    End Sub

    <Fact>
    Public Sub ClientJoiningStopsListeningAndLetsTheServerRoll()
        Using other = Play("сервер")
            Assert.Equal("Бросить кубик", Окно10КнопкаКубик0.Text)
            Dim port = CType(other.Client.RemoteEndPoint, IPEndPoint).Port
            ' The program's listening port is expected to refuse further connections once a client
            ' has joined.
            Assert.ThrowsAny(Of SocketException)(Function() New TcpClient("localhost", port))
        End Using
    End Sub

    <Fact>
    Public Sub ReachingTheServerStartsTheGameWithTheRollDisabled()
        Using other = Play("клиент")
            Assert.Equal("Нет", Окно10КнопкаКубик0.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub RollAddsToTheTotalAndSendsIt()
        Using other = Play("сервер")
            Надпись("ВашиОчки").Text = "10"
            Окно10КнопкаКубик0_Click(Окно10КнопкаКубик0, EventArgs.Empty)
            Dim roll = CInt(Надпись("Кубик").Text)
            Assert.InRange(roll, 1, 6)
            ' For example, a roll of 4 turns 10 into "14" and sends "ЧужиеОчки: 14" to the other
            ' player.
            Assert.Equal(CStr(10 + roll), Надпись("ВашиОчки").Text)
            Assert.Equal("ЧужиеОчки: " & (10 + roll), New StreamReader(other.GetStream()).ReadLine())
            Assert.Equal("Ход соперника...", Окно10КнопкаКубик0.Text)
            Assert.Equal("Нет", Окно10КнопкаКубик0.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub OtherScoreIsShownAndHandsOverTheRollAndOtherMessagesChangeNothing()
        Using other = Play("клиент")
            Dim writer As New StreamWriter(other.GetStream()) With {.AutoFlush = True}
            writer.WriteLine("ЧужиеОчки: 5")
            writer.WriteLine("Привет 7")
            ' Lines are handled in order, so waiting for the second one guarantees the first was
            ' processed.
            WaitFor(Function() Окно10КлиентСервер10.Receivedtext = "Привет 7")
            Assert.Equal("5", Надпись("ЧужиеОчки").Text)
            Assert.Equal("Бросить кубик", Окно10КнопкаКубик0.Text)
            Assert.Equal("Да", Окно10КнопкаКубик0.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub WinCheckShowsTheResultAndStartsANewGame()
        Zapusk({"сервер", "localhost", FreePort()})
        Надпись("ВашиОчки").Text = "33"
        ' The title CloseMessage returns is what tells a win from a loss.
        Assert.Equal("Победа!", CloseMessage(Sub() Окно10ПроверкаПобеды0_Changedvalue(Nothing, Nothing)))
        Assert.Equal("0", Надпись("ВашиОчки").Text)
        Надпись("ЧужиеОчки").Text = "33"
        Assert.Equal("Поражение...!", CloseMessage(Sub() Окно10ПроверкаПобеды0_Changedvalue(Nothing, Nothing)))
        Assert.Equal("0", Надпись("ЧужиеОчки").Text)
    End Sub

    <Fact>
    Public Sub NewGameResetsBothTotals()
        Zapusk({"сервер", "localhost", FreePort()})
        Надпись("ВашиОчки").Text = "7"
        Надпись("ЧужиеОчки").Text = "9"
        Окно10Новая_игра0_Changedvalue(Nothing, Nothing)
        Assert.Equal("0", Надпись("ВашиОчки").Text)
        Assert.Equal("0", Надпись("ЧужиеОчки").Text)
        Assert.Equal("Да", Окно10КнопкаКубик0.Enabled)
    End Sub

    <Fact>
    Public Sub Text2TakesOnlyDigitsAndText1AnyKey()
        Zapusk({"сервер", "localhost", FreePort()})
        Dim letter As New KeyPressEventArgs("a"c), digit As New KeyPressEventArgs("5"c), plain As New KeyPressEventArgs("a"c)
        Окно10Текст20_KeyPressNado(Окно10Текст20, letter)
        Окно10Текст20_KeyPressNado(Окно10Текст20, digit)
        Окно10Текст10_KeyPressNado(Окно10Текст10, plain)
        ' Handled True means the key was rejected; only Текст2 has OnlyNumbers set to "Да".
        Assert.True(letter.Handled)
        Assert.False(digit.Handled)
        Assert.False(plain.Handled)
    End Sub

    <Fact>
    Public Sub ClosingHidesOtherFormsAndEndsTheProgramOnOkno1()
        Окно10Окно10 = Nothing
        ' Main runs on its own thread because Application.Run blocks. Окно10Окно10 is cleared
        ' first so the wait below sees the form this run creates.
        Dim program As New Thread(Sub() Main({"сервер", "localhost", FreePort()}))
        program.Start()
        Assert.True(SpinWait.SpinUntil(Function() Окно10Окно10 IsNot Nothing AndAlso Окно10Окно10.IsHandleCreated, 10000))
        Dim other = _Полезные_объекты0_Полезные_объекты0
        Окно10Окно10.Invoke(New Action(Sub()
                                           ' Work on the forms is marshalled to the thread that
                                           ' owns them.
                                           other.Show()
                                           other.Close()
                                       End Sub))
        ' Closing a form other than Окно1 is expected only to hide it, leaving it undisposed and
        ' the program running.
        Assert.False(other.Visible Or other.IsDisposed)
        Assert.True(program.IsAlive)
        Окно10Окно10.Invoke(New Action(AddressOf Окно10Окно10.Close))
        ' Closing Окно1 should end Application.Run, letting the thread finish within ten seconds.
        Assert.True(program.Join(10000))
    End Sub
End Class
