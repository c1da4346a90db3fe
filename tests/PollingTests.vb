''' <summary>
''' Checks that polling started by GetCardReaders with a nonzero interval reports a card put into
''' and taken out of the "slot" reader, done by filling or emptying its card file. It also checks
''' that status events keep coming after a card read and after an RTM decryption. Status skips
''' events until the card's presence matches.
''' </summary>
Public Class PollingTests

    ''' <summary>
    ''' Takes the next status event whose text contains SCARD_STATE_PRESENT exactly when bPresent is
    ''' True; element 1 is the ATR.
    ''' </summary>
    Private Shared Function Status(ByVal events As Recorder, ByVal bPresent As Boolean) As Object()
        Return events.WaitFor(Function(e) CStr(e(0)) = "GetCardStatusEvent" AndAlso CStr(e(2)).Contains("SCARD_STATE_PRESENT") = bPresent,
                              "a status event with the card " & If(bPresent, "in", "out"))
    End Function

    <Fact>
    Public Sub ReportsACardPutInAndTakenOutAndGoesOnAfterARead()
        Dim sCard As String = IO.Path.Combine(ReaderFolder("slot"), "slot.card")
        Dim sDriverCard As String = IO.File.ReadAllText(IO.Path.Combine(SampleFolder, "driver1.card"))
        Using events As New Recorder
            ' Polling goes on after this test, until a read after GetCardReaders(0) stops it.
            Dim readers As Collection = CardReader.GetCardReaders(100)
            ' An empty card file counts as no card and gives an empty ATR.
            Assert.Equal("", Status(events, False)(1))

            IO.File.WriteAllText(sCard, sDriverCard)
            Assert.Equal("3B 02 14 50 ", Status(events, True)(1))

            IO.File.WriteAllText(sCard, "")
            Assert.Equal("", Status(events, False)(1))

            IO.File.WriteAllText(sCard, sDriverCard)
            CardReader.ReadCard(readers, SmartCardReader.Mode.HideProgressForm)
            events.WaitFor("ReadComplete")
            ' A card-present event after ReadComplete shows polling went on after the read.
            Assert.Equal("3B 02 14 50 ", Status(events, True)(1))

            ' A minimal '87' object: length 1, holding only the padding-content indicator.
            CardReader.GetDecryptedRtmData(readers, SmartCardReader.Mode.HideProgressForm, {&H87, 1, 1})
            events.WaitFor("ReadComplete")
            Assert.Equal("3B 02 14 50 ", Status(events, True)(1))
        End Using
    End Sub

End Class
