' Holds the settings for one networked RFID reader, pushes them to the device through an
' nsVeldeRel.clsReader connection, and appends raw reader events to an XML log. The public fields
' must be filled in before TCP_Init, which reads the address, port, attenuation, antenna, timer
' and notify fields. TCP_Init connects, configures the reader to send XML notifications to the
' notify server and starts listening. Shutdown stops and disposes that same reader and then shuts
' down FilterSequence, so it belongs after TCP_Init. WriteXML writes its log file under
' RawLogFilePath.
Imports Sequence
Imports DBComm

Imports System.Xml
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports Microsoft.VisualBasic


Namespace SELRALIO
    Public Class Readers
        Public ReaderID As String
        Public ReaderName As String
        Public ReaderModel As String
        Public ReaderType As String
        Public serial_PORT As String
        Public serial_BAUD As String
        Public FilterSequence As New Sequence
        'seting for raw log file
        Public RawLogFilePath As String
        Public IPLogAddress As String
        Public LogPort As Integer
        'setting for TCP Reader
        Public IPAddress As String
        ''' <summary>
        ''' Kept as text; TCP_Init converts it with CType, so a value that is not a whole number
        ''' makes TCP_Init fail before any connection is tried.
        ''' </summary>
        Public IPPort As String

        'setting for Notify Server
        Public NotifyAddress As String
        ''' <summary>
        ''' TCP_Init joins this to NotifyAddress with a colon, so port "4000" gives "host:4000".
        ''' </summary>
        Public NotifyPort As String

        'setting for RFID Antenna
        Public AntennaSequence As String
        ''' <summary>
        ''' Passed unchanged into the "set RFAttenuation = " command text.
        ''' </summary>
        Public Attenuation As String
        Public AutoStopTimer As String

        ''' <summary>
        ''' Created with the instance, and the same object is used until Shutdown disposes it and
        ''' sets it to Nothing.
        ''' </summary>
        Private mReader As New nsVeldeRel.clsReader()
        Private ReaderTagList As String
        Private intRowID As Integer = 1
        Private strtempmsg As String

        ''' <summary>
        ''' Appends one Data entry to SELRALIO_RawLog.xml, creating the file with its RawDataLog
        ''' root on first use.
        ''' </summary>
        Private Sub WriteXML(ByVal strReaderID As String, ByVal strEventData As String, ByVal strTimestamp As String)


            Try
                Dim newWriter As XmlTextWriter

                ' The first entry creates the file with its root element. Later entries load the
                ' whole file and save it again, so each append costs time in proportion to the
                ' log's size.
                If File.Exists(RawLogFilePath & "\SELRALIO_RawLog.xml") = False Then
                    'Occurs if the XML file does not exist any where on the path specified

                    newWriter = New XmlTextWriter(RawLogFilePath & "\SELRALIO_RawLog.xml", Nothing)
                    With newWriter
                        .Indentation = 4
                        .IndentChar = " "c
                        .Formatting = Formatting.Indented

                        .WriteStartDocument()
                        .WriteStartElement("RawDataLog")
                        .WriteStartElement("Data")

                        .WriteElementString("ReaderID", strReaderID)
                        .WriteElementString("EventData", strEventData)
                        .WriteElementString("Timestamp", strTimestamp)
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndDocument()
                    End With

                    newWriter.Flush()
                    newWriter.Close()
                Else
                    Dim xDoc As XmlDocument = New XmlDocument
                    Dim xList As XmlNodeList
                    Dim xNode As XmlNode
                    Dim newDataFragment As XmlDocumentFragment

                    xDoc.Load(RawLogFilePath & "\SELRALIO_RawLog.xml")
                    xList = xDoc.GetElementsByTagName("RawDataLog")
                    ' If the file has no RawDataLog element, xNode is Nothing and AppendChild
                    ' throws. The Catch below then writes the message to the console, and nothing
                    ' is appended.
                    xNode = xList.Item(0)

                    'create the data fragment
                    newDataFragment = xDoc.CreateDocumentFragment()
                    'assign data to the fragment

                    newDataFragment.InnerXml = "<Data><ReaderID>" + System.Security.SecurityElement.Escape(strReaderID) + "</ReaderID><EventData>" _
                    + System.Security.SecurityElement.Escape(strEventData) + "</EventData><Timestamp>" + System.Security.SecurityElement.Escape(strTimestamp) + "</Timestamp></Data>"

                    ' The values are escaped before InnerXml parses the joined strings, so they are
                    ' stored as text whatever characters they hold.
                    xNode.AppendChild(newDataFragment)
                    newDataFragment = Nothing

                    xDoc.Save(RawLogFilePath & "\SELRALIO_RawLog.xml")

                    xNode = Nothing
                    xList = Nothing
                End If
            Catch ex As Exception
                System.Console.WriteLine("write xml : " & ex.Message)


            End Try
        End Sub


        Public Function TCP_Init() As Boolean
            Try
                ' Connect and Login are called in order, after the address and port have been set.
                mReader.InitOnNetwork(Me.IPAddress, CType(Me.IPPort, Integer))
                mReader.Connect()
                mReader.Login("alien", "password")
                ' Automode is switched off while attenuation, antenna and notify settings are
                ' applied, and switched back on only at the end.
                mReader.Send("set Automode = Off", False)
                mReader.Send("set RFAttenuation = " & Me.Attenuation, False)
                mReader.AutoStopTimer = Me.AutoStopTimer
                mReader.AntennaSequence = Me.AntennaSequence
                mReader.TagListAntennaCombine = "On"
                mReader.NotifyAddress = Me.NotifyAddress & ":" & Me.NotifyPort
                mReader.NotifyFormat = "XML"
                mReader.NotifyHeader = "On"
                mReader.NotifyTrigger = "ADD"
                mReader.NotifyTime = "0"
                mReader.NotifyMode = "On"
                mReader.AutoMode = "On"
                ' Settings are saved on the device before listening starts.
                mReader.SaveSettings()
                mReader.StartListen()

                Console.WriteLine(Me.IPAddress & " connected : " & CStr(mReader.IsConnected))
            Catch ex As Exception
                Console.WriteLine("TCP_Init : " & Me.IPAddress & " : " & ex.Message)

            Finally

            End Try

            ' Returns the reader's own connection flag, which is read even after an exception. It
            ' shows whether the link is up, not whether every setup step ran.
            Return mReader.IsConnected
        End Function

        Public Sub Shutdown()
            Console.WriteLine("Sequence shutdown")
            mReader.StopListen()
            mReader.Disconnect()

            mReader.Dispose()
            ' After this line, any later call on this instance that uses mReader, including a
            ' second Shutdown, throws.
            mReader = Nothing

            FilterSequence.Shutdown()
        End Sub


    End Class

End Namespace
