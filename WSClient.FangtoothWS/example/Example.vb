' Example of the configuration service client: reads the raw event log path, adds a Mask filter
' and a sequence using it, reads the sequence back, and prints each answer's XML.
'   mono WSClientExample.exe URL USER PASSWORD
Public Module Example
    Public Sub Main(ByVal args() As String)
        If args.Length < 3 Then
            Console.WriteLine("usage: WSClientExample URL USER PASSWORD")
            Environment.Exit(1)
        End If
        Dim api As New WSClient.FangtoothWS.API
        api.Url = args(0)
        Dim user As String = args(1)
        Dim password As String = args(2)
        Console.WriteLine(api.GetRawEventLogFilePath(user, password).OuterXml)
        Console.WriteLine(api.SetCreateMaskFilterSettings("Add", "MaskExample", "E200,3000", user, password).OuterXml)
        Console.WriteLine(api.SetCreateSequenceSettings("Add", "SequenceExample", "MaskExample", user, password).OuterXml)
        Console.WriteLine(api.GetSequenceSettings("SequenceExample", user, password).OuterXml)
    End Sub
End Module
