Partial Module CodeAlg
    Public WithEvents Окно10Текст10 As runT
    Public WithEvents Окно10Текст20 As runT
    Public Props As runPO
    Public proj As RunProj

    ''' <summary>Builds the forms and objects, then starts КлиентСервер1 from args: [сервер|клиент] [адрес] [порт].</summary>
    Public Sub Zapusk(ByVal args As String())
        ' Raised only while objects are constructed; it is cleared before the connection starts.
        RunProj.isINITIALIZATED = True
        proj = New RunProj
        Props = New runPO
        _Полезные_объекты0_Полезные_объекты0 = New runF With {.Text = "_Полезные объекты"}
        Окно10Окно10 = New runF With {.Text = "Окно1", .MainForm = "Да", .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
        Окно10Текст10 = New runT With {.Name = "Текст1"}
        Окно10Текст20 = New runT With {.Name = "Текст2", .OnlyNumbers = "Да"}
        Окно10КнопкаКубик0 = New runB With {.Name = "КнопкаКубик", .Text = "Бросить кубик", .Enabled = "Нет", .Width = 150}
        Окно10КлиентСервер10 = New runCS
        Окно10Новая_игра0 = New runM
        Окно10ПроверкаПобеды0 = New runM
        ' Two columns pair each caption with its value label row by row; the text boxes and the
        ' button fill the cells after them.
        Dim Таблица As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True}
        Таблица.Controls.AddRange(New Control() {
            New Label With {.Text = "Кубик:"}, New runL With {.Name = "НадписьКубик"},
            New Label With {.Text = "Ваши очки:"}, New runL With {.Name = "НадписьВашиОчки", .Text = "0"},
            New Label With {.Text = "Чужие очки:"}, New runL With {.Name = "НадписьЧужиеОчки", .Text = "0"},
            Окно10Текст10, Окно10Текст20, Окно10КнопкаКубик0})
        For Each c As Control In Таблица.Controls
            ' The indexer overwrites, so a second Zapusk re-registers without a duplicate-key
            ' error. The unnamed caption Labels all land on the key "Окно1.".
            RunProj.Objs("Окно1." & c.Name) = c
        Next
        Окно10Окно10.Controls.Add(Таблица)
        RunProj.Objs("Окно1.КлиентСервер1") = Окно10КлиентСервер10
        ' Both keys resolve to the same runPO instance.
        RunProj.Objs("_Полезные объекты._Текст") = Props
        RunProj.Objs("_Полезные объекты._Показать сообщение") = Props
        ' The arguments that follow default to сервер, localhost and port 7777, and a non-numeric
        ' port makes CInt throw.
        RunProj.isINITIALIZATED = False
        Окно10КлиентСервер10.Clientservertype = If(args.Length > 0, args(0), "сервер")
        Окно10КлиентСервер10.Start(If(args.Length > 1, args(1), "localhost"), If(args.Length > 2, CInt(args(2)), 7777))
    End Sub

    Public Sub Main(ByVal args As String())
        ' Zapusk runs on this thread first, so the runCS sync control gets its handle on the
        ' thread whose message loop Application.Run then drives, and network events arrive there.
        Zapusk(args)
        Application.Run(Окно10Окно10)
    End Sub
End Module
