''' <summary>
''' Buffers reader events (reader id, event data, timestamp, antenna) in in-memory tables and passes
''' them through duplicate, mask, delta and smoothing stages, then records the survivors in a
''' database and raises alerts. Events enter dtTempTable through AddDataEvents; each stage's
''' GetSettings method reads its parameters from an XML settings file, and its process method moves
''' rows from a named source table into its own table, so one stage's table can be given to the next
''' as its source. On a final call a stage's table is copied and each row goes through WriteXMLData
''' to TCPIpSend, which uses the connection and alert list loaded by the constructor. The delta
''' stage instead runs a background thread that logs IN and OUT events to an XML file and sends them
''' as well, and Shutdown stops that thread and closes the connection.
''' </summary>
Public Class Filters
    ''' <summary>
    ''' Shared by every GetSettings method; each Load replaces whatever an earlier call read.
    ''' </summary>
    Public m_xmld As New System.Xml.XmlDocument
    Private m_proplist As System.Xml.XmlNodeList
    Private m_propnode As System.Xml.XmlNode
    ''' <summary>
    ''' Holds the five stage tables so methods can reach them by name strings such as "dtMaskTable".
    ''' </summary>
    Dim dsFilters As New DataSet("dsFilters")
    ''' <summary>
    ''' strFilePath comes from the Logger node marked FilteredEvents, and strIPAddress and intPort
    ''' from the one marked TCP; any GetSettings call refreshes them for WriteXML.
    ''' </summary>
    Dim strFilePath, strIPAddress As String
    Dim intPort As Integer
    ' variables for write tcpip data
    Dim mConn1 As New OleDb.OleDbConnection
    ''' <summary>
    ''' One command serves every query, so TCPIpSend clears its parameters before each new command
    ''' text.
    ''' </summary>
    Dim mCmd1 As New OleDb.OleDbCommand
    Dim mRdr As OleDb.OleDbDataReader
    Dim mRdrAlerts As OleDb.OleDbDataReader
    ''' <summary>
    ''' Bound to mCmd1, so a Fill runs whatever text mCmd1 holds at that moment.
    ''' </summary>
    Dim mAdaptor As New OleDb.OleDbDataAdapter(mCmd1)
    ''' <summary>
    ''' Holds the "alerts" table filled once by the constructor; TCPIpSend reads column 1 of each
    ''' row as the alert target.
    ''' </summary>
    Dim ds As New DataSet
    Dim dr As DataRow
    ''' <summary>
    ''' Inside TCPIpSend the parameters and local PodID shadow the fields of the same names, so
    ''' there those names mean the arguments, while ExpDate, ItemDesc, LocName and TagExpDet are
    ''' these fields.
    ''' </summary>
    Dim DelimitText, ReaderId, ExpDate, TagData, PodID, tagTimeStamp, ItemDesc, AntennaNo, ReaderText, PortNum, TagExpDet As String
    Dim PosInt, LenStr, ExistTagDat As Integer
    ''' <summary>
    ''' resDate 1 means the mapped item has expired and tagStatus 0 means it is inactive; these
    ''' defaults mean neither.
    ''' </summary>
    Dim resDate As Integer = 0
    Dim tagStatus As Integer = 2
    Dim BoolStatus As Boolean
    Dim CurrDate As String
    Dim LocName As String

    ''' <summary>
    ''' Entry table filled by AddDataEvents and the default source for the delta stage.
    ''' </summary>
    Dim dtTempTable As New DataTable("dtTempTable")
    Dim dtDuplicateTable As New DataTable("dtDuplicateTable")
    Dim dtMaskTable As New DataTable("dtMaskTable")
    Dim dtDeltaTable As New DataTable("dtDeltaTable")
    Dim dtSmoothenTable As New DataTable("dtSmoothenTable")

    ''' <summary>
    ''' Width in seconds of one duplicate batch.
    ''' </summary>
    Dim DuplicateTimeSpan As Long
    ''' <summary>
    ''' Event data values already passed in the current duplicate batch.
    ''' </summary>
    Dim arrDupEvents As New ArrayList
    Dim arrMaskData As New ArrayList
    ''' <summary>
    ''' Seconds without a read before an OUT is logged; zero or less means no delta thread is
    ''' started.
    ''' </summary>
    Dim DeltaTimeOut As Long
    Dim DeltaThread As System.Threading.Thread
    ''' <summary>
    ''' Switched to dtMaskTable when DeltaGetSettings receives source id 1.
    ''' </summary>
    Dim strDeltaSourceTable As String = "dtTempTable"
    Dim SmoothenTimespan As Long
    Dim SmoothenReadCycle As Long
    Dim SmoothenOccurance As Long
    ''' <summary>
    ''' Maps each event data value to the list of read cycle numbers, in the order first seen, used
    ''' by SmoothenFilterProcess.
    ''' </summary>
    Dim htSmoothenCycles As New Hashtable

    ''' <summary>
    ''' The tables are built first, then the connection is opened and kept open, because TCPIpSend
    ''' runs readers and inserts on it later without opening it.
    ''' </summary>
    Public Sub New()
        CreateDataset()
        mConn1.ConnectionString = GetConString()
        mConn1.Open()
        mCmd1.Connection = mConn1
        mCmd1.CommandText = "select * from kaipaddr"
        ' Loads the alert recipients once; later changes to that table are not seen until a new
        ' instance is made.
        mAdaptor.Fill(ds, "alerts")
    End Sub

    ''' <summary>
    ''' Every stage table gets the same four columns in the same order, so rows are copied between
    ''' them by position: 0 ReaderID, 1 EventData, 2 Timestamp, 3 Antenna. Only Timestamp is typed
    ''' DateTime; the others take the default String type.
    ''' </summary>
    Public Sub CreateDataset()
        dtTempTable.Columns.Add("ReaderID")
        dtTempTable.Columns.Add("EventData")
        dtTempTable.Columns.Add("Timestamp", System.Type.GetType("System.DateTime"))
        dtTempTable.Columns.Add("Antenna")
        dsFilters.Tables.Add(dtTempTable)

        dtDuplicateTable.Columns.Add("ReaderID")
        dtDuplicateTable.Columns.Add("EventData")
        dtDuplicateTable.Columns.Add("Timestamp", System.Type.GetType("System.DateTime"))
        dtDuplicateTable.Columns.Add("Antenna")
        dsFilters.Tables.Add(dtDuplicateTable)

        dtMaskTable.Columns.Add("ReaderID")
        dtMaskTable.Columns.Add("EventData")
        dtMaskTable.Columns.Add("Timestamp", System.Type.GetType("System.DateTime"))
        dtMaskTable.Columns.Add("Antenna")
        dsFilters.Tables.Add(dtMaskTable)

        dtDeltaTable.Columns.Add("ReaderID")
        dtDeltaTable.Columns.Add("EventData")
        dtDeltaTable.Columns.Add("Timestamp", System.Type.GetType("System.DateTime"))
        dtDeltaTable.Columns.Add("Antenna")
        dsFilters.Tables.Add(dtDeltaTable)

        dtSmoothenTable.Columns.Add("ReaderID")
        dtSmoothenTable.Columns.Add("EventData")
        dtSmoothenTable.Columns.Add("Timestamp", System.Type.GetType("System.DateTime"))
        dtSmoothenTable.Columns.Add("Antenna")
        dsFilters.Tables.Add(dtSmoothenTable)

    End Sub

    Public Sub AddDataEvents(ByVal drEvents() As DataRow)
        Dim drEventRow As DataRow

        For Each drEventRow In drEvents
            Console.WriteLine("Filters Adddataevents : " & drEventRow(0) & " " & drEventRow(1))
            ' The row NewRow returns is not used; Rows.Add with the value array creates and
            ' appends the row.
            dtTempTable.NewRow()
            dtTempTable.Rows.Add(New [Object]() {drEventRow(0), drEventRow(1), drEventRow(2), drEventRow(3)})
        Next

    End Sub

    ''' <summary>
    ''' Reads the connection string from a config XML in the working directory; if several nodes
    ''' match, the last one's text wins, and if none match Nothing is returned.
    ''' </summary>
    Public Function GetConString() As String
        Dim dbXmld As New System.Xml.XmlDocument, dbXmlN As System.Xml.XmlNode, strCon As String
        Dim dbXmSelNL As System.Xml.XmlNodeList

        dbXmld.Load("aiconfig.xml")
        dbXmSelNL = dbXmld.SelectNodes("/QuavolioLabsAI/QuavolioConnectionString")
        For Each dbXmlN In dbXmSelNL
            strCon = dbXmlN.InnerText
        Next

        Return strCon
    End Function

