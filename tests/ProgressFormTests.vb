Public Class ProgressFormTests

    ''' <summary>
    ''' A read with the progress form, the message loop run meanwhile as a program does: the form is
    ''' open while the card is read and closed by the end, also when the read ends at once.
    ''' </summary>
    <Theory>
    <InlineData("driver1")>
    <InlineData(Nothing)>
    Public Sub ShowsTheFormUntilTheReadEnds(ByVal sReader As String)
        If sReader Is Nothing Then ReaderFolder() Else ReaderFolder(sReader)
        Dim finished As New Threading.ManualResetEvent(False)
        Dim handler As SmartCardReader.ReadCompleteEventHandler = Sub(iComplete) finished.Set()
        AddHandler SmartCardReader.ReadComplete, handler
        Try
            CardReader.ReadCard(CardReader.GetCardReaders(0), SmartCardReader.Mode.ShowProgressForm, bTopMost:=True)
            ' Open in both cases: only this thread's message loop closes it.
            Assert.Equal(1, Application.OpenForms.Count)
            Dim dtDeadline As Date = Now.AddSeconds(30)
            Do Until finished.WaitOne(10)
                Application.DoEvents()
                Assert.True(Now < dtDeadline, "no ReadComplete within 30 s")
            Loop
            Application.DoEvents()
            Assert.Equal(0, Application.OpenForms.Count)

            ' A read without the form then ends with no message loop: the closed form is left alone.
            finished.Reset()
            CardReader.ReadCard(CardReader.GetCardReaders(0), SmartCardReader.Mode.HideProgressForm)
            Assert.True(finished.WaitOne(30000), "no ReadComplete within 30 s")
        Finally
            RemoveHandler SmartCardReader.ReadComplete, handler
        End Try
    End Sub

End Class
