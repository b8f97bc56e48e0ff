' Holds the connection, notification and logging settings for one networked reader, and drives
' that reader through a private clsReader instance. Callers fill the public fields first, because
' TCP_Init reads IPAddress, IPPort, Attenuation, AutoStopTimer, AntennaSequence and the notify
' fields to configure the device. Shutdown stops, disposes and clears mReader, so a later TCP_Init
' or Shutdown on the same instance meets a null reference. WriteXML appends one event record per
' call to an XML file under RawLogFilePath.
Imports System.Xml
Imports Fangtooth.DbComm
Imports nsVeldeRel
Namespace Fangtooth
Public Class Readers
    Public ReaderID As String
    Public ReaderName As String
    Public ReaderModel As String
    Public serial_PORT As String
    Public serial_BAUD As String
    Public FilterSequence As New Sequence
    Public RawLogFilePath As String
    Public IPLogAddress As String
    Public LogPort As Integer
    Public IPAddress As String
    ''' <summary>
    ''' Kept as text and converted with CInt in TCP_Init, so a non-numeric value makes
    ''' initialisation fail there.
    ''' </summary>
    Public IPPort As String
    Public NotifyAddress As String
    Public NotifyPort As String
    Public AntennaSequence As String
    Public Attenuation As String
    Public AutoStopTimer As String
    Private mReader As New clsReader
    Dim ReaderTagList As String
    Dim intRowID As Integer = 1
    Dim strtempmsg As String

    ''' <summary>
    ''' The first call creates the file with a RawDataLog root and one Data child. Each later call
    ''' loads the whole file, appends a Data element and saves it again, so the cost of a call grows
    ''' with the log's size.
    ''' </summary>
    Private Sub WriteXML(ByVal strReaderID As String, ByVal strEventData As String, ByVal strTimestamp As String)

        Try

            If System.IO.File.Exists(RawLogFilePath + "\Fangtooth_RawLog.xml") = False Then
                '' Create the new XML Document
                Dim file As XmlTextWriter
                ' A Nothing encoding makes the writer use UTF-8.
                file = New XmlTextWriter(RawLogFilePath + "\Fangtooth_RawLog.xml", Nothing)

                With file
                    '' Use indentation to improve readability
                    .Indentation = 4
                    .IndentChar = " "c
                    .Formatting = Formatting.Indented
                    '' Begin the document, add root element...
                    .WriteStartDocument()
                    .WriteStartElement("RawDataLog")
                    '' now add a child!
                    .WriteStartElement("Data")
                    ' WriteElementString escapes the values itself, so this branch needs no
                    ' explicit Escape calls.
                    .WriteElementString("ReaderID", strReaderID)
                    .WriteElementString("EventData", strEventData)
                    .WriteElementString("Timestamp", strTimestamp)
                    '' Close child element...
                    .WriteEndElement()
                    '' Close root element...
                    .WriteEndElement()
                    '' Close the document...
                    .WriteEndDocument()
                End With
                '' Flush the contents to the disk...
                file.Flush()
                file.Close()
            Else
                'Open
                Dim xmlDoc As New XmlDocument
                xmlDoc.Load(RawLogFilePath + "\Fangtooth_RawLog.xml")
                Dim elemList As XmlNodeList = xmlDoc.GetElementsByTagName("RawDataLog")
                ' If the file has no RawDataLog element, this is Nothing and AppendChild throws,
                ' so the record is dropped.
                Dim myElement As XmlNode = elemList.Item(0)
                Dim myXmlDocumentFragment As XmlDocumentFragment = xmlDoc.CreateDocumentFragment()
                ' The values are escaped, so they are stored as text whatever characters they hold.
                myXmlDocumentFragment.InnerXml = ("<Data>" _
                                                  + "<ReaderID>" + System.Security.SecurityElement.Escape(strReaderID) + "</ReaderID>" _
                                                  + "<EventData>" + System.Security.SecurityElement.Escape(strEventData) + "</EventData>" _
                                                  + "<Timestamp>" + System.Security.SecurityElement.Escape(strTimestamp) + "</Timestamp>" _
                                                  + "</Data>" _
                                                 )
                myElement.AppendChild(myXmlDocumentFragment)
                myXmlDocumentFragment = Nothing
                xmlDoc.Save(RawLogFilePath + "\Fangtooth_RawLog.xml")
                myElement = Nothing
                elemList = Nothing

            End If


        Catch ex As Exception
            ' Failures are only printed, and the caller gets no signal that the record was lost.
            Console.WriteLine("write xml : " & ex.Message)

        End Try

    End Sub

    Public Function TCP_Init() As Boolean

        Try
            mReader.InitOnNetwork(IPAddress, CInt(IPPort))
            mReader.Connect()
            mReader.Login("alien", "password")
            ' Automode stays off while the settings change and is switched back on at the end,
            ' just before the settings are saved.
            mReader.Send("set Automode = Off", False)
            mReader.Send("set RFAttenuation = " + Attenuation, False)
            mReader.AutoStopTimer = AutoStopTimer
            mReader.AntennaSequence = AntennaSequence
            mReader.TagListAntennaCombine = "On"
            ' For example, NotifyAddress "host" and NotifyPort "4000" give "host:4000".
            mReader.NotifyAddress = NotifyAddress + ":" + NotifyPort
            mReader.NotifyFormat = "XML"
            mReader.NotifyHeader = "On"
            mReader.NotifyTrigger = "ADD"
            mReader.NotifyTime = "0"
            mReader.NotifyMode = "On"
            mReader.AutoMode = "On"
            ' Saving comes after every setting is assigned, so the stored configuration includes
            ' all of them.
            mReader.SaveSettings()
            mReader.StartListen()
            Console.WriteLine(IPAddress + " connected : " & mReader.IsConnected)
            Return mReader.IsConnected
        Catch ex As Exception
            Console.WriteLine("TCP_Init : " & IPAddress & " : " & ex.Message)
        Finally

        End Try

        ' Reached only after an exception, and it can still be True if the failure came after
        ' Connect succeeded.
        Return mReader.IsConnected
    End Function

    Public Sub Shutdown()
        Console.WriteLine("Sequence shutdown")
        ' Listening stops before the disconnect, and the sequence filter is shut down after the
        ' reader is released.
        mReader.StopListen()
        mReader.Disconnect()
        mReader.Dispose()
        mReader = Nothing
        FilterSequence.Shutdown()
    End Sub

End Class
End Namespace