#Region "Duplicate Filter Functions"

    ''' <summary>
    ''' Every child of the matching Filter node is parsed into DuplicateTimeSpan, so the last child
    ''' wins: children 5 then 10 leave 10. A parse or load error is only logged, leaving earlier
    ''' values in place.
    ''' </summary>
    Public Sub DuplicateGetSettings(ByVal strFilterID As String)
        Dim iCount As Integer
        Dim strVal As String
        Try

            m_xmld.Load("SELRALIO.xml")
            m_proplist = m_xmld.SelectNodes("/SELRALIOEMS/Logger")
            For Each m_propnode In m_proplist
                ' Nodes are told apart by their first attribute, whatever its name.
                If m_propnode.Attributes(0).Value = "FilteredEvents" Then
                    strFilePath = m_propnode.ChildNodes(0).InnerText
                ElseIf m_propnode.Attributes(0).Value = "TCP" Then
                    strIPAddress = m_propnode.ChildNodes(0).InnerText
                    ' CInt throws on a non-numeric port; the Catch below logs it and skips the
                    ' Filter lookup.
                    intPort = CInt(m_propnode.ChildNodes(1).InnerText)
                End If
            Next
            m_proplist = Nothing
            m_proplist = m_xmld.SelectNodes("/SELRALIOEMS/Filter")

            For Each m_propnode In m_proplist
                If m_propnode.Attributes(0).Value = strFilterID Then
                    For iCount = 0 To m_propnode.ChildNodes.Count - 1
                        strVal = m_propnode.ChildNodes(iCount).InnerText
                        DuplicateTimeSpan = CLng(strVal)
                    Next
                    Exit For
                End If
            Next
            m_proplist = Nothing
        Catch ex As Exception
            Console.WriteLine("duplicate : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Waits until the oldest row is at least DuplicateTimeSpan seconds old, then treats every row
    ''' up to that row's time plus the span as one batch and keeps the first row of each event data.
    ''' With a span of 5, row 0 at 10:00:00 and now 10:00:06, rows up to 10:00:05 form the batch and
    ''' a tag read at 10:00:01 and 10:00:04 passes once. Returns False when too early, empty or on
    ''' error.
    ''' </summary>
    Public Function DuplicateFilterProcess(ByVal SourceTable As String, ByVal bolFinal As Boolean) As Boolean
        Dim bolWriteData As Boolean
        Dim DupTimestamp1, DupTimestamp2 As Date
        Dim drFilterRows() As DataRow
        Dim drEventRow As DataRow
        Dim MyProvider As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.LCID)
        Dim DateFormat As System.Globalization.DateTimeFormatInfo = MyProvider.DateTimeFormat
        ' Short date of the current culture plus 24-hour time to the second, so the cutoff drops
        ' fractions of a second.
        Dim objFormat As Object = DateFormat.ShortDatePattern & " HH:mm:ss"

        Try

            bolWriteData = False
            If dsFilters.Tables(SourceTable).Rows.Count > 0 Then
                ' Row 0 is taken as the oldest because rows are appended in arrival order.
                DupTimestamp1 = dsFilters.Tables(SourceTable).Rows(0).Item(2)
                DupTimestamp2 = DateAdd(DateInterval.Second, DuplicateTimeSpan, CType(dsFilters.Tables(SourceTable).Rows(0).Item(2), DateTime))
                If DateDiff(DateInterval.Second, DupTimestamp1, Now) >= DuplicateTimeSpan Then

                    ' Select returns a snapshot array, which lets the loop remove each row from
                    ' the table while walking it.
                    drFilterRows = dsFilters.Tables(SourceTable).Select("Timestamp <='" & Format(DupTimestamp2, objFormat) & "'")
                    For Each drEventRow In drFilterRows
                        CheckDuplicateEvents(drEventRow)
                        dsFilters.Tables(SourceTable).Rows.Remove(drEventRow)
                    Next
                    ' Clearing here limits duplicate detection to one batch; the same tag in the
                    ' next batch passes again.
                    arrDupEvents.Clear()

                    ' When not final, passed rows stay in dtDuplicateTable for a later stage to
                    ' take as its source.
                    If bolFinal = True Then
                        Dim dsTemp As New DataSet
                        ' The copy gives WriteXMLData a snapshot before the stage table is
                        ' cleared.
                        Dim dtTempDup As DataTable = dtDuplicateTable.Copy
                        dsTemp.Tables.Add(dtTempDup)
                        WriteXMLData(dtTempDup)
                        dtDuplicateTable.Clear()
                        dtTempDup.Clear()
                        dtTempDup = Nothing
                        dsTemp = Nothing
                    End If
                    bolWriteData = True

                End If
            End If

            DuplicateFilterProcess = bolWriteData

        Catch ex As Exception
            Console.WriteLine("duplicate process : " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the row to dtDuplicateTable only when its event data equals no earlier value of the
    ''' batch. With {A, B} seen, row B meets a mismatch at A, then a match at B that sets False and
    ''' exits, so it is dropped; row C mismatches both and is added.
    ''' </summary>
    Public Sub CheckDuplicateEvents(ByVal drEventRow As DataRow)
        Dim bolCheck As Boolean
        Dim i As Integer

        If arrDupEvents.Count = 0 Then
            arrDupEvents.Add(drEventRow(1))
            dtDuplicateTable.NewRow()
            dsFilters.Tables("dtDuplicateTable").Rows.Add(New [Object]() {drEventRow(0), drEventRow(1), drEventRow(2), drEventRow(3)})
        Else
            bolCheck = False
            For i = 0 To arrDupEvents.Count - 1
                If arrDupEvents(i) <> drEventRow(1) Then
                    bolCheck = True
                Else
                    bolCheck = False
                    Exit For
                End If
            Next
            If bolCheck = True Then
                arrDupEvents.Add(drEventRow(1))
                dtDuplicateTable.NewRow()
                dsFilters.Tables("dtDuplicateTable").Rows.Add(New [Object]() {drEventRow(0), drEventRow(1), drEventRow(2), drEventRow(3)})
            End If
        End If

    End Sub

#End Region

#Region "Mask Filter Functions"

    ''' <summary>
    ''' Each child text of the matching Filter node becomes one pattern, and patterns accumulate
    ''' across calls.
    ''' </summary>
    Public Sub MaskGetSettings(ByVal strFilterID As String)
        Dim iCount As Integer
        Dim strVal As String

        Try

            m_xmld.Load("SELRALIO.xml")
            m_proplist = m_xmld.SelectNodes("/SELRALIOEMS/Logger")
            For Each m_propnode In m_proplist
                If m_propnode.Attributes(0).Value = "FilteredEvents" Then
                    strFilePath = m_propnode.ChildNodes(0).InnerText
                ElseIf m_propnode.Attributes(0).Value = "TCP" Then
                    strIPAddress = m_propnode.ChildNodes(0).InnerText
                    intPort = CInt(m_propnode.ChildNodes(1).InnerText)
                End If
            Next
            m_proplist = Nothing
            m_proplist = m_xmld.SelectNodes("/SELRALIOEMS/Filter")
            For Each m_propnode In m_proplist
                If m_propnode.Attributes(0).Value = strFilterID Then
                    For iCount = 0 To m_propnode.ChildNodes.Count - 1
                        strVal = m_propnode.ChildNodes(iCount).InnerText
                        arrMaskData.Add(strVal)
                    Next
                    Exit For
                End If
            Next
            m_proplist = Nothing

        Catch ex As Exception
            Console.WriteLine("mask : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Moves every source row whose EventData contains any pattern into dtMaskTable and returns
    ''' True if any moved. A row matching two patterns moves once, since the second pattern's Select
    ''' no longer finds it. The final write runs whether or not anything moved and includes rows
    ''' left by earlier non-final calls.
    ''' </summary>
    Public Function MaskFilterProcess(ByVal SourceTable As String, ByVal bolFinal As Boolean) As Boolean
        Dim i As Integer
        Dim bolMasked As Boolean = False
        Dim drFilterRows() As DataRow
        Dim drEventRow As DataRow

        For i = 0 To arrMaskData.Count - 1
            ' The pattern is wrapped in % on both sides, so AB12 matches 00AB1234.
            drFilterRows = dsFilters.Tables(SourceTable).Select("EventData like '%" & arrMaskData(i) & "%'")
            For Each drEventRow In drFilterRows
                dsFilters.Tables("dtMaskTable").Rows.Add(New [Object]() {drEventRow(0), drEventRow(1), drEventRow(2), drEventRow(3)})
                dsFilters.Tables(SourceTable).Rows.Remove(drEventRow)
                bolMasked = True
            Next
        Next

        If bolFinal = True Then
            Dim dsTemp As New DataSet
            Dim dtTempMask As DataTable = dsFilters.Tables("dtMaskTable").Copy
            dsTemp.Tables.Add(dtTempMask)
            WriteXMLData(dtTempMask)
            dsFilters.Tables("dtMaskTable").Clear()
            dtTempMask = Nothing
            dsTemp = Nothing
        End If

        Return bolMasked

    End Function

#End Region

#Region "Delta Filter Functions"

    ''' <summary>
    ''' DeltaTimeOut takes the last child's value; the thread starts only when it is positive.
    ''' Source id 1 makes the thread read dtMaskTable, any other value keeps dtTempTable.
    ''' </summary>
    Public Sub DeltaGetSettings(ByVal strFilterID As String, ByVal intSourceID As Integer)
        Dim iCount As Integer
        Dim strVal As String
        Try

            m_xmld.Load("SELRALIO.xml")
            m_proplist = m_xmld.SelectNodes("/SELRALIOEMS/Logger")
            For Each m_propnode In m_proplist
                If m_propnode.Attributes(0).Value = "FilteredEvents" Then
                    strFilePath = m_propnode.ChildNodes(0).InnerText
                ElseIf m_propnode.Attributes(0).Value = "TCP" Then
                    strIPAddress = m_propnode.ChildNodes(0).InnerText
                    intPort = CInt(m_propnode.ChildNodes(1).InnerText)
                End If
            Next
            m_proplist = Nothing
            m_proplist = m_xmld.SelectNodes("/SELRALIOEMS/Filter")

            For Each m_propnode In m_proplist
                If m_propnode.Attributes(0).Value = strFilterID Then
                    For iCount = 0 To m_propnode.ChildNodes.Count - 1
                        strVal = m_propnode.ChildNodes(iCount).InnerText
                        DeltaTimeOut = CLng(strVal)
                    Next
                    Exit For
                End If
            Next
            m_proplist = Nothing

            If DeltaTimeOut > 0 Then
                If intSourceID = 1 Then
                    strDeltaSourceTable = "dtMaskTable"
                End If
                ' The thread loops with no exit condition; Shutdown is what stops it.
                DeltaThread = New System.Threading.Thread(AddressOf Me.DeltaFilterProcess)
                DeltaThread.Name = "Delta"
                DeltaThread.Start()
            End If

        Catch ex As Exception
            Console.WriteLine("delta : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Every 50 ms moves pending source rows into dtDeltaTable, then logs OUT for each tracked tag
    ''' not refreshed within DeltaTimeOut. With a timeout of 3, a first read logs IN, later reads
    ''' only refresh the timestamp, and once DateDiff from the last read exceeds 3 seconds the tag
    ''' is logged OUT and forgotten, so its next read logs IN again.
    ''' </summary>
    Public Sub DeltaFilterProcess()
        Dim drTempRows(), drDeltaRows() As DataRow
        Dim drTempRow, drDeltaRow As DataRow

        Do
            SyncLock Me
                ' adding events that are yet to be filtered into deltatable
                drTempRows = dsFilters.Tables(strDeltaSourceTable).Select()
                AddDeltaEvents(drTempRows)

                ' adding events from deltatable after newly added events into deltatable, so as not to check for newly added events
                drDeltaRows = dsFilters.Tables("dtDeltaTable").Select()
                For Each drDeltaRow In drDeltaRows
                    If DateDiff(DateInterval.Second, CType(drDeltaRow(2), DateTime), Now) > DeltaTimeOut Then
                        WriteXML(drDeltaRow, "OUT")
                        dsFilters.Tables("dtDeltaTable").Rows.Remove(drDeltaRow)
                    End If
                Next
            End SyncLock

            ' Sleeping outside the lock lets other code holding the instance lock get in between
            ' passes.
            System.Threading.Thread.Sleep(50)

        Loop

    End Sub

    ''' <summary>
    ''' For each pending row, a tag already tracked has its row replaced by the new one, which
    ''' renews its timestamp without logging; an untracked tag is added and logged IN. In both cases
    ''' the row leaves the source table, so it is handled once.
    ''' </summary>
    Public Sub AddDeltaEvents(ByVal drDeltaTempRows() As DataRow)
        Dim drTempRow, drDeltaRow As DataRow
        Dim arrDeltaRows() As DataRow

        For Each drTempRow In drDeltaTempRows
            arrDeltaRows = dsFilters.Tables("dtDeltaTable").Select("EventData='" & drTempRow(1) & "'")
            If arrDeltaRows.Length > 0 Then
                dsFilters.Tables("dtDeltaTable").Rows.Remove(arrDeltaRows(0))
                dtDeltaTable.NewRow()
                dsFilters.Tables("dtDeltaTable").Rows.Add(New [Object]() {drTempRow(0), drTempRow(1), drTempRow(2), drTempRow(3)})
            ElseIf arrDeltaRows.Length = 0 Then
                dtDeltaTable.NewRow()
                dsFilters.Tables("dtDeltaTable").Rows.Add(New [Object]() {drTempRow(0), drTempRow(1), drTempRow(2), drTempRow(3)})
                WriteXML(drTempRow, "IN")
            End If

            ' The rows passed in come from strDeltaSourceTable, so this removes the row just
            ' handled.
            dsFilters.Tables(strDeltaSourceTable).Rows.Remove(drTempRow)
        Next

    End Sub

    ''' <summary>
    ''' Creates the log file with a FilteredLog root and its first Data entry when missing;
    ''' otherwise loads the whole file, appends a Data entry under the first FilteredLog element and
    ''' saves it back. The logged Timestamp is the current time, not the row's time.
    ''' </summary>
    Private Sub WriteXML(ByVal drDeltaRow As DataRow, ByVal strStatus As String)
        Dim MyProvider As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.LCID)
        Dim DateFormat As System.Globalization.DateTimeFormatInfo = MyProvider.DateTimeFormat
        Dim strReaderId, strEventData As String
        Dim dtTimestamp As String
        Dim objFormat As Object
        Dim strAntenna As String
        Try

            strReaderId = drDeltaRow(0)
            strEventData = drDeltaRow(1)
            dtTimestamp = drDeltaRow(2)
            strAntenna = drDeltaRow(3)

            objFormat = DateFormat.ShortDatePattern & " HH:mm:ss"
            ' Each reader's sequence has its own Filters and Delta thread, and all of them write this one file.
            SyncLock GetType(Filters)
                ' The log path is strFilePath with a backslash and fixed file name appended.
                If System.IO.File.Exists(strFilePath & "\SELRALIO_FilterLog.xml") = False Then
                    Console.WriteLine("xml first create and write")
                    ' WriteElementString escapes the values itself, so this branch needs no
                    ' SecurityElement.Escape.
                    Dim objXmlWriter As New System.Xml.XmlTextWriter(strFilePath & "\SELRALIO_FilterLog.xml", Nothing)
                    With objXmlWriter
                        .Indentation = 4
                        .IndentChar = " "c
                        .Formatting = System.Xml.Formatting.Indented
                        .WriteStartDocument()
                        .WriteStartElement("FilteredLog")
                        .WriteStartElement("Data")
                        .WriteElementString("ReaderID", strReaderId)
                        .WriteElementString("EventData", strEventData)
                        .WriteElementString("Status", strStatus)
                        .WriteElementString("Timestamp", Format(Now, objFormat))
                        .WriteElementString("Antenna", strAntenna)
                        .WriteEndElement()
                        .WriteEndElement()
                        .WriteEndDocument()
                    End With
                    objXmlWriter.Flush()
                    objXmlWriter.Close()
                Else
                    Dim objXmlDoc As New System.Xml.XmlDocument
                    Dim objXmlNodeL As System.Xml.XmlNodeList
                    Dim objXmlNode As System.Xml.XmlNode
                    Dim xmlFragment As System.Xml.XmlDocumentFragment
                    objXmlDoc.Load(strFilePath & "\SELRALIO_FilterLog.xml")
                    objXmlNodeL = objXmlDoc.GetElementsByTagName("FilteredLog")
                    objXmlNode = objXmlNodeL.Item(0)
                    xmlFragment = objXmlDoc.CreateDocumentFragment()
                    ' The values are escaped, so they are stored as text whatever characters they hold.
                    xmlFragment.InnerXml = _
                    "<Data><ReaderID>" & System.Security.SecurityElement.Escape(strReaderId) & _
                    "</ReaderID><EventData>" & System.Security.SecurityElement.Escape(strEventData) & _
                    "</EventData><Status>" & strStatus & _
                    "</Status><Timestamp>" & Format(Now, objFormat) & _
                    "</Timestamp><Antenna>" & System.Security.SecurityElement.Escape(strAntenna) & "</Antenna></Data>"
                    ' Status is not escaped above; the callers shown pass only IN or OUT.
                    objXmlNode.AppendChild(xmlFragment)
                    xmlFragment = Nothing
                    objXmlDoc.Save(strFilePath & "\SELRALIO_FilterLog.xml")
                    objXmlNode = Nothing
                    objXmlNodeL = Nothing
                End If
            End SyncLock

            ' A settings IP of "0" or port 0 turns off the database send for delta events;
            ' WriteXMLData makes no such check.
            If strIPAddress <> "0" And intPort <> 0 Then
                TCPIpSend(strReaderId, strEventData, Format(Now, objFormat), strAntenna, strStatus)
            End If

        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Uses only the database connection: finds the location of the reader and antenna, inserts the
    ''' tag read with that location, then looks up the item mapped to the tag and runs one Shell
    ''' command per alert row when it is expired or inactive.
    ''' </summary>
    Public Sub TCPIpSend(ByVal ReaderId As String, ByVal TagData As String, ByVal tagTimeStamp As String, ByVal AntennaNo As String, Optional ByVal strStatus As String = "")
        Dim PodID As String
        Try
            ' Each read starts from the defaults, so one tag's item or location is never taken
            ' for the next.
            resDate = 0
            tagStatus = 2
            ItemDesc = Nothing
            LocName = Nothing
            mCmd1.Parameters.Clear()
            ' OleDb binds ? placeholders by position, so parameters must be added in this order;
            ' their names are not used for binding.
            mCmd1.CommandText = "select DevLocID,LocDesc from KaDevMst,KaLocMst where DevLocid=LocID and DevIpAddr=? and DevAntNo Like '%' + ? + '%'"
            ' Concatenating with "" turns a Nothing argument into an empty string.
            mCmd1.Parameters.Add(New OleDb.OleDbParameter("@DevIpAddr", "" & ReaderId))
            mCmd1.Parameters.Add(New OleDb.OleDbParameter("@DevAntNo", "" & AntennaNo))
            mRdr = mCmd1.ExecuteReader
            ' Only the first matching device is used; with none, PodID and LocName stay Nothing.
            If mRdr.HasRows Then
                mRdr.Read()
                PodID = CStr(mRdr.Item("DevLocID"))
                LocName = mRdr.Item("LocDesc")
            End If
            mRdr.Close()
            mCmd1.Parameters.Clear()
            mCmd1.CommandText = "insert into katagtrn(TagID,TagTimestamp,TagIpaddr,Tagantno,TagLocid) values(?,?,?,?,?)"
            mCmd1.Parameters.Add(New OleDb.OleDbParameter("@TagID", "" & TagData))
            ' The timestamp is passed as the string the caller formatted, not as a DateTime.
            mCmd1.Parameters.Add(New OleDb.OleDbParameter("@TagTimestamp", "" & tagTimeStamp))
            mCmd1.Parameters.Add(New OleDb.OleDbParameter("@TagIpaddr", "" & ReaderId))
            mCmd1.Parameters.Add(New OleDb.OleDbParameter("@Tagantno", AntennaNo))
            mCmd1.Parameters.Add(New OleDb.OleDbParameter("@TagLocid", PodID))
            mCmd1.ExecuteNonQuery()

            mCmd1.Parameters.Clear()
            mCmd1.CommandText = "select ImExpDt,ImActive,getdate() as CurDt,ItmDesc from KaItmMap,KaItmMst where ImTagId=? and ImItmId=ItmID and ImItmID <> 0"
            mCmd1.Parameters.Add(New OleDb.OleDbParameter("@ImTagId", "" & TagData))
            mRdr = mCmd1.ExecuteReader
            If mRdr.HasRows Then
                mRdr.Read()
                ExpDate = CStr(mRdr.Item("ImExpDt"))
                ' CurDt comes from the database server's getdate(), so expiry uses the server
                ' clock; DateTime.Compare gives 1 when the current date is later than the expiry
                ' date.
                resDate = DateTime.Compare(CType(mRdr.Item("CurDt"), DateTime), CType(mRdr.Item("ImExpDt"), DateTime))
                tagStatus = mRdr.Item("ImActive")
                ItemDesc = mRdr.Item("ItmDesc")
            End If
            mRdr.Close()
            ' Expiry is checked first below, so an item both expired and inactive is reported as
            ' expired.
            If resDate = 1 Or tagStatus = 0 Then
                ' The class field dr serves as the loop variable.
                For Each dr In ds.Tables("Alerts").Rows
                    If resDate = 1 Then
                        TagExpDet = "net send " & dr.Item(1) & " RFID Alert Message" & vbCrLf & "Expired" & " " & ItemDesc & " ( " & TagData & " ) " & " tracked at Location" & " " & LocName
                    ElseIf tagStatus = 0 Then
                        TagExpDet = "net send " & dr.Item(1) & " RFID Alert Message" & vbCrLf & "Deactivated" & " " & ItemDesc & " ( " & TagData & " ) " & " tracked at Location" & " " & LocName
                    End If

                    ' Shell starts the command without waiting for it, so one alert per row starts
                    ' in turn.
                    Shell(TagExpDet)
                    TagExpDet = ""
                Next
            End If
        Catch ex As Exception
            ' A reader left open by the failure would refuse every later command on mCmd1.
            If Not mRdr Is Nothing Then mRdr.Close()
            Console.WriteLine(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Sends every row of the table; a ReaderID containing a dot is used as the address directly,
    ''' any other id, such as R1, is resolved through GetIPAddress. An exception outside TCPIpSend,
    ''' for example from the lookup, ends the loop and leaves the remaining rows unsent.
    ''' </summary>
    Private Sub WriteXMLData(ByVal dtData As DataTable)
        Dim drMask As DataRow
        Dim MyProvider As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.LCID)
        Dim DateFormat As System.Globalization.DateTimeFormatInfo = MyProvider.DateTimeFormat
        Dim objFormat As Object = DateFormat.ShortDatePattern & " HH:mm:ss"

        Try
            For Each drMask In dtData.Rows
                If InStr(drMask(0), ".") > 0 Then
                    TCPIpSend(drMask(0), drMask(1), Format(drMask(2), objFormat), drMask(3), "")
                Else
                    TCPIpSend(GetIPAddress(drMask(0)), drMask(1), Format(drMask(2), objFormat), drMask(3), "")
                End If
            Next

        Catch ex As Exception
            Console.WriteLine("write xml data : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the text of the child marked IP under the matching Reader node; if several are
    ''' marked, the last wins, and with no match Nothing is returned.
    ''' </summary>
    Public Function GetIPAddress(ByVal ReaderID As String) As String
        Dim strReaderID As String
        Dim objXmlD As New System.Xml.XmlDocument
        Dim objXmlN As Xml.XmlNodeList
        Dim objNode As System.Xml.XmlNode
        Dim objAttValue As Object
        Dim objInnerText As String


        objXmlD.Load("SELRALIO.xml")
        objXmlN = objXmlD.SelectNodes("/SELRALIOEMS/Reader")
        For Each objNode In objXmlN
            ' Only the reader with this id gives its IP, as in Base.GetIPAddress.
            If objNode.Attributes(0).Value = ReaderID Then
                Dim iCount As Integer
                For iCount = 0 To objNode.ChildNodes.Count - 1
                    objAttValue = objNode.ChildNodes(iCount).Attributes(0).Value
                    objInnerText = objNode.ChildNodes(iCount).InnerText
                    Select Case objAttValue
                        Case "IP"
                            strReaderID = objInnerText
                    End Select
                Next
            End If
        Next
        objXmlN = Nothing
        Return strReaderID

    End Function

    ''' <summary>
    ''' Appends one tab-separated line to a fixed text file, reopening and closing it each call. OUT
    ''' rows take the current time instead of the row's time; both are printed day first.
    ''' </summary>
    Public Sub WriteXML_old(ByVal drDeltaRow As DataRow, ByVal strStatus As String)
        Dim intFileNo As Integer
        Dim strReaderId, strEventData As String
        Dim dtTimestamp As Date

        intFileNo = FreeFile()
        FileOpen(intFileNo, "c:\delta.txt", OpenMode.Append)

        strReaderId = drDeltaRow(0)
        strEventData = drDeltaRow(1)
        dtTimestamp = drDeltaRow(2)
        If strStatus = "OUT" Then
            dtTimestamp = CDate(Format(Now, "dd/MM/yyyy hh:mm:ss"))
        End If
        PrintLine(intFileNo, strReaderId, TAB(), strEventData, TAB(), strStatus, TAB(), Format(dtTimestamp, "dd/MM/yyyy hh:mm:ss"))

        FileClose(intFileNo)

    End Sub

#End Region

#Region "Smooth Filter Functions"

    ''' <summary>
    ''' Each child's first attribute picks which setting its text fills, and unknown names are
    ''' ignored. There is no Try here, so a load or parse error reaches the caller.
    ''' </summary>
    Public Sub SmoothenGetSettings(ByVal strFilterID As String)
        Dim iCount As Integer
        Dim strAttValue As String
        Dim strVal As String

        m_xmld.Load("SELRALIO.xml")
        m_proplist = m_xmld.SelectNodes("/SELRALIOEMS/Filter")
        For Each m_propnode In m_proplist
            If m_propnode.Attributes(0).Value = strFilterID Then
                For iCount = 0 To m_propnode.ChildNodes.Count - 1
                    strAttValue = m_propnode.ChildNodes(iCount).Attributes(0).Value
                    Select Case strAttValue
                        Case "TimeSpan"
                            strVal = m_propnode.ChildNodes(iCount).InnerText
                            SmoothenTimespan = CLng(strVal)
                        Case "ReadCycle"
                            strVal = m_propnode.ChildNodes(iCount).InnerText
                            SmoothenReadCycle = CLng(strVal)
                        Case "Occurance"
                            strVal = m_propnode.ChildNodes(iCount).InnerText
                            SmoothenOccurance = CLng(strVal)
                    End Select
                Next
                Exit Sub
            End If
        Next
        m_proplist = Nothing

    End Sub

    ''' <summary>
    ''' Reads fall into read cycles of SmoothenTimespan seconds. A tag passes, at most once a cycle,
    ''' once it was read in at least SmoothenOccurance of the last SmoothenReadCycle cycles.
    ''' </summary>
    Public Function SmoothenFilterProcess(ByVal SourceTable As String, ByVal DestinationTable As String, ByVal bolFinal As Boolean) As Boolean
        Dim drEventRow As DataRow
        Dim arrCycles As ArrayList
        Dim lngCycle As Long
        Dim bolPassed As Boolean = False

        For Each drEventRow In dsFilters.Tables(SourceTable).Select()
            ' The cycle number is the timestamp's ticks divided by the cycle length in ticks; Max
            ' keeps the divisor above zero when the span is 0 or unset. With a span of 10 seconds,
            ' reads 12 and 19 seconds into a minute share a cycle and a read at 21 seconds starts
            ' the next.
            lngCycle = CType(drEventRow(2), DateTime).Ticks \ (TimeSpan.TicksPerSecond * Math.Max(SmoothenTimespan, 1))
            arrCycles = htSmoothenCycles(drEventRow(1))
            If arrCycles Is Nothing Then
                arrCycles = New ArrayList
                htSmoothenCycles(drEventRow(1)) = arrCycles
            End If
            ' A repeat read in a cycle already counted adds nothing and produces no output, which
            ' keeps a tag to one pass per cycle.
            If Not arrCycles.Contains(lngCycle) Then
                arrCycles.Add(lngCycle)
                ' Drops cycles that fell out of the window: with ReadCycle 3 and current cycle 10,
                ' cycles 7 and below go and 8, 9, 10 remain. With Occurance 2, a tag seen in 8 and
                ' 10 passes.
                While arrCycles.Count > 0 AndAlso arrCycles(0) <= lngCycle - SmoothenReadCycle
                    arrCycles.RemoveAt(0)
                End While
                If arrCycles.Count >= SmoothenOccurance Then
                    dsFilters.Tables(DestinationTable).Rows.Add(New [Object]() {drEventRow(0), drEventRow(1), drEventRow(2), drEventRow(3)})
                    bolPassed = True
                End If
            End If
            ' Every source row is consumed, whether it passed or not.
            dsFilters.Tables(SourceTable).Rows.Remove(drEventRow)
        Next

        If bolFinal = True Then
            ' The copy goes to WriteXMLData before the destination table is cleared.
            Dim dtTempSmoothen As DataTable = dsFilters.Tables(DestinationTable).Copy
            WriteXMLData(dtTempSmoothen)
            dsFilters.Tables(DestinationTable).Clear()
        End If

        Return bolPassed

    End Function

#End Region

    ''' <summary>
    ''' Aborts the delta thread only if DeltaGetSettings started one; after the connection closes,
    ''' TCPIpSend calls fail and are only logged.
    ''' </summary>
    Public Sub Shutdown()
        If Not IsNothing(DeltaThread) Then DeltaThread.Abort()
        mConn1.Close()
    End Sub

End Class
