' Example: drives SmartCardReader as a caller would.
'   list [SECONDS]
'              prints the readers; with SECONDS, polls them every second for that long and prints
'              each status event
'   rtm HEX    decrypts the bytes HEX (a DSRC message) on the card(s) and prints the plain bytes,
'              or the event that came instead
'   read [gen2] [progress] [FILEID]
'              downloads each card (or only the file FILEID, in hex), prints the events, writes
'              the bytes to READER.ddd and prints their records; progress shows the progress form
Module Program

    Private ReadOnly Finished As New Threading.ManualResetEvent(False)

    Function Main(ByVal args As String()) As Integer
        Dim reader As New SmartCardReader
        Dim readers As Collection = reader.GetCardReaders(0)

        Select Case If(args.Length > 0, args(0), "")
            Case "list"
                For Each name As String In readers
                    Console.WriteLine(name)
                Next
                If args.Length > 1 Then
                    AddHandler SmartCardReader.GetCardStatusEvent, Sub(sATR, sStatus) Console.WriteLine(Now.ToString("HH:mm:ss") & " ATR [" & sATR & "] " & sStatus.Replace(vbCrLf, " "))
                    reader.GetCardReaders(1000)
                    Threading.Thread.Sleep(CInt(args(1)) * 1000)
                End If
            Case "rtm"
                AddHandler SmartCardReader.OnDecryptedRtmDataAvailable, Sub(data As Array) Console.WriteLine("OnDecryptedRtmDataAvailable " & BitConverter.ToString(CType(data, Byte())).Replace("-", " "))
                AddHandler SmartCardReader.IncorrectCardDownloadAttempted, Sub() Console.WriteLine("IncorrectCardDownloadAttempted")
                AddHandler SmartCardReader.OnCardNotFound, Sub() Console.WriteLine("OnCardNotFound")
                AddHandler SmartCardReader.OnRtmDataDecryptionFailed, Sub(e As Exception) Console.WriteLine("OnRtmDataDecryptionFailed " & e.Message)
                AddHandler SmartCardReader.ReadComplete, Sub() Finished.Set()
                reader.GetDecryptedRtmData(readers, SmartCardReader.Mode.HideProgressForm, HexToBytes(If(args.Length > 1, args(1), "")))
                Finished.WaitOne(60000)
            Case "read"
                AddHandler reader.ReadUpdateProgress, Sub(iPercent, iFile, iFiles, iType) Console.WriteLine("ReadUpdateProgress " & iPercent & "% file " & iFile & " of " & iFiles & ", card type " & iType)
                AddHandler SmartCardReader.SingleCardDownloadComplete, Sub(data As Array) Console.WriteLine("SingleCardDownloadComplete " & data.Length & " bytes")
                AddHandler SmartCardReader.GetReturnedArray, Sub(data As Array) Console.WriteLine("GetReturnedArray " & data.Length & " elements")
                AddHandler SmartCardReader.GetReturnedArray, Sub(data As Array) abyReturned = CType(data, Byte())
                AddHandler SmartCardReader.ReadComplete, Sub(iComplete) Console.WriteLine("ReadComplete " & iComplete)
                AddHandler SmartCardReader.AllPossibleCardsDownloaded, Sub() Console.WriteLine("AllPossibleCardsDownloaded")
                AddHandler SmartCardReader.IncorrectCardDownloadAttempted, Sub() Failed("IncorrectCardDownloadAttempted")
                AddHandler SmartCardReader.ReadError, Sub(e As Exception) Failed("ReadError " & e.Message)
                ' Added last, so that every event line is printed before the main thread goes on.
                AddHandler SmartCardReader.ReadComplete, Sub() Finished.Set()
                Dim sFileID As String = args.Skip(1).FirstOrDefault(Function(a) a <> "gen2" AndAlso a <> "progress")
                Dim iFileID As Integer = If(sFileID Is Nothing, 0, Convert.ToInt32(sFileID, 16))
                Dim bProgress As Boolean = args.Contains("progress")
                For Each sReaderName As String In readers
                    Console.WriteLine("-- " & sReaderName)
                    Finished.Reset()
                    bFailed = False
                    ' One reader at a time, so that the bytes that come belong to that reader.
                    Dim colOne As New Collection
                    colOne.Add(sReaderName)
                    reader.ReadCard(colOne, If(bProgress, SmartCardReader.Mode.ShowProgressForm, SmartCardReader.Mode.HideProgressForm),
                                    iFileID:=iFileID, bTopMost:=bProgress, gen2Card:=args.Contains("gen2"))
                    ' The form is updated through Invoke: its thread runs the message loop until ReadComplete.
                    If bProgress Then
                        Do Until Finished.WaitOne(10)
                            Application.DoEvents()
                        Loop
                    Else
                        Finished.WaitOne(120000)
                    End If
                    If Not bFailed AndAlso abyReturned.Length > 1 Then CardDownloaded(sReaderName, abyReturned)
                Next
            Case Else
                Console.WriteLine("usage: Example list [SECONDS] | rtm HEX | read [gen2] [progress] [FILEID]")
                Return 2
        End Select
        Return 0
    End Function

    Private abyReturned As Byte()
    Private bFailed As Boolean

    ' read: an event that means nothing was downloaded.
    Private Sub Failed(ByVal sEvent As String)
        Console.WriteLine(sEvent)
        bFailed = True
    End Sub

    ' Writes the card's bytes to READER.ddd and prints each record: FID(2) flag(1) LEN(2) DATA.
    Private Sub CardDownloaded(ByVal sReaderName As String, ByVal abyData As Byte())
        Console.WriteLine(abyData.Length & " bytes written to " & sReaderName & ".ddd")
        IO.File.WriteAllBytes(sReaderName & ".ddd", abyData)
        Dim i As Integer = 0
        While i + 5 <= abyData.Length
            Dim iLength As Integer = abyData(i + 3) * 256 + abyData(i + 4)
            Console.WriteLine("  " & abyData(i).ToString("X2") & abyData(i + 1).ToString("X2") & If(abyData(i + 2) = 0, " data ", " signature ") & iLength)
            i += 5 + iLength
        End While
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
