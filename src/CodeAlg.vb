' Runs the form lifecycle and a two-player networked score game in which each side adds
' RandomNumber(6) to its score and sends the new total to its peer. Most game handlers return at
' once while RunProj.isINITIALIZATED is true, and they find controls through
' RunProj.GetObjFromUniqName. Each of those handlers wraps its work between creating a
' PropertysSobyt and calling Zavershit. A click rolls, updates and sends the score, then disables
' the button. The peer's TextReceived handler stores the total and enables its own button. Both
' paths then run the win check, and the win check calls the new-game reset once a score reaches
' 33.
Partial Module CodeAlg
    Public WithEvents Окно10Окно10 As runF
    Public Sub Окно10Окно10_DisposedEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Окно10Окно10.Disposed
        ' Disposing this window ends the whole application only when DaOrNet treats its MainForm
        ' property as set.
        If DaOrNet(Окно10Окно10.Props.MainForm) Then
            ' Setting isCLOSING first makes every form's FormClosing handler let it close instead of cancelling.
            proj.isCLOSING = True
            Application.Exit()
        End If
    End Sub
    Public Sub Окно10Окно10_FormClosingNado(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Окно10Окно10.FormClosing
        ' CancelClose wins over everything else, so the form refuses to close even while the
        ' application is shutting down.
        If DaOrNet(Окно10Окно10.Props.CancelClose) Then
            e.Cancel = True
        Else
            ' A main form, or any form once shutdown has begun, hides and exits the application.
            ' Any other form cancels the close and only hides, so its object survives and can be
            ' shown again.
            If UCase(Окно10Окно10.Props.MainForm) = UCase(trans("Да", False, False, False, False)) Or proj.isCLOSING Then
                Окно10Окно10.Hide()
                Application.Exit()
            Else
                e.Cancel = True
                Окно10Окно10.Hide()
            End If
        End If
    End Sub
    Public Sub Окно10Текст10_KeyPressNado(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Окно10Текст10.KeyPress
        ' TextBoxAllow decides the result, and a True result marks the key as handled so the
        ' character is not entered.
        e.Handled = TextBoxAllow(sender, e)
    End Sub
    Public Sub Окно10Текст20_KeyPressNado(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Окно10Текст20.KeyPress
        e.Handled = TextBoxAllow(sender, e)
    End Sub
    Public WithEvents _Полезные_объекты0_Полезные_объекты0 As runF
    Public Sub _Полезные_объекты0_Полезные_объекты0_DisposedEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Полезные_объекты0_Полезные_объекты0.Disposed
        ' Uses the same shutdown rule as the Окно10Окно10 handler, so disposing this object ends
        ' the application when its MainForm property is set.
        If DaOrNet(_Полезные_объекты0_Полезные_объекты0.Props.MainForm) Then
            proj.isCLOSING = True
            Application.Exit()
        End If
    End Sub

    Public Sub _Полезные_объекты0_Полезные_объекты0_FormClosingNado(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles _Полезные_объекты0_Полезные_объекты0.FormClosing
        If DaOrNet(_Полезные_объекты0_Полезные_объекты0.Props.CancelClose) Then
            e.Cancel = True
        Else
            If UCase(_Полезные_объекты0_Полезные_объекты0.Props.MainForm) = UCase(trans("Да", False, False, False, False)) Or proj.isCLOSING Then
                _Полезные_объекты0_Полезные_объекты0.Hide()
                Application.Exit()
            Else
                e.Cancel = True
                _Полезные_объекты0_Полезные_объекты0.Hide()
            End If
        End If
    End Sub


    Public WithEvents Окно10КлиентСервер10 As runCS
    Public Sub Окно10КлиентСервер10_Connectionclient(ByVal sender As Object, ByVal e As WinsockConnectionRequestEventArgs) Handles Окно10КлиентСервер10.ConnectionClient
        ' Each event is ignored while the project is still initializing, so setting the starting
        ' properties cannot trigger game logic.
        If RunProj.isINITIALIZATED Then Exit Sub
        Dim oSbyt As New PropertysSobyt(Окно10КлиентСервер10.MyObj, e, Nothing, "Присоединился клиент")
        ' The listener is closed once a client has connected, and then the game is reset.
        RunProj.GetObjFromUniqName("Окно1.КлиентСервер1").Props.Closelistener()
        Окно10Новая_игра0_Changedvalue(Окно10Новая_игра0, Nothing)
        oSbyt.Zavershit()
    End Sub
    Public Sub Окно10КлиентСервер10_Connectedtoserver(ByVal sender As Object, ByVal e As WinsockConnectedEventArgs) Handles Окно10КлиентСервер10.ConnectedToServer
        If RunProj.isINITIALIZATED Then Exit Sub
        Dim oSbyt As New PropertysSobyt(Окно10КлиентСервер10.MyObj, e, Nothing, "Присоединились к серверу")
        Окно10Новая_игра0_Changedvalue(Окно10Новая_игра0, Nothing)
        oSbyt.Zavershit()
    End Sub
    Public Sub Окно10КлиентСервер10_Textreceived(ByVal sender As Object, ByVal e As System.EventArgs) Handles Окно10КлиентСервер10.TextReceived
        If RunProj.isINITIALIZATED Then Exit Sub
        Dim oSbyt As New PropertysSobyt(Окно10КлиентСервер10.MyObj, e, Nothing, "Пришел текст")
        ' The message is split on spaces, and the first token is compared case-insensitively with
        ' the prefix. A message built by the click handler, such as "ЧужиеОчки: 12", gives the
        ' tokens "ЧужиеОчки:" and "12".
        If UCase(RunProj.GetObjFromUniqName("_Полезные объекты._Текст").Props.Split(RunProj.GetObjFromUniqName("Окно1.КлиентСервер1").Props.Receivedtext, " ", 1)) = UCase("ЧужиеОчки:") Then
            RunProj.GetObjFromUniqName("Окно1.НадписьЧужиеОчки").Props.Text = RunProj.GetObjFromUniqName("_Полезные объекты._Текст").Props.Split(RunProj.GetObjFromUniqName("Окно1.КлиентСервер1").Props.Receivedtext, " ", 2)
            ' Receiving the opponent's total means it is now this side's turn, so the button is
            ' re-enabled. The win check then runs because the opponent's total may have reached
            ' 33.
            RunProj.GetObjFromUniqName("Окно1.КнопкаКубик").Props.Text = "Бросить кубик"
            RunProj.GetObjFromUniqName("Окно1.КнопкаКубик").Props.Enabled = "Да"
            Окно10ПроверкаПобеды0_Changedvalue(Окно10ПроверкаПобеды0, Nothing)
        End If
        oSbyt.Zavershit()
    End Sub

    Public WithEvents Окно10КнопкаКубик0 As runB
    Public Sub Окно10КнопкаКубик0_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Окно10КнопкаКубик0.Click
        If RunProj.isINITIALIZATED Then Exit Sub
        Dim oSbyt As New PropertysSobyt(Окно10КнопкаКубик0.MyObj, e, Nothing, "Клик")
        RunProj.GetObjFromUniqName("Окно1.НадписьКубик").Props.Text = Props.RandomNumber(6)
        RunProj.GetObjFromUniqName("Окно1.НадписьВашиОчки").Props.Text = ToDouble(RunProj.GetObjFromUniqName("Окно1.НадписьВашиОчки").Props.Text) + ToDouble(RunProj.GetObjFromUniqName("Окно1.НадписьКубик").Props.Text)
        ' The server sends to its clients and a client sends to the server, and both use the
        ' prefix that the receiving handler parses.
        If UCase(RunProj.GetObjFromUniqName("Окно1.КлиентСервер1").Props.Clientservertype) = UCase("сервер") Then
            RunProj.GetObjFromUniqName("Окно1.КлиентСервер1").Props.Sendtoclients("ЧужиеОчки: " & RunProj.GetObjFromUniqName("Окно1.НадписьВашиОчки").Props.Text)
        Else
            RunProj.GetObjFromUniqName("Окно1.КлиентСервер1").Props.Sendtoserver("ЧужиеОчки: " & RunProj.GetObjFromUniqName("Окно1.НадписьВашиОчки").Props.Text)
        End If
        ' The button stays disabled until the opponent's score message arrives and the receive
        ' handler enables it again.
        RunProj.GetObjFromUniqName("Окно1.КнопкаКубик").Props.Text = "Ход соперника..."
        RunProj.GetObjFromUniqName("Окно1.КнопкаКубик").Props.Enabled = "Нет"
        Окно10ПроверкаПобеды0_Changedvalue(Окно10ПроверкаПобеды0, Nothing)
        oSbyt.Zavershit()
    End Sub
    Public WithEvents Окно10ПроверкаПобеды0 As runM
    Public Sub Окно10ПроверкаПобеды0_Changedvalue(ByVal sender As Object, ByVal e As System.EventArgs) Handles Окно10ПроверкаПобеды0.ChangedValue
        If RunProj.isINITIALIZATED Then Exit Sub
        Dim oSbyt As New PropertysSobyt(Окно10ПроверкаПобеды0.MyObj, e, Nothing, "Изменилось значение")
        ' Your own score is tested first, so if both scores are at least 33 (for example 35 and
        ' 34) the win message is shown. Either outcome resets the game.
        If ToDouble(RunProj.GetObjFromUniqName("Окно1.НадписьВашиОчки").Props.Text) >= 33 Then
            RunProj.GetObjFromUniqName("_Полезные объекты._Показать сообщение").Props.Showmessage("Поздравляем! Вы победили!", "ок", "обычный", "Победа!")
            Окно10Новая_игра0_Changedvalue(Окно10Новая_игра0, Nothing)
        Else
            If ToDouble(RunProj.GetObjFromUniqName("Окно1.НадписьЧужиеОчки").Props.Text) >= 33 Then
                RunProj.GetObjFromUniqName("_Полезные объекты._Показать сообщение").Props.Showmessage("Увы! Вы проиграли!", "ок", "обычный", "Поражение...!")
                Окно10Новая_игра0_Changedvalue(Окно10Новая_игра0, Nothing)
            End If
        End If
        oSbyt.Zavershit()
    End Sub

    Public WithEvents Окно10Новая_игра0 As runM
    Public Sub Окно10Новая_игра0_Changedvalue(ByVal sender As Object, ByVal e As System.EventArgs) Handles Окно10Новая_игра0.ChangedValue
        ' Resets both scores to "0" and disables the button on both sides.
        If RunProj.isINITIALIZATED Then Exit Sub
        Dim oSbyt As New PropertysSobyt(Окно10Новая_игра0.MyObj, e, Nothing, "Изменилось значение")
        RunProj.GetObjFromUniqName("Окно1.КнопкаКубик").Props.Text = "Ход игрока..."
        RunProj.GetObjFromUniqName("Окно1.КнопкаКубик").Props.Enabled = "Нет"
        RunProj.GetObjFromUniqName("Окно1.НадписьВашиОчки").Props.Text = "0"
        RunProj.GetObjFromUniqName("Окно1.НадписьЧужиеОчки").Props.Text = "0"
        ' Only the side whose Clientservertype matches "сервер", compared case-insensitively,
        ' re-enables the button, so the server always rolls first.
        If UCase(RunProj.GetObjFromUniqName("Окно1.КлиентСервер1").Props.Clientservertype) = UCase("сервер") Then
            RunProj.GetObjFromUniqName("Окно1.КнопкаКубик").Props.Text = "Бросить кубик"
            RunProj.GetObjFromUniqName("Окно1.КнопкаКубик").Props.Enabled = "Да"
        End If
        oSbyt.Zavershit()
    End Sub

End Module
