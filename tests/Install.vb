Imports System.IO

''' <summary>
''' An install folder laid out as the main program leaves it: SelfUpdater.exe, the stand-in main
''' program and a version list; SelfUpdater is started in it the way the main program starts it.
''' </summary>
Friend Class Install

    Private Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory

    Public ReadOnly Folder As String

    ''' <param name="versionList">Text of chk_oneself.xml; the sample of stubs/ by default.</param>
    Public Sub New(Optional ByVal versionList As String = Nothing)
        Folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName(), "app")
        Directory.CreateDirectory(Folder)
        File.Copy(Path.Combine(Bin, "SelfUpdater.exe"), Path.Combine(Folder, "SelfUpdater.exe"))
        File.WriteAllText(Path.Combine(Folder, "chk_oneself.xml"), If(versionList, SampleVersionList))
    End Sub

    Public Shared ReadOnly Property SampleVersionList As String
        Get
            Return File.ReadAllText(Path.Combine(Bin, "chk_oneself.xml"))
        End Get
    End Property

    Public Function Item(ByVal name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    ''' <summary>Puts the stand-in main program at the given name inside the install folder.</summary>
    Public Sub AddMainApp(ByVal name As String)
        Directory.CreateDirectory(Path.GetDirectoryName(Item(name)))
        File.Copy(Path.Combine(Bin, "MainApp.exe"), Item(name))
    End Sub

    Public Function Start(ByVal arguments As String) As Process
        Dim psi As New ProcessStartInfo(Item("SelfUpdater.exe"), arguments)
        psi.WorkingDirectory = Folder
        psi.UseShellExecute = False
        Return Process.Start(psi)
    End Function

    ''' <summary>Waits up to 30 s for a file of the install folder to hold the text.</summary>
    Public Function WaitFor(ByVal pattern As String, ByVal text As String) As String
        For i As Integer = 1 To 300
            For Each f As String In Directory.GetFiles(Folder, pattern)
                Dim content As String = File.ReadAllText(f)
                If content.Contains(text) Then Return content
            Next
            Threading.Thread.Sleep(100)
        Next
        Throw New TimeoutException(pattern & " never held " & text)
    End Function

End Class
