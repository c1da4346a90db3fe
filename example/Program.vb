' Example: drives SmartCardReader as a caller would.
'   list       prints the readers
'   rtm HEX    decrypts the bytes HEX (a DSRC message) on the card(s) and prints the plain bytes,
'              or the event that came instead
Module Program

    Private ReadOnly Finished As New Threading.ManualResetEvent(False)
    Private iOutcomes As Integer

    Function Main(ByVal args As String()) As Integer
        Dim reader As New SmartCardReader
        Dim readers As Collection = reader.GetCardReaders(0)

        Select Case If(args.Length > 0, args(0), "")
            Case "list"
                For Each name As String In readers
                    Console.WriteLine(name)
                Next
            Case "rtm"
                AddHandler SmartCardReader.OnDecryptedRtmDataAvailable, Sub(data As Array) Outcome("OnDecryptedRtmDataAvailable " & BitConverter.ToString(CType(data, Byte())).Replace("-", " "))
                AddHandler SmartCardReader.IncorrectCardDownloadAttempted, Sub() Outcome("IncorrectCardDownloadAttempted")
                AddHandler SmartCardReader.OnCardNotFound, Sub() Outcome("OnCardNotFound")
                AddHandler SmartCardReader.OnRtmDataDecryptionFailed, Sub(e As Exception) Outcome("OnRtmDataDecryptionFailed " & e.Message, True)
                AddHandler SmartCardReader.AllPossibleCardsDownloaded, Sub() Outcome("AllPossibleCardsDownloaded", True)
                iOutcomes = readers.Count
                reader.GetDecryptedRtmData(readers, SmartCardReader.Mode.HideProgressForm, HexToBytes(If(args.Length > 1, args(1), "")))
                Finished.WaitOne(60000)
            Case Else
                Console.WriteLine("usage: Example list | rtm HEX")
                Return 2
        End Select
        Return 0
    End Function

    ' Each reader gives one outcome; a failure or AllPossibleCardsDownloaded ends the run.
    Private Sub Outcome(ByVal sEvent As String, Optional ByVal bLast As Boolean = False)
        Console.WriteLine(sEvent)
        If bLast OrElse Threading.Interlocked.Decrement(iOutcomes) = 0 Then Finished.Set()
    End Sub

    Private Function HexToBytes(ByVal sHex As String) As Byte()
        sHex = sHex.Replace(" ", "")
        Dim abyData(sHex.Length \ 2 - 1) As Byte
        For i As Integer = 0 To abyData.Length - 1
            abyData(i) = Convert.ToByte(sHex.Substring(i * 2, 2), 16)
        Next
        Return abyData
    End Function

End Module
