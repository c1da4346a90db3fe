Public Class ReaderListTests

    <Fact>
    Public Sub GetCardReadersListsTheReadersOfTheFolder()
        ReaderFolder("driver1", "slot")
        Assert.Equal({"driver1", "slot"}, Names(CardReader.GetCardReaders(0)))

        ReaderFolder()
        Assert.Empty(CardReader.GetCardReaders(0))
    End Sub

End Class

Public Class RtmTests

    ' The key line of stubs/cards/workshop2.card.
    Private Shared ReadOnly Key As Byte() = {&HF, &H1E, &H2D, &H3C, &H4B, &H5A, &H69, &H78}
    Private Shared ReadOnly Plain As Byte() = {&H10, &H20, &H30, &H40, &H50, &H60, &H70, &H80, &H90, &HA0}

    ''' <summary>
    ''' A DSRC message: a '87' object whose payload, after the padding-content indicator, is Plain
    ''' XORed with the card's key; an '8E' object follows it.
    ''' </summary>
    Private Shared Function Message() As Byte()
        Dim abyMessage As New List(Of Byte) From {&H87, CByte(Plain.Length + 1), 1}
        abyMessage.AddRange(Plain.Select(Function(b, i) CByte(b Xor Key(i Mod Key.Length))))
        abyMessage.AddRange({&H8E, 2, &HAA, &HBB})
        Return abyMessage.ToArray()
    End Function

    Private Shared Function Decrypt(ByVal sReader As String, ByVal abyMessage As Byte()) As Object()
        Using events As New Recorder
            ReaderFolder(sReader)
            CardReader.GetDecryptedRtmData(CardReader.GetCardReaders(0), SmartCardReader.Mode.HideProgressForm, abyMessage)
            Dim result As Object() = events.WaitFor("OnDecryptedRtmDataAvailable", "OnRtmDataDecryptionFailed", "OnCardNotFound", "IncorrectCardDownloadAttempted")
            ' The decryption is over at ReadComplete; the next call is taken only then.
            events.WaitFor("ReadComplete")
            Return result
        End Using
    End Function

    <Fact>
    Public Sub DecryptsOnAGeneration2WorkshopCard()
        Dim result As Object() = Decrypt("workshop2", Message())
        Assert.Equal("OnDecryptedRtmDataAvailable", result(0))
        Assert.Equal(Plain, CType(result(1), Byte()))
    End Sub

    <Theory>
    <InlineData("driver2", True, "IncorrectCardDownloadAttempted")>
    <InlineData("slot", True, "OnCardNotFound")>
    <InlineData("workshop2", False, "OnRtmDataDecryptionFailed")>
    Public Sub RefusesWhatItCannotDecrypt(ByVal sReader As String, ByVal bWith87 As Boolean, ByVal sEvent As String)
        ' Without the '87' object the card answers 6A 80.
        Dim abyMessage As Byte() = If(bWith87, Message(), Message().Skip(Plain.Length + 3).ToArray())
        Assert.Equal(sEvent, Decrypt(sReader, abyMessage)(0))
    End Sub

End Class
