' Shared events and one stand-in: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Cards

    Private ReadOnly SampleFolder As String = FindSamples()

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
        AddHandler SmartCardReader.OnDecryptedRtmDataAvailable, AddressOf Decrypted
        AddHandler SmartCardReader.OnRtmDataDecryptionFailed, AddressOf DecryptionFailed
        AddHandler SmartCardReader.OnCardNotFound, AddressOf CardNotFound
        AddHandler SmartCardReader.IncorrectCardDownloadAttempted, AddressOf IncorrectCard
        AddHandler SmartCardReader.AllPossibleCardsDownloaded, AddressOf AllDownloaded
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler SmartCardReader.OnDecryptedRtmDataAvailable, AddressOf Decrypted
        RemoveHandler SmartCardReader.OnRtmDataDecryptionFailed, AddressOf DecryptionFailed
        RemoveHandler SmartCardReader.OnCardNotFound, AddressOf CardNotFound
        RemoveHandler SmartCardReader.IncorrectCardDownloadAttempted, AddressOf IncorrectCard
        RemoveHandler SmartCardReader.AllPossibleCardsDownloaded, AddressOf AllDownloaded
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
        Dim item As Object() = Nothing
        Do
            Assert.True(Received.TryTake(item, 30000), "no " & String.Join(" or ", sNames) & " within 30 s")
            Seen.Add(item)
        Loop Until sNames.Contains(CStr(item(0)))
        Return item
    End Function

End Class
