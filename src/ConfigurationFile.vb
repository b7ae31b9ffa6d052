' Reads and stores a listening port for each application in an XML file whose path must be set,
' through the constructor or the property, before either call. The root element holds one child
' element per application, named by returnAppNameFromEnum, and each child carries a listeningPort
' attribute. Both read and save use that same mapping, so they agree on element names.
' ConfigurationFileError reports failures and also plain progress steps.
Imports System.Runtime.InteropServices

<ComClass(ConfigurationFile.ClassId, ConfigurationFile.InterfaceId, ConfigurationFile.EventsId)> Public Class ConfigurationFile
    Public Const ClassId As String = "d724f288-b884-4932-83b1-f81d8d0481d8"
    Public Const InterfaceId As String = "b5d1721c-c4c4-4c97-9ad0-ebd531ebf270"
    Public Const EventsId As String = "e3505c07-ab18-49fd-bb82-acca0e7c93c3"

    Private _pathToConfigFile As String
    Property pathToConfigFile() As String
        Get
            Return _pathToConfigFile
        End Get
        Set(ByVal newPath As String)
            _pathToConfigFile = newPath
        End Set
    End Property

    Sub New()
    End Sub

    Sub New(ByVal pathToConfigFile As String)
        _pathToConfigFile = pathToConfigFile
    End Sub

    ''' <summary>
    ''' Returns 0 when the file is missing. For example, with the file holding an applications
    ''' element that contains a netsim element with listeningPort="5000", asking for Netsim returns
    ''' 5000. An XmlException raises the event and returns the value set on the first line.
    ''' </summary>
    Function GetListeningPort(ByVal apptype As ApplicationType) As Integer
        GetListeningPort = vbEmpty ' place a nonsense value in to plug a compiler warning
        Dim myXmlDoc As New System.Xml.XmlDocument
        If Not IO.File.Exists(_pathToConfigFile) Then
            Return 0
        End If
        Try
            myXmlDoc.Load(_pathToConfigFile)
            Dim rootNode As System.Xml.XmlNode
            rootNode = myXmlDoc.FirstChild

            Return CInt(rootNode.Item(returnAppNameFromEnum(apptype)).GetAttribute("listeningPort"))
        Catch myException As System.Xml.XmlException
            RaiseEvent ConfigurationFileError(myException.ToString)
        End Try
    End Function

    Sub SaveListeningPort(ByVal listeningPort As Integer, ByVal appType As ApplicationType)
        Dim myXmlDoc As New System.Xml.XmlDocument
        Try
            If Not IO.File.Exists(_pathToConfigFile) Then
                RaiseEvent ConfigurationFileError("config file does not exist")
                ' Omitting the XML declaration keeps the applications element as the document's
                ' first child, which the FirstChild lookups rely on.
                Dim writerSettings As New System.Xml.XmlWriterSettings
                writerSettings.Indent = True
                writerSettings.OmitXmlDeclaration = True
                Using xmlw As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(_pathToConfigFile, writerSettings)

                    RaiseEvent ConfigurationFileError("created xml writer for path " & _pathToConfigFile)

                    ' This writes an applications root holding one element for the given
                    ' application. For example, SDM with port 5000 gives an sdm element with
                    ' listeningPort="5000".
                    xmlw.WriteStartDocument()
                    xmlw.WriteStartElement("applications")
                    xmlw.WriteStartElement(returnAppNameFromEnum(appType))
                    xmlw.WriteStartAttribute("listeningPort")
                    xmlw.WriteValue(listeningPort)
                    xmlw.WriteEndAttribute()
                    xmlw.WriteEndElement()
                    xmlw.WriteEndDocument()
                    xmlw.Flush()

                    xmlw.Close()
                    RaiseEvent ConfigurationFileError("closed writer")
                End Using
                ' The new file already holds this entry, so the update path below is skipped.
                Exit Sub
            End If

            myXmlDoc.Load(_pathToConfigFile)
            Dim rootNode As System.Xml.XmlNode
            rootNode = myXmlDoc.FirstChild

            Dim myElement As System.Xml.XmlElement
            ' Item returns the first child element with this name, or Nothing if there is none.
            myElement = rootNode.Item(returnAppNameFromEnum(appType))
            If myElement IsNot Nothing Then
                myElement.SetAttribute("listeningPort", listeningPort)
                myXmlDoc.Save(_pathToConfigFile)
            Else
                myElement = myXmlDoc.CreateElement(returnAppNameFromEnum(appType))
                myElement.SetAttribute("listeningPort", listeningPort)
                rootNode.AppendChild(myElement)
                myXmlDoc.Save(_pathToConfigFile)
                RaiseEvent ConfigurationFileError("myElement is nothing")
            End If
        Catch ex As Exception
            RaiseEvent ConfigurationFileError(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' A value outside the three enum members maps to the empty string.
    ''' </summary>
    Private Function returnAppNameFromEnum(ByVal apptype As ApplicationType) As String
        returnAppNameFromEnum = ""
        Select Case apptype
            Case ApplicationType.Navigator
                returnAppNameFromEnum = "navigator"
            Case ApplicationType.Netsim
                returnAppNameFromEnum = "netsim"
            Case ApplicationType.SDM
                returnAppNameFromEnum = "sdm"
        End Select
    End Function
    ''' <summary>
    ''' Netsim starts at 1, so Navigator is 2 and SDM is 3.
    ''' </summary>
    Public Enum ApplicationType
        Netsim = 1
        Navigator
        SDM
    End Enum
    Public Event ConfigurationFileError(ByVal errorMessage As String)
End Class
