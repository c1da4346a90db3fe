''' <summary>
''' Checks card downloads through the shared CardReader against stub cards copied into a fresh
''' reader folder: the order of events, the layout of the returned bytes, single-file reads, refused
''' card types, a file missing from the card and a second ReadCard while one runs. Most tests go
''' through Download, which starts a read of every reader, waits for ReadComplete and hands back the
''' bytes of GetReturnedArray. Those bytes are split with Records and compared with CardFiles of the
''' same card file. The Recorder must exist before the read starts, or early events are lost.
''' </summary>
Public Class DownloadTests

    ''' <summary>
    ''' Files whose data record comes with no signature record; every other file is followed by its
    ''' signature.
    ''' </summary>
    Private Shared ReadOnly Unsigned As String() = {"0002", "0005", "C100", "C108"}
    ''' <summary>
    ''' Fifteen FIDs in read order; the workshop list differs only in the seventh, 050A in place of
    ''' 0521.
    ''' </summary>
    Private Const DriverFiles As String = "0002 0005 0501 C100 C108 0520 0521 0502 0503 0504 0505 0506 0507 0508 0522"
    Private Const WorkshopFiles As String = "0002 0005 0501 C100 C108 0520 050A 0502 0503 0504 0505 0506 0507 0508 0522"

    ''' <summary>
    ''' Reads the readers of the folder with every allow flag on but sRefused's, waits for
    ''' ReadComplete and returns what GetReturnedArray gave.
    ''' </summary>
    Private Shared Function Download(ByVal events As Recorder, Optional ByVal bGen2 As Boolean = False,
                                     Optional ByVal iFileID As Integer = 0, Optional ByVal sRefused As String = "") As Byte()
        ' Each allow flag is True unless sRefused names that type, so the default "" allows all
        ' four card types.
        CardReader.ReadCard(CardReader.GetCardReaders(0), SmartCardReader.Mode.HideProgressForm, iFileID:=iFileID,
                        allowDriverCard:=sRefused <> "driver", allowWorkshopCard:=sRefused <> "workshop",
                        allowCompanyCard:=sRefused <> "company", allowControlCard:=sRefused <> "control", gen2Card:=bGen2)
        ' Code 1 is required even when the card is refused or a file fails, so a ReadComplete of
        ' 0, as after Abort, fails here.
        Assert.Equal(1, events.WaitFor("ReadComplete")(1))
        ' Single fails the test if GetReturnedArray came zero times or more than once before
        ' ReadComplete.
        Return CType(events.Seen.Single(Function(e) CStr(e(0)) = "GetReturnedArray")(1), Byte())
    End Function

    <Theory>
    <InlineData("driver1", False, DriverFiles)>
    <InlineData("workshop1", False, WorkshopFiles)>
    <InlineData("company1", False, "0002 0005 0501 C100 C108 050D")>
    <InlineData("control1", False, "0002 0005 0501 C100 C108 050C")>
    <InlineData("driver2", True, DriverFiles)>
    <InlineData("workshop2", True, WorkshopFiles)>
    Public Sub DownloadsEveryFileOfTheCardInOrder(ByVal sReader As String, ByVal bGen2 As Boolean, ByVal sFiles As String)
        Dim sCard As String = IO.Path.Combine(ReaderFolder(sReader), sReader & ".card")
        Dim card As Dictionary(Of String, Byte()) = CardFiles(sCard)
        Dim asFiles As String() = sFiles.Split(" "c)
        Using events As New Recorder
            ' Unix seconds taken just before and after the read bound the time the read writes
            ' into EF 050E.
            Dim lStart As Long = DateDiff("s", #1/1/1970#, Date.UtcNow)
            Dim abyDownload As Byte() = Download(events, bGen2)
            Dim lEnd As Long = DateDiff("s", #1/1/1970#, Date.UtcNow)

            ' Exactly one ReadUpdateProgress per file, with no other event between them.
            Assert.Equal(Enumerable.Repeat("ReadUpdateProgress", asFiles.Length).Concat({"SingleCardDownloadComplete", "AllPossibleCardsDownloaded", "GetReturnedArray", "ReadComplete"}), events.SeenNames())
            ' The last progress event is at index n-1, and its percent must be 100.
            Assert.Equal(100, events.Seen(asFiles.Length - 1)(1))
            ' Index n is SingleCardDownloadComplete, whose bytes must equal the returned array.
            Assert.Equal(abyDownload, CType(events.Seen(asFiles.Length)(1), Byte()))

            ' Each file's data as on the card, each signed file followed by its own signature.
            Dim downloaded = Records(abyDownload)
            ' For the driver list this expects 0002 data, 0005 data, 0501 data, 0501 signature,
            ' C100 data, C108 data, 0520 data, 0520 signature, and so on.
            Assert.Equal(asFiles.SelectMany(Function(f) If(Unsigned.Contains(f), {f & " data"}, {f & " data", f & " signature"})),
                         downloaded.Select(Function(r) r.Fid & If(r.Signature, " signature", " data")))
            For Each record In downloaded.Where(Function(r) Not r.Signature)
                Assert.Equal(card(record.Fid), record.Data)
            Next
            Dim signatures = downloaded.Where(Function(r) r.Signature).Select(Function(r) Convert.ToBase64String(r.Data)).ToList()
            Assert.All(downloaded.Where(Function(r) r.Signature), Sub(r) Assert.Equal(128, r.Data.Length))
            ' Equal base-64 strings would mean two files got the same signature.
            Assert.Equal(signatures.Count, signatures.Distinct().Count())

            ' A driver card holds the download time afterwards: seconds since 1970 UTC in EF 050E.
            If card.ContainsKey("050E") Then
                ' The card file is read again, since the download writes 050E; the bytes fold
                ' big-endian, so 00 00 01 00 gives 256.
                Dim lWritten As Long = CardFiles(sCard)("050E").Aggregate(0L, Function(n, b) n * 256 + b)
                Assert.InRange(lWritten, lStart, lEnd)
            End If
        End Using
    End Sub

    <Fact>
    Public Sub ReadsAFileOfExactlyTwo255BytePasses()
        ' Activity length 01FA (506): EF 0504 holds 4 + 506 = 510 bytes.
        Dim sCard As String = IO.Path.Combine(ReaderFolder("driver1"), "driver1.card")
        ' The 0501 line's characters 18 to 21, after "ef 0501 " and five data bytes, become 01FA;
        ' EF 0504 gets bytes counting 00 to FF, then 00 to FD.
        IO.File.WriteAllLines(sCard, IO.File.ReadAllLines(sCard).Select(Function(l) If(l.StartsWith("ef 0501"), l.Substring(0, 18) & "01FA" & l.Substring(22),
            If(l.StartsWith("ef 0504"), "ef 0504 " & String.Concat(Enumerable.Range(0, 510).Select(Function(i) (i Mod 256).ToString("X2"))), l))))
        Using events As New Recorder
            Dim downloaded = Records(Download(events))
            ' All 510 bytes must come back in one data record.
            Assert.Equal(CardFiles(sCard)("0504"), downloaded.Single(Function(r) r.Fid = "0504" AndAlso Not r.Signature).Data)
        End Using
    End Sub

    <Fact>
    Public Sub StartsNoSecondReadWhileOneRuns()
        ReaderFolder("driver1")
        Using events As New Recorder
            Dim readers As Collection = CardReader.GetCardReaders(0)
            CardReader.ReadCard(readers, SmartCardReader.Mode.HideProgressForm)
            ' Asked while the first read still runs; the fifteen progress events asserted below
            ' are those of the whole driver read.
            CardReader.ReadCard(readers, SmartCardReader.Mode.HideProgressForm, iFileID:=&H50E)
            events.WaitFor("ReadComplete")
            Assert.Equal(Enumerable.Repeat("ReadUpdateProgress", 15).Concat({"SingleCardDownloadComplete", "AllPossibleCardsDownloaded", "GetReturnedArray", "ReadComplete"}), events.SeenNames())
            ' Two quiet seconds show the second call was not kept to run after the first.
            Assert.Throws(Of Sdk.TrueException)(Sub() events.WaitFor(Function(e) True, "any event", 2))
        End Using
    End Sub

    <Theory>
    <InlineData("driver1", &H50E, "050E", False)>
    <InlineData("company1", &H520, "0520", True)>
    Public Sub ReadsOneFileByItsID(ByVal sReader As String, ByVal iFileID As Integer, ByVal sFid As String, ByVal bSigned As Boolean)
        Dim card As Dictionary(Of String, Byte()) = CardFiles(IO.Path.Combine(ReaderFolder(sReader), sReader & ".card"))
        Using events As New Recorder
            Dim downloaded = Records(Download(events, iFileID:=iFileID))
            ' A signed file gives its data record and then its signature record; 050E comes with
            ' no signature.
            Assert.Equal(If(bSigned, {sFid & " False", sFid & " True"}, {sFid & " False"}), downloaded.Select(Function(r) r.Fid & " " & r.Signature))
            Assert.Equal(card(sFid), downloaded(0).Data)
            ' One file read gives one progress event.
            Assert.Single(events.SeenNames(), "ReadUpdateProgress")
        End Using
    End Sub

    <Theory>
    <InlineData("driver1", "driver")>
    <InlineData("workshop1", "workshop")>
    <InlineData("company1", "company")>
    <InlineData("control1", "control")>
    Public Sub RefusesACardTypeWhoseFlagIsOff(ByVal sReader As String, ByVal sRefused As String)
        ReaderFolder(sReader)
        Using events As New Recorder
            ' A refused card yields a one-element array and no progress events.
            Assert.Equal(1, Download(events, sRefused:=sRefused).Length)
            Assert.Equal({"IncorrectCardDownloadAttempted", "GetReturnedArray", "ReadComplete"}, events.SeenNames())
        End Using
    End Sub

    <Fact>
    Public Sub ReportsAReadErrorForAFileTheCardLacks()
        Dim sCard As String = IO.Path.Combine(ReaderFolder("driver1"), "driver1.card")
        ' With the "ef 0507" line gone, the card has no EF 0507.
        IO.File.WriteAllLines(sCard, IO.File.ReadAllLines(sCard).Where(Function(l) Not l.StartsWith("ef 0507")))
        Using events As New Recorder
            Download(events)
            ' The twelve files before 0507 are read, then the read stops.
            Assert.Equal(Enumerable.Repeat("ReadUpdateProgress", 12).Concat({"ReadError", "GetReturnedArray", "ReadComplete"}), events.SeenNames())
        End Using
    End Sub

End Class
