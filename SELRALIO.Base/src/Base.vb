' Collects tag reads from networked readers, queues them in an in-memory table, and hands each
' reader the rows that belong to it. The constructor starts a listener whose notifications reach
' OnLineReceived. That handler parses each notification, and ParseTCPData adds one row per tag to
' the table, the raw database log and the raw XML file. Initialize must run first: it reads
' SELRALIO.xml, opens the ODBC connection, builds the reader array and starts PollEvents.
' PollEvents drains the table for each reader every 50 ms, and Shutdown stops everything. The
' table, used as a lock, is the state the listener threads and the poll thread share.
Imports System
Imports System.Xml
Imports System.IO
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Globalization
Imports SELRALIO.Readers
Imports System.Collections.Generic
Imports System.Threading
Imports System.Data.Odbc

Public Class Base

    'Alien
    Dim alienParseUtils As New nsVeldeRel.AlienUtils
    ''' <summary>
    ''' Reused for every notification, so it is only touched inside the SyncLock on alienParseUtils
    ''' in OnLineReceived.
    ''' </summary>
    Dim alienNotify As New nsVeldeRel.NotifyInfo

    ''' <summary>
    ''' Set to the number of Reader nodes while the array is sized, then to the number of enabled
    ''' readers, which is the bound PollEvents and Shutdown loop to.
    ''' </summary>
    Dim intReaderCount As Integer
    Dim mstrClassname As String
    Dim SELRALIOReaders() As Readers

    ''' <summary>
    ''' Scratch values for the reader node being read in Initialize; they hold the last reader's
    ''' values afterwards.
    ''' </summary>
    Dim ReaderID As Long
    Dim ReaderName As String
    Dim ReaderType As String
    Dim ReaderEnabled As String

    ''' <summary>
    ''' Folder for the raw XML log, taken from the Logger node whose first attribute is RawEvents.
    ''' </summary>
    Dim strFilepath As String

    ''' <summary>
    ''' TCP logging target from the Logger node marked TCP, copied into every enabled reader.
    ''' </summary>
    Dim strIPAddress As String
    Dim intPort As Integer

    Dim readerThread As Thread

    Dim m_xmld As New XmlDocument
    Dim m_nodelist As XmlNodeList
    Dim m_node As XmlNode

    ' My Server variables
    Dim calienServer As New nsVeldeRel.CAlienServer
    Private mcolClients As New Hashtable

    ''' <summary>
    ''' Overwritten by each NotifyPort element, so it ends up holding the last reader's value.
    ''' </summary>
    Dim mPort As Integer
    Dim tmpData As String

    ''' <summary>
    ''' dsEvents is both the event cache and the lock object for every read and write of dtEvents.
    ''' </summary>
    Dim dsEvents As New DataSet
    Dim dtEvents As New DataTable("dtEvents")
    ''' <summary>
    ''' Column order matters: ParseTCPData adds rows as a positional array, and EventDataLogger
    ''' reads items 0 to 3 in this order. The Timestamp column is typed DateTime, so the text
    ''' timestamp is parsed when a row is added.
    ''' </summary>
    Public Sub createTable()
        dtEvents.Columns.Add("ReaderID")
        dtEvents.Columns.Add("EventData")
        dtEvents.Columns.Add("Timestamp", System.Type.GetType("System.DateTime"))
        dtEvents.Columns.Add("Antenna")
        dsEvents.Tables.Add(dtEvents)
    End Sub
    ''' <summary>
    ''' Returns Nothing in every case. Any exception, such as a missing file, a non-numeric reader
    ''' id or a failing ODBC open, ends setup at that point, so the poll thread is never started.
    ''' </summary>
    Public Function Initialize() As String

        Dim blnResult As Boolean
        Dim index As Integer
        Dim intLogHandle As Integer
        Dim m_nodelistFilter As XmlNodeList
        Dim m_nodeFilter As XmlNode

        Try

            ' Guards against adding the columns twice when Initialize is called again on the same
            ' instance.
            If dtEvents.Columns.Count = 0 Then
                createTable()
            End If
            m_xmld.XmlResolver = Nothing
            m_xmld.Load("SELRALIO.xml")

            m_nodelistFilter = m_xmld.SelectNodes("/SELRALIOEMS/Logger")
            For Each m_nodeFilter In m_nodelistFilter
                ' Logger nodes are told apart by their first attribute alone. Values are read by
                ' child position: item 0 is the path, address or DSN, and for TCP item 1 is the
                ' port.
                If m_nodeFilter.Attributes.Item(0).Value = "RawEvents" Then
                    strFilepath = m_nodeFilter.ChildNodes.Item(0).InnerText
                ElseIf m_nodeFilter.Attributes.Item(0).Value = "TCP" Then
                    strIPAddress = m_nodeFilter.ChildNodes.Item(0).InnerText
                    intPort = m_nodeFilter.ChildNodes.Item(1).InnerText
                ElseIf m_nodeFilter.Attributes.Item(0).Value = "Data" Then
                    DSN = m_nodeFilter.ChildNodes.Item(0).InnerText
                End If
            Next
            myODBCconnection.ConnectionString = DSN
            myODBCconnection.Open()
            myODBCCommand.Connection = myODBCconnection


            m_nodelistFilter = m_xmld.SelectNodes("/SELRALIOEMS/Reader")
            intReaderCount = m_nodelistFilter.Count
            ' ReDim takes an upper bound, so a count of 3 gives slots 0 to 3. Disabled readers are
            ' skipped without moving index, so the unused slots at the end stay Nothing.
            ReDim SELRALIOReaders(intReaderCount)

            index = 0

            intLogHandle = FreeFile()
            FileOpen(intLogHandle, "status.log", OpenMode.Append)

            For Each m_nodeFilter In m_nodelistFilter
                ' Reader attributes are read by position, not by name: 0 is the id, 1 the name, 2
                ' the type and 3 the enabled flag. Only the exact text "True" enables a reader.
                ReaderID = CLng(m_nodeFilter.Attributes.Item(0).Value)
                ReaderName = m_nodeFilter.Attributes.Item(1).Value
                ReaderType = m_nodeFilter.Attributes.Item(2).Value
                ReaderEnabled = m_nodeFilter.Attributes.Item(3).Value
                If ReaderEnabled = "True" Then

                    SELRALIOReaders(index) = New Readers
                    SELRALIOReaders(index).ReaderID = CStr(ReaderID)
                    SELRALIOReaders(index).ReaderName = ReaderName
                    SELRALIOReaders(index).ReaderType = ReaderType
                    SELRALIOReaders(index).IPLogAddress = strIPAddress
                    SELRALIOReaders(index).LogPort = intPort

                    Dim intNodes As Integer
                    Dim strElementToRead As Object
                    Dim strElementValue As String
                    ' Declared without an initializer inside the loop, so VB keeps its value from
                    ' one reader to the next. A reader with no Output element gets the previous
                    ' reader's filter text, or Nothing for the first reader.
                    Dim strFilterSequence As String
                    For intNodes = 0 To m_nodeFilter.ChildNodes.Count - 1

                        ' Each child element is identified by its first attribute, and its inner
                        ' text is the value. An unknown key is ignored, and a repeated key keeps
                        ' the last value.
                        strElementToRead = m_nodeFilter.ChildNodes.Item(intNodes).Attributes.Item(0).Value
                        strElementValue = m_nodeFilter.ChildNodes.Item(intNodes).InnerText

                        Select Case strElementToRead

                            Case "Vendor"
                                SELRALIOReaders(index).ReaderModel = strElementValue

                            Case "Port"
                                SELRALIOReaders(index).serial_PORT = strElementValue
                            Case "BaudRate"
                                SELRALIOReaders(index).serial_BAUD = strElementValue
                            Case "Output"

                                strFilterSequence = strElementValue
                            Case "IP"
                                SELRALIOReaders(index).IPAddress = strElementValue
                            Case "IPPort"
                                SELRALIOReaders(index).IPPort = strElementValue
                            Case "NotifyAddress"
                                SELRALIOReaders(index).NotifyAddress = strElementValue
                            Case "NotifyPort"
                                SELRALIOReaders(index).NotifyPort = strElementValue
                                mPort = CInt(strElementValue)
                            Case "AntennaSequence"
                                SELRALIOReaders(index).AntennaSequence = strElementValue
                            Case "Attenuation"
                                SELRALIOReaders(index).Attenuation = strElementValue
                            Case "AutoStopTimer"
                                SELRALIOReaders(index).AutoStopTimer = strElementValue
                        End Select
                    Next

                    SELRALIOReaders(index).RawLogFilePath = strFilepath


                    ' Runs after all child elements have been read, so the filter gets the final
                    ' Output text.
                    SELRALIOReaders(index).FilterSequence.GetSettings(strFilterSequence)

                    ' Serial readers get no connection here. Only TCP readers are initialised, and
                    ' the result is written to status.log.
                    If ReaderType.ToUpper <> "SERIAL" Then
                        If ReaderType.ToUpper = "TCP" Then

                            blnResult = SELRALIOReaders(index).TCP_Init

                            ' Writes the current time, the reader's IP and True or False from
                            ' TCP_Init.
                            Print(intLogHandle, Now, SELRALIOReaders(index).IPAddress, " Connected " & CStr(blnResult) & vbCrLf)

                        End If

                    End If

                    index = index + 1


                End If
            Next
            ' Only enabled readers fill SELRALIOReaders, so PollEvents and Shutdown walk that many.
            intReaderCount = index

            FileClose(intLogHandle)
            ' *********************************************************************************
            ' SET UP A THREAD TO POLL THE DATASET CACHE, THE PURPOSE OF THIS THREAD IS TO REMOVE
            ' DATA FROM THE CACHE AND PLACE IT TO THE READER THREAD.  THIS IS NEEDED BECAUSE THE
            ' NOTIFICATION PROCESSOR DON'T KNOW WHICH READER TO SEND THE DATA TO AND NEEDS SOMEONE
            ' TO COORDINATE THAT FOR THEM.  IT JUST PARSES IT AND LOADS IT INTO THE DATASET.
            ' THE READER THREAD ALSO DOESN'T WANT TO WAIT ON THE DATASET, SO THIS IS A GO BETWEEN 
            ' THREAD WITHOUT WAITING.
            ' IF NO DATA, IT ISSUES THREAD.SLEEP
            ' *********************************************************************************

            readerThread = New Thread(AddressOf PollEvents)
            readerThread.Name = "Main"
            readerThread.Start()

        Catch ex As Exception
            ' The status log is closed here too, so a later Start can open it again.
            FileClose(intLogHandle)
            Console.WriteLine(ex.Message)
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Runs forever on the thread Initialize starts, and ends only when Shutdown aborts it or an
    ''' exception escapes the loop. Each pass handles one reader at a time under the dsEvents lock.
    ''' It finds that reader's rows, passes them to its filter and removes them, then sleeps 50 ms
    ''' after the whole pass.
    ''' </summary>
    Public Sub PollEvents()
        Dim drFound As DataRow
        Dim drFiltered() As DataRow
        Dim i As Integer

        Try

            Do While True
                For i = 0 To intReaderCount - 1
                    SyncLock dsEvents

                        ' Each reader is matched by its own type. ReaderID is a text column, so the
                        ' serial reader's index is compared as text.
                        If SELRALIOReaders(i).ReaderType.ToUpper = "SERIAL" Then
                            drFiltered = dsEvents.Tables("dtEvents").Select("ReaderID='" & i & "'")
                        ElseIf SELRALIOReaders(i).ReaderType.ToUpper = "TCP" Then
                            drFiltered = dsEvents.Tables("dtEvents").Select("ReaderID='" & SELRALIOReaders(i).IPAddress & "'")
                        End If

                        ' The rows are handed over and removed under the same lock that
                        ' ParseTCPData takes to add rows. A row can therefore not arrive between
                        ' the Select and the removals, and so cannot be removed before it is
                        ' handed over.
                        If drFiltered.Length > 0 Then
                            SELRALIOReaders(i).FilterSequence.StartThread(drFiltered)
                            For Each drFound In drFiltered
                                dsEvents.Tables("dtEvents").Rows.Remove(drFound)

                            Next

                        End If
                    End SyncLock

                Next

                Thread.Sleep(50)

            Loop

        Catch ex As Exception
            Console.WriteLine("pollried : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Raised by the listener with one received message.
    ''' </summary>
    Private Sub OnLineReceived(ByVal Data As String)
        Dim lngPos As Long
        Dim i As Long

        Try


            ' Only a marker found after the first character is handled: IndexOf gives -1 when
            ' absent and 0 at the start, and both skip the message. The one character before the
            ' marker is kept. For example, a marker at index 5 keeps the text from index 4.
            lngPos = Data.IndexOf("Alien")
            If lngPos > 0 Then
                Data = Data.Substring(lngPos - 1)
                ' The listener hands each notification on its own thread: one at a time parses into
                ' alienNotify and writes the raw log.
                SyncLock alienParseUtils
                    alienParseUtils.ParseNotification(Data, alienNotify)
                    ' One row is produced per tag, each carrying the notifying reader's IP as its
                    ' ReaderID, which is how PollEvents matches TCP readers.
                    For i = 0 To alienNotify.TagList.Length - 1

                        ParseTCPData(alienNotify.TagList(i).TagID, alienNotify.IPAddress, CStr(alienNotify.TagList(i).Antenna))
                    Next
                End SyncLock

            End If

        Catch ex As Exception
            Console.WriteLine("onlinereceived :" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Shared path for every tag read. It normalises the tag, stamps it, and records it in three
    ''' places: the cache, the database and the XML file.
    ''' </summary>
    Public Sub ParseTCPData(ByVal TagData As String, ByVal IPAddress As String, ByVal AntennaNo As String)

        Dim tempDateCulture As CultureInfo
        Dim tempDateFormat As DateTimeFormatInfo
        Dim tempDateFormatCode As Object
        Dim strTimestamp As String
        Try
            ' Trim and the Replace remove every space, so " 12 AB " becomes "12AB". An empty
            ' result, or an empty IP, means nothing is recorded.
            TagData = TagData.Trim.Replace(" ", "")
            tempDateCulture = New CultureInfo(CultureInfo.CurrentCulture.LCID)
            tempDateFormat = tempDateCulture.DateTimeFormat
            ' Builds a timestamp from the current culture's short date pattern plus a 24-hour
            ' time. The DateTime column and DataLogger's CDate both parse it back with that same
            ' culture.
            tempDateFormatCode = tempDateFormat.ShortDatePattern + " HH:mm:ss"
            strTimestamp = Format(Now, CStr(tempDateFormatCode))


            If IPAddress <> "" And TagData <> "" Then
                Console.WriteLine("ParseTCPData IPAddress : " & IPAddress & " " & TagData)

                SyncLock dsEvents
                    dsEvents.Tables("dtEvents").Rows.Add(New Object() {IPAddress, TagData, strTimestamp, AntennaNo})
                End SyncLock

                ' The database and file writes run after the lock is released, so PollEvents is
                ' not held up by them.
                DataLogger("RAW", IPAddress, TagData, strTimestamp, AntennaNo)
                WriteXML(IPAddress, TagData, strTimestamp, AntennaNo)

            End If
        Catch ex As Exception
            Console.WriteLine("ParseTCPData : " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Keeps one XML file with a RawDataLog root and one Data element per event. The first event
    ''' creates the file. Each later event loads the whole document, appends a Data element under
    ''' the first RawDataLog element, and saves the file again, so each write costs more as the file
    ''' grows.
    ''' </summary>
    Private Sub WriteXML(ByVal strReaderID As String, ByVal strEventData As String, ByVal strTimestamp As String, ByVal strAntennaNo As String)
        Dim tr As XmlTextWriter
        Dim data As XmlDocumentFragment
        Dim tagNodes As XmlNodeList
        Dim tagNode As XmlNode


        Try
            If Not File.Exists(strFilepath & "\SELRALIO_RawLog.xml") Then

                ' A Nothing encoding makes XmlTextWriter write UTF-8.
                tr = New XmlTextWriter(strFilepath & "\SELRALIO_RawLog.xml", Nothing)


                With tr
                    .Indentation = 4
                    .IndentChar = " "c
                    .Formatting = Formatting.Indented
                    .WriteStartDocument()

                    .WriteStartElement("RawDataLog")
                    .WriteStartElement("Data")
                    .WriteElementString("ReaderID", strReaderID)
                    .WriteElementString("EventData", strEventData)
                    .WriteElementString("Timestamp", strTimestamp)
                    .WriteElementString("Antenna", strAntennaNo)
                    .WriteEndElement()

                    .WriteEndElement()
                    .WriteEndDocument()

                End With
                tr.Flush()
                tr.Close()

            Else
                Dim xmlRawData As New XmlDocument
                xmlRawData.XmlResolver = Nothing
                xmlRawData.Load(strFilepath & "\SELRALIO_RawLog.xml")

                tagNodes = xmlRawData.GetElementsByTagName("RawDataLog")
                tagNode = tagNodes.Item(0)

                data = xmlRawData.CreateDocumentFragment

                ' The values are escaped, so they are stored as text whatever characters they hold.
                data.InnerXml = "<Data>" & _
                                "<ReaderID>" & System.Security.SecurityElement.Escape(strReaderID) & "</ReaderID>" & _
                                "<EventData>" & System.Security.SecurityElement.Escape(strEventData) & "</EventData>" & _
                                "<Timestamp>" & System.Security.SecurityElement.Escape(strTimestamp) & "</Timestamp>" & _
                                "<Antenna>" & System.Security.SecurityElement.Escape(strAntennaNo) & "</Antenna>" & _
                                "</Data>"

                tagNode.AppendChild(data)
                data = Nothing

                xmlRawData.Save(strFilepath & "\SELRALIO_RawLog.xml")

                tagNode = Nothing
                tagNodes = Nothing

            End If
        Catch ex As Exception
            Console.WriteLine("write xml : " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Reads SELRALIO.xml again on every call rather than using the array built in Initialize. It
    ''' matches the text of the first attribute of each Reader node. If several IP elements match,
    ''' the last one wins, and with no match the function returns Nothing.
    ''' </summary>
    Public Function GetIPAddress(ByVal ReaderID As String) As String
        Dim xmlReader As New XmlDocument
        Dim mnlReader As XmlNodeList
        Dim mndReader As XmlNode

        xmlReader.XmlResolver = Nothing
        xmlReader.Load("SELRALIO.xml")
        mnlReader = xmlReader.SelectNodes("/SELRALIOEMS/Reader")
        Dim strElementToRead As Object
        Dim strElementValue As String
        Dim intNodes As Integer

        For Each mndReader In mnlReader
            If mndReader.Attributes.Item(0).Value = ReaderID Then
                For intNodes = 0 To mndReader.ChildNodes.Count - 1

                    strElementToRead = mndReader.ChildNodes.Item(intNodes).Attributes.Item(0).Value

                    strElementValue = mndReader.ChildNodes.Item(intNodes).InnerText
                    Select Case strElementToRead
                        Case "IP"
                            GetIPAddress = strElementValue

                    End Select
                Next

            End If
        Next

    End Function
    ''' <summary>
    ''' Closes the database, stops the poll thread, then calls Shutdown on each enabled reader and
    ''' clears its slot. An exception stops the remaining steps and is shown in a message box.
    ''' </summary>
    Public Sub Shutdown()
        Dim i As Integer
        Try

            myODBCconnection.Close()

            readerThread.Abort()

            ' shutdown all readers
            For i = 0 To intReaderCount - 1
                SELRALIOReaders(i).Shutdown()
                SELRALIOReaders(i) = Nothing

            Next


            Console.WriteLine("SELRALIO middleware shutdown")

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' These are used by every DataLogger call, whichever thread makes it. The connection is opened
    ''' once in Initialize.
    ''' </summary>
    Dim myODBCconnection As New OdbcConnection
    Dim myODBCCommand As New OdbcCommand
    Dim DSN As String
    ''' <summary>
    ''' The mode chooses the table: RAW goes to rawlog and FILTER to filterlog. Any other mode
    ''' leaves the previous command text in place.
    ''' </summary>
    Private Sub DataLogger(ByVal strLogMode As String, ByVal strReaderID As String, ByVal strEventData As String, _
                            ByVal strTimestamp As String, ByVal strAntennaNo As String)
        Dim dtmDate As Date
        Dim strDate As String

        Try

            ' Parses the timestamp with the current culture, then rebuilds it as year-month-day
            ' and hour:minute:second without zero padding. A time of 9 h 5 min 3 s becomes
            ' "9:5:3".
            dtmDate = CDate(strTimestamp)

            strDate = CStr(Year(dtmDate)) & "-" & CStr(Month(dtmDate)) & "-" & CStr(Day(dtmDate)) & _
            " " & Hour(dtmDate) & ":" & CStr(Minute(dtmDate)) & ":" & CStr(Second(dtmDate))

            If strLogMode.ToUpper = "RAW" Then

                ' The ODBC placeholders are positional, so the four parameters below must stay in
                ' the table's column order: reader, event, timestamp, antenna.
                myODBCCommand.CommandText = "insert into rawlog values(?,?,?,?)"
            ElseIf strLogMode.ToUpper = "FILTER" Then

                myODBCCommand.CommandText = "insert into filterlog values(?,?,?,?)"

            End If

            myODBCCommand.Parameters.Clear()
            myODBCCommand.Parameters.Add(New OdbcParameter("ReaderID", strReaderID))
            myODBCCommand.Parameters.Add(New OdbcParameter("EventData", strEventData))
            myODBCCommand.Parameters.Add(New OdbcParameter("Timestamp", strDate))
            myODBCCommand.Parameters.Add(New OdbcParameter("Antenna", strAntennaNo))

            myODBCCommand.ExecuteNonQuery()


        Catch ex As Exception
            Console.WriteLine("datalogger : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Formats each row's DateTime with the same culture pattern ParseTCPData uses and writes the
    ''' row to filterlog. An exception ends the loop with no message at all.
    ''' </summary>
    Private Sub EventDataLogger(ByVal dtEvents As DataTable)
        Dim dr As DataRow
        Dim dtcult As CultureInfo
        Dim dtFormatInfo As DateTimeFormatInfo
        Dim dtFormatCode As Object
        Dim result As String
        Dim strReaderID As String
        Dim strEventData As String
        Dim strTimestamp As String
        Dim strAntennaNo As String

        Try


            dtcult = New CultureInfo(CultureInfo.CurrentCulture.LCID)
            dtFormatInfo = dtcult.DateTimeFormat
            dtFormatCode = dtFormatInfo.ShortDatePattern + " HH:mm:ss"

            For Each dr In dtEvents.Rows

                strReaderID = CStr(dr.Item(0))
                strEventData = CStr(dr.Item(1))
                strTimestamp = Format(dr.Item(2), CStr(dtFormatCode))
                strAntennaNo = CStr(dr.Item(3))

                Call DataLogger("FILTER", strReaderID, strEventData, strTimestamp, strAntennaNo)

            Next
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Creating a Base starts listening on port 23 at once, before Initialize has loaded any
    ''' configuration.
    ''' </summary>
    Public Sub New()
        calienServer.Port = 23
        calienServer.StartListening()
        AddHandler calienServer.ServerMessageReceived, AddressOf OnLineReceived

    End Sub
End Class
