''' <summary>
''' Wraps two SmartCard instances: clsSM runs card reads and RTM data decryption on a background
''' thread, and clsSmart answers the reader-status checks made by a polling timer. GetCardReaders
''' lists PC/SC readers through SCardListReadersA, keeps them for polling and starts the timer.
''' ReadCard and GetDecryptedRtmData stop polling, copy their arguments into clsSM under a lock on
''' it and start one worker, which is refused while bReading is set. Events from clsSM are raised
''' again as this class's events, and progress also drives an optional progress form through Invoke.
''' A finished read closes the form, restarts polling and clears bReading.
''' </summary>
Public Class SmartCardReader

  ''' <summary>
  ''' Runs every read and decryption and is also the lock object that guards bReading and t.
  ''' </summary>
  Private WithEvents clsSM As SmartCard = New SmartCard
  ''' <summary>
  ''' A separate instance used only by GetCardStatus, so status polling does not go through clsSM.
  ''' </summary>
  Private WithEvents clsSmart As SmartCard = New SmartCard
  ''' <summary>
  ''' Its Elapsed handler runs on a thread-pool thread and repeats every interval until the timer is
  ''' stopped.
  ''' </summary>
  Private WithEvents TmrPollSCReader As New System.Timers.Timer
  Private colCardReaders As Collection
  Private sStatus As String
  Private sATR As String
  ''' <summary>
  ''' The last interval given to GetCardReaders; each finished read restarts polling with it, and 0
  ''' leaves the timer off.
  ''' </summary>
  Private intInterval As Integer
  Private abyReturnedArray As Array
  ''' <summary>
  ''' SetupProgressForm replaces this on each read that shows a form. The form belongs to the thread
  ''' that called ReadCard, which is why updates from the worker go through Invoke.
  ''' </summary>
  Private WithEvents objForm As Form = New Form
  Private WithEvents objLabel As Label = New Label
  Private WithEvents objProgressBar As ProgressBar = New ProgressBar

  REM Added for multithreading
  Public iLogType As Integer
  ''' <summary>
  ''' ReadCard copies iLogType, sErrorFilePath and sErrorFileName into clsSM when a read starts, so
  ''' a change made during a read reaches only the next one.
  ''' </summary>
  Public sErrorFilePath As String
  Public sErrorFileName As String
  Public sCustomerID As String
  Private t As Threading.Thread
  ''' <summary>
  ''' True from the start of a read or decryption until its ReadComplete or Abort.
  ''' </summary>
  Private bReading As Boolean

  REM Delegates
  Private Delegate Sub ReadCompleteDelegate(ByVal iComplete As Integer)
  ''' <summary>
  ''' These signatures match UpdateProgressForm and CloseForm, because Control.Invoke passes its
  ''' Object array to the target as arguments.
  ''' </summary>
  Private Delegate Sub UpdateProgressDelegate(ByVal iPercentageComplete As Integer, _
                                              ByVal iCurrentFile As Integer, _
                                              ByVal iFilesToRead As Integer, _
                                              ByVal iCardType As Integer)

  REM Enumerration
  Public Enum Mode
    ''' <summary>
    ''' ReadCard compares its integer iMode with these values, so 0 shows the progress form and any
    ''' other value shows none.
    ''' </summary>
    ShowProgressForm = 0
    HideProgressForm = 1
  End Enum

  REM Events
  Public Shared Event GetCardStatusEvent(ByVal sATR As String, _
                                         ByVal sStatus As String)

  ''' <summary>
  ''' Shared events reach handlers attached to the class, so a subscriber hears them from every
  ''' instance; ReadUpdateProgress is the only per-instance event.
  ''' </summary>
  Public Shared Event ReadError(ByVal e As Exception)
  Public Shared Event ReadComplete(ByVal iReadComplete As Integer)
  Public Shared Event GetReturnedArray(ByVal ReturnedArray As Array)

  Public Event ReadUpdateProgress(ByVal iPercentageComplete As Integer,
                                  ByVal iCurrentFile As Integer,
                                  ByVal iFilesToRead As Integer,
                                  ByVal iCardType As Integer)

  Public Shared Event IncorrectCardDownloadAttempted()
  Public Shared Event SingleCardDownloadComplete(ByVal abySave As Array)
  Public Shared Event AllPossibleCardsDownloaded()
  Public Shared Event ProblemReadingCard()


  REM RTM Decrypted data event
  Public Shared Event OnDecryptedRtmDataAvailable(ByVal abyDecryptedData As Array)
  Public Shared Event OnRtmDataDecryptionFailed(ByVal e As Exception)
  Public Shared Event OnCardNotFound()

  ''' <summary>
  ''' Ends the card transaction, closes the form, aborts the worker if one was started and clears
  ''' the flag so a new read may start. It raises the same three events whether or not a read was
  ''' running.
  ''' </summary>
  Public Sub Abort()

    clsSM.EndTransaction()
    objForm.Close()
    If t IsNot Nothing Then t.Abort()
    bReading = False
    clsSM.ClearDownloadByteArray()

    'Return empty array to the user
    Dim abyArray(0) As Array
    RaiseEvent GetReturnedArray(abyArray)
    RaiseEvent ReadComplete(0)
    RaiseEvent AllPossibleCardsDownloaded()

  End Sub
  Private Sub UpdateProgress(ByVal iPercentageComplete As Integer, _
                              ByVal iCurrentFile As Integer, _
                              ByVal iFilesToRead As Integer, _
                              ByVal iCardType As Integer)

    ' Skips the update once the form has been closed and its bar disposed with it.
    If objProgressBar IsNot Nothing AndAlso Not objProgressBar.IsDisposed Then

      'Check for multiple threads and get ready to accept calls from different process
      If objProgressBar.InvokeRequired Then
        ' Only calls from a thread other than the bar's owner, such as the worker raising
        ' progress, are forwarded. Invoke blocks until the UI thread has set the value.
        objProgressBar.Invoke( _
          New UpdateProgressDelegate(AddressOf UpdateProgressForm), _
          New Object() {iPercentageComplete, _
                        iCurrentFile, _
                        iFilesToRead, _
                        iCardType})
      End If

    End If

  End Sub

  Private Sub CloseProgressForm(ByVal iComplete As Integer)

    If objForm IsNot Nothing AndAlso Not objForm.IsDisposed Then

      'Check for multiple threads and get ready to accept calls from different process
      If objForm.InvokeRequired Then
        ' Invoke waits for the form's thread to close the form, so completion handling continues
        ' only after the form is gone.
        objForm.Invoke( _
          New ReadCompleteDelegate(AddressOf CloseForm), _
          New Object() {iComplete})
      End If

    End If

  End Sub
  Private Sub CloseForm(ByVal icomplete As Integer)
    objForm.Close()
  End Sub
  Private Sub UpdateProgressForm(ByVal iPercentageComplete As Integer, _
                                 ByVal iCurrentFile As Integer, _
                                 ByVal iFilesToRead As Integer, _
                                 ByVal iCardType As Integer)

    If objLabel IsNot Nothing Then
      ' The bar keeps the default 0 to 100 range, so a percentage maps onto it directly; a value
      ' outside that range makes the setter throw.
      objProgressBar.Value = iPercentageComplete
    End If

  End Sub
  Private Function GetCardStatus(ByVal sReaderName As String, _
                                 ByRef sStatus As String, _
                                 ByVal CardIn As Boolean, _
                                 ByRef sATR As String) As Boolean

    Dim bRetVal As Boolean

    ' Returns True only when clsSmart.GetCardStatus does; sStatus and sATR come back by reference
    ' from that call.
    If clsSmart.GetCardStatus(sReaderName, sStatus, CardIn, sATR) Then
      bRetVal = True
    End If

    GetCardStatus = bRetVal

  End Function
  Public Function GetCardReaders(ByVal Interval As Integer) As Collection

    colCardReaders = New Collection

    Try

      Dim intReturnVal As Integer
      ' The buffer starts as READER_BUFFER_SIZE NUL characters, and its length is passed as the
      ' room the call may fill.
      Dim strReaderNames As New String(Chr(0), READER_BUFFER_SIZE)
      Dim intBufferLen As Integer = Len(strReaderNames)
      Dim intMode As Integer = SCARD_SCOPE_USER
      Dim stspMem As String = Nothing
      Dim strSplitArray() As String

      ' User scope with no reader groups lists all readers; a result of 0 means success.
      intReturnVal = SCardListReadersA(intMode, stspMem, strReaderNames, intBufferLen)

      ' The reply is a multi-string of NUL-terminated names followed by padding. For example,
      ' "R1\0R2\0\0\0" splits into R1, R2 and empty strings; the check below drops the empty ones,
      ' so two readers are added.
      strSplitArray = strReaderNames.Split(Chr(0))

      If intReturnVal = 0 Then

        For Each strReader In strSplitArray

          If strReader.Trim.Length <> 0 Then
            colCardReaders.Add(strReader)
          End If

        Next

        Return colCardReaders

      End If


    Catch ex As Exception
    Finally
      ' This runs on success, failure or exception, so polling starts even when no reader was
      ' found; the timer then loops over an empty collection and raises nothing.
      TimerStart(Interval)
    End Try

    ' Reached on a non-zero result or an exception, and returns the empty collection created
    ' above.
    Return colCardReaders

  End Function

  Public Sub GetDecryptedRtmData(ByVal colCardReaderNames As Collection,
                                 ByVal iMode As Integer,
                                 ByRef encryptedData As Byte())
    Try
      Trace.WriteLine("ENTRY : GetDecryptedRtmData")
      Trace.WriteLine("encryptedData: " & Utils.ToHexString(encryptedData))

      TimerStop()

      SyncLock clsSM
        ' Exit Sub inside SyncLock releases the lock, so a refused call returns at once.
        If bReading Then Exit Sub

        t = New Threading.Thread(AddressOf clsSM.InitialiseCardAndDecryptRtmData)

        ' The half-second pause is taken while holding the lock, so a second caller waits at least
        ' that long before it sees bReading.
        Threading.Thread.Sleep(500)

        clsSM.iMode = iMode
        clsSM.colCardReaderNames = colCardReaderNames
        ' The caller's bytes are copied rather than shared, so the worker reads its own array. An
        ' empty input gives an empty array, and a Nothing input throws into the silent Catch.
        ReDim clsSM.encryptedRtmData(encryptedData.Length - 1)
        Array.Copy(encryptedData, clsSM.encryptedRtmData, encryptedData.Length)
        Trace.WriteLine("encryptedRtmData: " & Utils.ToHexString(clsSM.encryptedRtmData))

        ' The flag is set before Start so it is already True before the worker can finish and
        ' clear it.
        bReading = True
        t.Start()

      End SyncLock

    Catch
      'Internal to the Dll so do not forward any exception in anyway
    End Try

  End Sub

  Public Sub ReadCard(ByVal colCardReaderNames As Collection,
                      ByVal iMode As Integer,
                      Optional ByVal sCardReaderName As String = "",
                      Optional ByVal iFileID As Integer = Nothing,
                      Optional ByVal bTopMost As Boolean = Nothing,
                      Optional ByVal sCustomerID As String = "",
                      Optional ByVal allowDriverCard As Boolean = True,
                      Optional ByVal allowWorkshopCard As Boolean = True,
                      Optional ByVal allowCompanyCard As Boolean = True,
                      Optional ByVal allowControlCard As Boolean = True,
                      Optional ByVal gen2Card As Boolean = False)

    Try
      Trace.WriteLine("ENTRY : Read Card")

      REM Disabled to avoid issue with threading
      TimerStop()

      'Allow only one thread to be active at once
      SyncLock clsSM
        ' A call while a read or decryption runs starts nothing: that worker uses clsSM.
        If bReading Then Exit Sub

        If gen2Card = False Then
          ' gen2Card only picks the worker method; every other value handed to clsSM is the same
          ' for both kinds of card.
          t = New Threading.Thread(AddressOf clsSM.ReadGen1CardTF)
        Else
          t = New Threading.Thread(AddressOf clsSM.ReadGen2CardTF)
        End If

        Threading.Thread.Sleep(500)

        clsSM.iMode = iMode
        clsSM.iFileID = iFileID
        clsSM.colCardReaderNames = colCardReaderNames
        clsSM.sCardReaderName = sCardReaderName
        clsSM.iLogType = iLogType
        clsSM.sErrorFilePath = sErrorFilePath
        clsSM.sErrorFileName = sErrorFileName
        ' This is the parameter, which hides the public field of the same name, so an omitted
        ' argument sends an empty string.
        clsSM.sCustomerID = sCustomerID
        clsSM.allowDriverCardDownload = allowDriverCard
        clsSM.allowWorkshopCardDownload = allowWorkshopCard
        clsSM.allowControlCardDownload = allowControlCard
        clsSM.allowCompanyCardDownload = allowCompanyCard

        If iMode = Mode.ShowProgressForm Then
          ' Each call builds a new form and rebinds objForm and objProgressBar, so later updates
          ' target this form. It is shown before the worker starts, so a read that ends at once
          ' still closes it.
          SetupProgressForm(bTopMost)
          objForm.Show()
        End If

        bReading = True
        t.Start()

      End SyncLock

    Catch ex As Exception
      ' Exceptions are only traced, with category "2", and are not passed on to the caller.
      Trace.WriteLine(ex, CStr(2))

    Finally

    End Try

    ' The early Exit Sub leaves through Finally before this line, so a refused call logs no EXIT
    ' line.
    Trace.WriteLine("EXIT : Read Card")

  End Sub
  Private Sub TmrPollSCReader_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TmrPollSCReader.Elapsed

    Dim bCardIN As Boolean
    ' The Collection is 1-based, so the loop runs from 1 to Count and raises one event per reader
    ' on each tick.
    Dim intCount As Integer = colCardReaders.Count
    Dim intCtr As Integer

    For intCtr = 1 To intCount
      ' Each tick reports what it read: nothing when it cannot connect (no card in the reader).
      sATR = ""
      sStatus = ""
      GetCardStatus(colCardReaders(intCtr), sStatus, bCardIN, sATR)
      ' A status "X" is reported as "X" followed by a line break.
      sStatus += vbCrLf
      RaiseEvent GetCardStatusEvent(sATR, sStatus)
    Next

  End Sub
  Private Sub TimerStart(ByVal iInterval As Integer)

    ' The interval is kept even when it is not positive, so later restarts reuse it. Only a
    ' positive value is applied, because Timers.Timer rejects an interval of zero or less.
    intInterval = iInterval

    If iInterval > 0 Then
      TmrPollSCReader.Interval = iInterval
      TmrPollSCReader.Start()
    End If

  End Sub
  Private Sub TimerStop()
    TmrPollSCReader.Stop()
  End Sub
  Private Sub SetupProgressForm(Optional ByVal bTopMost As Boolean = False)

    Dim frmDwnldStatus As New Form
    Dim lblStatus As New Label
    Dim pgbStatus As New ProgressBar

    ' Builds a 200 by 35 tool window centred on the screen with no close button; only a finished
    ' read or Abort closes it.
    With frmDwnldStatus

      .Height = 35
      .Width = 200
      .AutoSize = False
      .ControlBox = False
      .ShowIcon = False
      .ShowInTaskbar = True
      .FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
      .TopMost = bTopMost
      .StartPosition = FormStartPosition.CenterScreen

      .Controls.Add(pgbStatus)

    End With

    With pgbStatus

      ' The bar is 187 pixels wide (the form width of 200 less 13) and sits 5 pixels in from the
      ' top left.
      .Width = frmDwnldStatus.Width - 13
      .Top = 5
      .Left = 5
      .Visible = True

    End With

    ' Rebinding the WithEvents fields points later Invoke and Close calls at this new form.
    objForm = frmDwnldStatus
    objLabel = lblStatus
    objProgressBar = pgbStatus

  End Sub
  ''' <summary>
  ''' Raised by the worker when a read ends: the form closes first, then polling restarts with the
  ''' stored interval.
  ''' </summary>
  Private Sub ThreadEventHandler_ThreadComplete(ByVal iComplete As Integer) Handles clsSM.ReadComplete
    CloseProgressForm(iComplete)
    TimerStart(intInterval)
    ' Cleared before the event is passed on, so a ReadComplete handler may start the next read at
    ' once.
    bReading = False
    RaiseEvent ReadComplete(iComplete)
  End Sub
  Private Sub ArrayEventHandler_ReturnByteArray(ByVal ReturnByteArray As System.Array) Handles clsSM.ReturnByteArray
    ' Like the handlers below, this passes clsSM's event on unchanged, on the thread that raised
    ' it.
    RaiseEvent GetReturnedArray(ReturnByteArray)
  End Sub
  Private Sub ReadEventHandler_ReadUpdateProgress(ByVal iPercentageComplete As Integer,
                                                  ByVal iCurrentFile As Integer,
                                                  ByVal iFilesToRead As Integer,
                                                  ByVal iCardType As Integer) Handles clsSM.ReadUpdateProgress
    ' The instance's own progress form is updated first, then the instance event goes to
    ' subscribers.
    UpdateProgress(iPercentageComplete, iCurrentFile, iFilesToRead, iCardType)
    RaiseEvent ReadUpdateProgress(iPercentageComplete, iCurrentFile, iFilesToRead, iCardType)
  End Sub
  Private Sub ReadErrorHandler_ReadError(ByVal e As System.Exception) Handles clsSM.ReadError
    RaiseEvent ReadError(e)
  End Sub
  Private Sub IncorrectDownloadAttempted() Handles clsSM.IncorrectCardDownloadAttempted
    RaiseEvent IncorrectCardDownloadAttempted()
  End Sub
  Private Sub CardDownloaded(ByVal abySave As System.Array) Handles clsSM.SingleCardDownloadComplete
    RaiseEvent SingleCardDownloadComplete(abySave)
  End Sub
  Private Sub AllCardsDownloaded() Handles clsSM.AllPossibleCardsDownloaded
    RaiseEvent AllPossibleCardsDownloaded()
  End Sub
  Private Sub RtmDataAvailable(ByVal abyDecryptedData As System.Array) Handles clsSM.DecryptedRtmDataAvailable
    RaiseEvent OnDecryptedRtmDataAvailable(abyDecryptedData)
  End Sub
  Private Sub RtmDecryptionError(ByVal e As System.Exception) Handles clsSM.RtmDataDecryptionFailed
    RaiseEvent OnRtmDataDecryptionFailed(e)
  End Sub
  Private Sub CardNotFoundError() Handles clsSM.CardNotFound
    RaiseEvent OnCardNotFound()
  End Sub

End Class
