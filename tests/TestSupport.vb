' Shared events and one stand-in: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Cards

    Friend ReadOnly SampleFolder As String = FindSamples()

    ''' <summary>
    ''' The one SmartCardReader of the tests: SmartCard's events are Shared, so each instance
    ''' passes on the events of every read, as a program keeps one.
    ''' </summary>
    Friend ReadOnly CardReader As New SmartCardReader

    Private Function FindSamples() As String
        Dim sFolder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until IO.Directory.Exists(IO.Path.Combine(sFolder, "stubs", "cards"))
            sFolder = IO.Path.GetDirectoryName(sFolder.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        ' The library waits InitDelay ms (registry, 10 s when unset) before each reader; Mono keeps
        ' HKEY_LOCAL_MACHINE under MONO_REGISTRY_PATH, here a folder of the tests' own.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", NewFolder())
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DriverCardReader", "InitDelay", "0")
        Return IO.Path.Combine(sFolder, "stubs", "cards")
    End Function

    Private Function NewFolder() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    End Function

    ''' <summary>
    ''' Points the stand-in at a new folder of readers: a sample card's name puts a copy of it in a
    ''' reader of that name, any other name makes an empty reader.
    ''' </summary>
    Friend Function ReaderFolder(ParamArray readers As String()) As String
        Dim sFolder As String = NewFolder()
        For Each sName As String In readers
            Dim sSample As String = IO.Path.Combine(SampleFolder, sName & ".card")
            If IO.File.Exists(sSample) Then
                IO.File.Copy(sSample, IO.Path.Combine(sFolder, sName & ".card"))
            Else
                IO.File.WriteAllText(IO.Path.Combine(sFolder, sName & ".card"), "")
            End If
        Next
        Environment.SetEnvironmentVariable("SCARD_READERS", sFolder)
        Return sFolder
    End Function

    Friend Function Names(ByVal readers As Collection) As String()
        Return readers.Cast(Of String)().ToArray()
    End Function

    ''' <summary>
    ''' The EFs of a card file, by FID.
    ''' </summary>
    Friend Function CardFiles(ByVal sCardFile As String) As Dictionary(Of String, Byte())
        Return IO.File.ReadAllLines(sCardFile).Where(Function(l) l.StartsWith("ef ")) _
            .Select(Function(l) l.Split(" "c)) _
            .ToDictionary(Function(w) w(1), Function(w) Enumerable.Range(0, w(2).Length \ 2).Select(Function(i) Convert.ToByte(w(2).Substring(i * 2, 2), 16)).ToArray())
    End Function

    ''' <summary>
    ''' The records of a download: FID(2) flag(1) LEN(2) DATA, flag 0 data and 1 signature.
    ''' </summary>
    Friend Function Records(ByVal abyDownload As Byte()) As List(Of (Fid As String, Signature As Boolean, Data As Byte()))
        Dim result As New List(Of (Fid As String, Signature As Boolean, Data As Byte()))
        Dim i As Integer = 0
        While i < abyDownload.Length
            Dim iLength As Integer = abyDownload(i + 3) * 256 + abyDownload(i + 4)
            result.Add((abyDownload(i).ToString("X2") & abyDownload(i + 1).ToString("X2"), abyDownload(i + 2) = 1, abyDownload.Skip(i + 5).Take(iLength).ToArray()))
            i += 5 + iLength
        End While
        Return result
    End Function

End Module

''' <summary>
''' Records the events of SmartCardReader, in order, as their name and arguments, and removes its
''' handlers when disposed.
''' </summary>
Friend NotInheritable Class Recorder
    Implements IDisposable

    Private ReadOnly Received As New System.Collections.Concurrent.BlockingCollection(Of Object())
    Friend ReadOnly Seen As New List(Of Object())

    Sub New()
        AddHandler CardReader.ReadUpdateProgress, AddressOf Progress
        AddHandler SmartCardReader.GetCardStatusEvent, AddressOf CardStatus
        AddHandler SmartCardReader.SingleCardDownloadComplete, AddressOf CardDownloaded
        AddHandler SmartCardReader.GetReturnedArray, AddressOf ReturnedArray
        AddHandler SmartCardReader.ReadComplete, AddressOf ReadComplete
        AddHandler SmartCardReader.ReadError, AddressOf ReadError
        AddHandler SmartCardReader.OnDecryptedRtmDataAvailable, AddressOf Decrypted
        AddHandler SmartCardReader.OnRtmDataDecryptionFailed, AddressOf DecryptionFailed
        AddHandler SmartCardReader.OnCardNotFound, AddressOf CardNotFound
        AddHandler SmartCardReader.IncorrectCardDownloadAttempted, AddressOf IncorrectCard
        AddHandler SmartCardReader.AllPossibleCardsDownloaded, AddressOf AllDownloaded
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler CardReader.ReadUpdateProgress, AddressOf Progress
        RemoveHandler SmartCardReader.GetCardStatusEvent, AddressOf CardStatus
        RemoveHandler SmartCardReader.SingleCardDownloadComplete, AddressOf CardDownloaded
        RemoveHandler SmartCardReader.GetReturnedArray, AddressOf ReturnedArray
        RemoveHandler SmartCardReader.ReadComplete, AddressOf ReadComplete
        RemoveHandler SmartCardReader.ReadError, AddressOf ReadError
        RemoveHandler SmartCardReader.OnDecryptedRtmDataAvailable, AddressOf Decrypted
        RemoveHandler SmartCardReader.OnRtmDataDecryptionFailed, AddressOf DecryptionFailed
        RemoveHandler SmartCardReader.OnCardNotFound, AddressOf CardNotFound
        RemoveHandler SmartCardReader.IncorrectCardDownloadAttempted, AddressOf IncorrectCard
        RemoveHandler SmartCardReader.AllPossibleCardsDownloaded, AddressOf AllDownloaded
    End Sub

    Private Sub CardStatus(ByVal sATR As String, ByVal sStatus As String)
        Received.Add({"GetCardStatusEvent", sATR, sStatus})
    End Sub
    Private Sub Progress(ByVal iPercent As Integer, ByVal iFile As Integer, ByVal iFiles As Integer, ByVal iCardType As Integer)
        Received.Add({"ReadUpdateProgress", iPercent, iFile, iFiles, iCardType})
    End Sub
    Private Sub CardDownloaded(ByVal data As Array)
        Received.Add({"SingleCardDownloadComplete", data})
    End Sub
    Private Sub ReturnedArray(ByVal data As Array)
        Received.Add({"GetReturnedArray", data})
    End Sub
    Private Sub ReadComplete(ByVal iComplete As Integer)
        Received.Add({"ReadComplete", iComplete})
    End Sub
    Private Sub ReadError(ByVal e As Exception)
        Received.Add({"ReadError", e})
    End Sub
    Private Sub Decrypted(ByVal data As Array)
        Received.Add({"OnDecryptedRtmDataAvailable", data})
    End Sub
    Private Sub DecryptionFailed(ByVal e As Exception)
        Received.Add({"OnRtmDataDecryptionFailed", e})
    End Sub
    Private Sub CardNotFound()
        Received.Add({"OnCardNotFound"})
    End Sub
    Private Sub IncorrectCard()
        Received.Add({"IncorrectCardDownloadAttempted"})
    End Sub
    Private Sub AllDownloaded()
        Received.Add({"AllPossibleCardsDownloaded"})
    End Sub

    ''' <summary>
    ''' Waits for the next event of one of the names given and returns it; the events before it are
    ''' kept in Seen too.
    ''' </summary>
    Friend Function WaitFor(ParamArray sNames As String()) As Object()
        Return WaitFor(Function(item) sNames.Contains(CStr(item(0))), String.Join(" or ", sNames))
    End Function

    Friend Function WaitFor(ByVal bWanted As Func(Of Object(), Boolean), ByVal sWhat As String, Optional ByVal iSeconds As Integer = 30) As Object()
        Dim item As Object() = Nothing
        Dim dtDeadline As Date = Now.AddSeconds(iSeconds)
        Do
            Assert.True(Received.TryTake(item, CInt(Math.Max(0, (dtDeadline - Now).TotalMilliseconds))), "no " & sWhat & " within " & iSeconds & " s")
            Seen.Add(item)
        Loop Until bWanted(item)
        Return item
    End Function

    ''' <summary>
    ''' The names of the events seen so far, in order.
    ''' </summary>
    Friend Function SeenNames() As String()
        Return Seen.Select(Function(item) CStr(item(0))).ToArray()
    End Function

End Class
