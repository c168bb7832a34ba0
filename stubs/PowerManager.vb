' Stand-in for the Windows power manager, whose broadcast Mono's SystemEvents never raises: it
' starts PowerEvent.exe through its own entry point and, for each line "Suspend" or "Resume" read on
' standard input, hands that power-mode change to the handler that Main registered, on Main's UI
' thread, as Windows would.
Module PowerManager

    Sub Main()
        Dim Folder = AppDomain.CurrentDomain.BaseDirectory
        Dim Domain = AppDomain.CreateDomain("PowerEvent", Nothing, Folder, Nothing, False)
        Dim Program As New Thread(Sub() Domain.ExecuteAssembly(Folder & "PowerEvent.exe"))
        Program.SetApartmentState(ApartmentState.STA)
        Program.Start()
        Dim Line = Console.ReadLine()
        While Line IsNot Nothing
            Domain.SetData("Mode", [Enum].Parse(GetType(PowerModes), Line))
            Domain.DoCallBack(AddressOf PowerModeChanged)
            Line = Console.ReadLine()
        End While
    End Sub

    Sub PowerModeChanged()
        Dim Form = Application.OpenForms("Main")
        Dim Handler = Form.GetType().GetMethod("SystemEvents_PowerModeChanged", BindingFlags.NonPublic Or BindingFlags.Instance)
        Form.BeginInvoke(Handler.CreateDelegate(GetType(PowerModeChangedEventHandler), Form), Nothing, New PowerModeChangedEventArgs(AppDomain.CurrentDomain.GetData("Mode")))
    End Sub

End Module
