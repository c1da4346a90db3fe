Public Class AbortTests

    <Fact>
    Public Sub AbortEndsTheReadLikeAFinishedReadWithCodeZero()
        ReaderFolder("driver1")
        Using events As New Recorder
            CardReader.ReadCard(CardReader.GetCardReaders(0), SmartCardReader.Mode.HideProgressForm)
            events.WaitFor("ReadUpdateProgress")
            CardReader.Abort()

            ' The read may end by itself as Abort disconnects the card; Abort's own events follow.
            Dim returned As Array = CType(events.WaitFor(Function(e) CStr(e(0)) = "GetReturnedArray" AndAlso CType(e(1), Array).Length = 1, "GetReturnedArray of one element")(1), Array)
            Assert.Null(returned.GetValue(0))
            Assert.Equal(New Object() {"ReadComplete", 0}, events.WaitFor(Function(e) True, "ReadComplete"))
            Assert.Equal(New Object() {"AllPossibleCardsDownloaded"}, events.WaitFor(Function(e) True, "AllPossibleCardsDownloaded"))

            ' The read is over: nothing comes after.
            Assert.Throws(Of Sdk.TrueException)(Sub() events.WaitFor(Function(e) True, "any event", 1))
        End Using
    End Sub

End Class
