Imports System.IO
Imports Xunit

''' <summary>XMLFunctions on a version list.</summary>
Public Class XMLFunctionsTests

    Private Shared Function WriteFile(ByVal text As String) As String
        ' A random name keeps tests from sharing files.
        Dim name As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".xml")
        File.WriteAllText(name, text)
        Return name
    End Function

    <Fact>
    Public Sub ReadsUpdatesAndFiles()
        Dim xml As New XMLFunctions
        ' OpenXMLDoc reports success as True.
        Assert.True(xml.OpenXMLDoc(WriteFile(
            "<updates total=""1.2"" official=""yes"">" &
            "<file name=""auto""><server>App.exe</server><local>App.exe</local><type>1</type><path>/</path><update>1.2</update><version>1.2.0</version></file>" &
            "<file name=""unpack""><server>readme.txt</server><local>doc/readme.txt</local><type>2</type><path>/doc</path><update>1.1</update><version>1.1.0</version></file>" &
            "</updates>")))

        Dim updates As XMLFunctions.UpdatesValues = xml.GetUpdates()
        ' The total attribute is read as a Single; official stays a string.
        Assert.Equal(1.2F, updates.Total)
        Assert.Equal("yes", updates.Official)

        Dim files As List(Of XMLFunctions.FileDetails) = xml.GetFiles()
        ' Files come back in document order, each named by its name attribute.
        Assert.Equal({"auto", "unpack"}, files.Select(Function(f) f.File))
        ' Type and Update are numbers; Version stays the string "1.2.0".
        Assert.Equal({"App.exe", "1", "/", "1.2", "1.2.0"}, {files(0).Server, files(0).Type.ToString(), files(0).Path, files(0).Update.ToString(), files(0).Version})

        Dim unpack As XMLFunctions.FileDetails = xml.GetFile("unpack")
        Assert.Equal({"readme.txt", "doc/readme.txt", "2", "/doc", "1.1", "1.1.0"},
                     {unpack.Server, unpack.Local, unpack.Type.ToString(), unpack.Path, unpack.Update.ToString(), unpack.Version})
        ' Lookup by name is case-sensitive: "Unpack" finds nothing and gives Nothing.
        Assert.Null(xml.GetFile("Unpack"))

        Assert.True(xml.ExistsNode("version"))
        ' ExistsNode is true for an element name present in the document ("version") and false for
        ' one that is absent.
        Assert.False(xml.ExistsNode("backup"))
    End Sub

    <Fact>
    Public Sub ReadsDotDecimalUpdatesUnderACommaCulture()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE uses a comma as the decimal separator, so "1.2" in the list parses correctly only
        ' if Update is read without the current culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim xml As New XMLFunctions
            xml.OpenXMLDoc(WriteFile(Install.SampleVersionList))
            Assert.Equal(1.2F, xml.GetFiles()(0).Update)
            Assert.Equal(1.1F, xml.GetFile("unpack").Update)
        Finally
            ' The culture is restored even on failure, since the thread may go on to run other
            ' tests.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub MalformedFileIsNotOpened()
        ' The unclosed file element makes the XML malformed, and OpenXMLDoc returns False instead
        ' of throwing.
        Assert.False(New XMLFunctions().OpenXMLDoc(WriteFile("<updates total=""1.2""><file></updates>")))
    End Sub

End Class
