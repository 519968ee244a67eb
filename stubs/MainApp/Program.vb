' Stand-in for the main program that SelfUpdater starts again (the "auto" file of
' chk_oneself.xml). It does nothing but append the arguments it was started with, one start
' per line and separated by tabs, to MainApp.args.txt beside itself.
Module Program

    Sub Main(ByVal args As String())
        Dim folder As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        IO.File.AppendAllText(IO.Path.Combine(folder, "MainApp.args.txt"), String.Join(vbTab, args) & vbLf)
    End Sub

End Module
