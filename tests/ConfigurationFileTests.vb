Imports System.IO
Imports SocketIPC
Imports Xunit

Public Class ConfigurationFileTests
    Private Shared Function TempPath() As String
        ' A GUID name gives every test run its own file, so runs cannot read each other's entries.
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
    End Function

    <Fact>
    Public Sub SaveCreatesUpdatesAndAppendsEntries()
        Dim file = TempPath()
        Try
            Dim config As New ConfigurationFile(file)
            config.SaveListeningPort(5000, ConfigurationFile.ApplicationType.SDM)
            ' The regex strips line breaks and their surrounding indentation, so the check ignores
            ' formatting. It also shows that the first save creates the file and its root element.
            Assert.Equal("<applications><sdm listeningPort=""5000"" /></applications>",
                         System.Text.RegularExpressions.Regex.Replace(IO.File.ReadAllText(file), "\s*\r?\n\s*", ""))

            config.SaveListeningPort(6000, ConfigurationFile.ApplicationType.Netsim)
            config.SaveListeningPort(5001, ConfigurationFile.ApplicationType.SDM)

            ' A fresh instance reads from disk. The later SDM save (5001) wins, and the Netsim
            ' entry is kept alongside it.
            Dim reader As New ConfigurationFile(file)
            Assert.Equal(5001, reader.GetListeningPort(ConfigurationFile.ApplicationType.SDM))
            Assert.Equal(6000, reader.GetListeningPort(ConfigurationFile.ApplicationType.Netsim))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub GetReturnsZeroForMissingFileAndMalformedXml()
        Dim file = TempPath()
        Dim errors As New List(Of String)
        Dim config As New ConfigurationFile(file)
        AddHandler config.ConfigurationFileError, Sub(message) errors.Add(message)

        ' A file that does not exist yet yields 0 without raising ConfigurationFileError.
        Assert.Equal(0, config.GetListeningPort(ConfigurationFile.ApplicationType.Navigator))
        Assert.Empty(errors)

        Try
            ' The unclosed elements make the XML malformed. Reading then returns 0 and raises
            ' exactly one error.
            IO.File.WriteAllText(file, "<applications><navigator listeningPort=""5000"">")
            Assert.Equal(0, config.GetListeningPort(ConfigurationFile.ApplicationType.Navigator))
            Assert.Single(errors)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class
