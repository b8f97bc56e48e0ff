' Reads a named filter chain from SELRALIO.xml, configures each filter, then runs a background
' loop that passes queued reader events through the filters in order. StartThread queues rows into
' dtPreProcess under a lock on dsSequence, and the loop takes them out under the same lock.
' GetSettings must run first, since it fills arrFilters and starts the worker. The worker runs
' until Shutdown aborts it. Each filter's output table becomes the next filter's input, and a pass
' ends at the first filter that returns False.
Option Strict Off
Option Explicit On 

Imports System.Collections
Imports System.Threading
Imports System.Data
Imports System.Xml


Public Class Sequence

    Dim dbFilters As New Filters

    ''' <summary>
    ''' Filter names in config order; a filter's index is its position in the chain, and the last
    ''' index marks the final filter.
    ''' </summary>
    Public arrFilters As New ArrayList

    Public dsSequence As New DataSet("dsSequence")
    Public dtPreProcess As New DataTable("dtPreProcess")
    Dim SequenceThread As Thread

    ''' <summary>
    ''' Precondition: GetSettings has run, so SequenceThread exists for the Abort call.
    ''' </summary>
    Public Sub Shutdown()
        For i As Integer = 0 To arrFilters.Count - 1
            dbFilters.Shutdown()
        Next

        SequenceThread.Abort()
    End Sub

    Public Sub GetSettings(ByVal strSequenceName As String)

        Dim xmlDoc As New XmlDocument
        xmlDoc.Load("SELRALIO.xml")

        Dim xmlNodes As System.Xml.XmlNodeList
        Dim xmlNode As System.Xml.XmlNode

        xmlNodes = xmlDoc.SelectNodes("/SELRALIOEMS/Sequence")

        Dim strNodeName As String

        Dim i As Integer

        For Each xmlNode In xmlNodes

            ' A sequence is matched by its first attribute, whatever that attribute is called; the
            ' text of each child node is appended as a filter name.
            strNodeName = xmlNode.Attributes(0).Value

            If strNodeName = strSequenceName Then
                For i = 0 To xmlNode.ChildNodes.Count - 1
                    Dim strFilterName As String = xmlNode.ChildNodes(i).InnerText()
                    arrFilters.Add(strFilterName)
                Next
            End If

        Next


        ' Matching is by substring and the first branch wins, so a name containing both
        ' "Duplicate" and "Mask" is set up as a Duplicate filter.
        For i = 0 To arrFilters.Count - 1
            If InStr(arrFilters(i), "Duplicate") > 0 Then
                dbFilters.DuplicateGetSettings(CStr(arrFilters(i)))
            ElseIf InStr(arrFilters(i), "Delta") > 0 Then
                dbFilters.DeltaGetSettings(CStr(arrFilters(i)), i)
            ElseIf InStr(arrFilters(i), "Smoothen") > 0 Then
                dbFilters.SmoothenGetSettings(CStr(arrFilters(i)))
            ElseIf InStr(arrFilters(i), "Mask") > 0 Then
                dbFilters.MaskGetSettings(CStr(arrFilters(i)))
            End If
        Next

        ' The worker starts only after every listed filter has been configured.
        SequenceThread = New Thread(AddressOf InitFilters)
        SequenceThread.Name = "Sequence"
        SequenceThread.Start()


    End Sub

    Public Sub InitFilters()
        Dim i As Integer
        Dim pass As Boolean
        Dim strSourceTable As String
        Dim drDataRows() As DataRow
        Dim drDataRow As DataRow

        ' Runs until Shutdown aborts the thread. An exception is printed and ends only that
        ' pass: the next pass takes the reads that came meanwhile.
        While 1
            Try
                ' StartThread locks only dsSequence, so queuing waits only while rows are handed
                ' over, not during filtering.
                SyncLock dbFilters
                    SyncLock dsSequence
                        ' Select with no arguments snapshots the current rows; removing exactly
                        ' those rows keeps events that arrive later for the next pass.
                        drDataRows = dsSequence.Tables("dtPreProcess").Select

                        dbFilters.AddDataEvents(drDataRows)

                        For Each drDataRow In drDataRows
                            dsSequence.Tables("dtPreProcess").Rows.Remove(drDataRow)
                        Next
                    End SyncLock

                    'We only pass the new data rows to the first filter
                    strSourceTable = "dtTempTable"
                    pass = False

                    'Next filter
                    For i = 0 To arrFilters.Count - 1

                        ' Say the filters are Duplicate, Mask, Smoothen. Duplicate reads
                        ' dtTempTable, Mask reads dtDuplicateTable, and Smoothen reads dtMaskTable
                        ' and gets True as its last-filter flag. A Delta entry leaves
                        ' strSourceTable unchanged.
                        If InStr(arrFilters(i), "Duplicate") > 0 Then
                            pass = dbFilters.DuplicateFilterProcess(strSourceTable, i = arrFilters.Count - 1)
                            strSourceTable = "dtDuplicateTable"

                            If pass = False Then
                                Exit For
                            End If
                        ElseIf InStr(arrFilters(i), "Mask") > 0 Then
                            pass = dbFilters.MaskFilterProcess(strSourceTable, i = arrFilters.Count - 1)
                            strSourceTable = "dtMaskTable"

                            If pass = False Then
                                Exit For
                            End If
                        ElseIf InStr(arrFilters(i), "Delta") > 0 Then

                        ElseIf InStr(arrFilters(i), "Smoothen") > 0 Then
                            pass = dbFilters.SmoothenFilterProcess(strSourceTable, "dtSmoothenTable", i = arrFilters.Count - 1)
                            strSourceTable = "dtSmoothenTable"

                            If pass = False Then
                                Exit For
                            End If
                        End If

                    Next
                End SyncLock
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try

            Thread.Sleep(50)
        End While
    End Sub

    Public Sub StartThread(ByVal drReaderEvents() As DataRow)
        Dim drReaderEvent As DataRow

        For Each drReaderEvent In drReaderEvents
            Console.WriteLine("Sequence start thread : " & drReaderEvent(0) & " " & drReaderEvent(1))

            dtPreProcess.NewRow()
            SyncLock dsSequence
                ' Copies the first four fields of each event into ReaderID, EventData, Timestamp
                ' and Antenna, in that order. This happens under the dsSequence lock that
                ' InitFilters also takes.
                dtPreProcess.Rows.Add(New Object() {drReaderEvent(0), drReaderEvent(1), drReaderEvent(2), drReaderEvent(3)})
            End SyncLock
        Next

    End Sub

    Sub New()
        ' Only Timestamp is typed as DateTime; the other columns use the default String type.
        ' Adding the table to dsSequence lets InitFilters find it by name.
        dtPreProcess.Columns.Add("ReaderID")
        dtPreProcess.Columns.Add("EventData")
        dtPreProcess.Columns.Add("Timestamp", System.Type.GetType("System.DateTime"))
        dtPreProcess.Columns.Add("Antenna")

        dsSequence.Tables.Add(dtPreProcess)
    End Sub

End Class
