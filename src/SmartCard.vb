Option Explicit On

Imports System.Windows.Forms

Partial Friend Class SmartCard

#Region "Error Messages"

    '
    ' Common Error messages
    '
    Private strReadingFile As String
    Private strDownloadComplete As String
    Private strReadCardError As String
    Private strReadTitle As String
    ''' <summary>
    ''' Shared error text: SelectAndReadEF and OpenG2TachoApplicationAndDecryptRtmData pass it ByRef
    ''' to SelectTachoFile, SelectFile and ReadBinary, and PerformHashOfFile writes it directly for
    ''' status &amp;H64 or &amp;H65. SelectTachoFile resets it on entry, but SelectFile only writes
    ''' it on failure, so after a successful read it can still hold an earlier message.
    ''' </summary>
    Private sError As String

    ''' <summary>
    ''' Resource manager context handle, 0 meaning none. InitialiseReader releases it and
    ''' establishes a new one, InitialiseCard establishes one only when it is 0, and GetCardStatus
    ''' releases it and sets it back to 0, so the next InitialiseCard starts with a fresh context.
    ''' </summary>
    Private miContext As Integer
    ''' <summary>
    ''' Set by InitialiseCard, reconnected by BeginTransaction and disconnected by EndTransaction.
    ''' SelectAndReadEF, InsertSignature and the RTM path read this field directly, so it must name
    ''' a live connection whenever they run.
    ''' </summary>
    Private CardReference As Integer ' Context to card taken from SCardConnectA

#End Region

#Region "Card Types"
    ''' <summary>
    ''' These values are compared with byte 0 of the application identification file, and follow
    ''' the equipment types ET_* in modScardAPI: 3 is a control card and 4 a company card.
    ''' </summary>
    Private Const DRIVER_CARD As Byte = 1
    Private Const WORKSHOP_CARD As Byte = 2
    ''' <summary>
    ''' Control and company cards share the CompanyFileLocations list and ReadControlCompanyFile;
    ''' the only difference CreateFileTypeCollections makes between them is which controller
    ''' activity file ID is added last.
    ''' </summary>
    Private Const COMPANY_CARD As Byte = 4
    Private Const CONTROL_CARD As Byte = 3

#End Region

#Region "Variables"

    Private byNoOfEvents As Byte
    Private byNoOfFaults As Byte
    Private byNoOfCalibRecs As Byte


    Private iNoOfVehicleRecs As Integer, iActLength As Integer
    Private byNoOfPlaceRecs As Byte

    ''' <summary>
    ''' These counts, with NoOfActivityLength, NoOfVehicleRecs, NoOfCalibRecs and
    ''' NoOfControlActivityRecs, are set by the ReadApplicationIdentification functions and
    ''' multiplied into read lengths by ReadMultiFile. They keep the previous card's values until
    ''' overwritten, so a record file read without first reading the application identification file
    ''' uses stale or zero counts.
    ''' </summary>
    Private NoOfEvents As Byte
    Private NoOfFaults As Byte
    Private NoOfActivityLength As Integer
    Private NoOfVehicleRecs As Integer
    Private NoOfPlaceRecs As Byte
    ''' <summary>
    ''' Sent as dwProtocol in every command's SCARD_IO_REQUEST. The protocols negotiated in
    ''' InitialiseCard and BeginTransaction are kept only in locals and do not change this value.
    ''' </summary>
    Private CardProtocol As Integer = SCARD_PROTOCOL_T1
    Private NoOfCalibRecs As Integer
    Private NoOfControlActivityRecs As Integer
    ''' <summary>
    ''' Filled by GetCardType from byte 0 of the application identification file; it is 0 when no
    ''' read length succeeded, and CanDownloadCardType rejects 0.
    ''' </summary>
    Private iCardType As Integer

    'Variables for digital tacho card download.
    Friend iMode As Integer
    ''' <summary>
    ''' When nonzero, ReadCardTF reads this one file ID instead of the list: the first loop pass
    ''' reads it, reports progress as pass 1 of the list length and leaves the loop, so
    ''' SingleCardDownloadComplete is never raised in this mode. For a 15-file driver list the
    ''' reported progress is CInt(1 / 15 * 100) = 7. It can name IDs the lists leave out, such as
    ''' the card download file.
    ''' </summary>
    Friend iFileID As Integer
    ''' <summary>
    ''' Both read routines copy it into colCardReaderNames and then clear it, so the choice applies
    ''' to one call only.
    ''' </summary>
    Friend sCardReaderName As String 'Set this to a specific reader to read from.
    ''' <summary>
    ''' If it is Nothing when a read starts, the first use throws, the routine's catch traces the
    ''' message and AllPossibleCardsDownloaded is not raised.
    ''' </summary>
    Friend colCardReaderNames As Collection 'Automatically filled with all readers if sCardReaderName is blank. If filled manually reading is restricted to those containing the card.
    Friend iLogType As Integer
    Friend sErrorFilePath As String
    Friend sErrorFileName As String
    ''' <summary>
    ''' Only appended to exception messages written to the trace by SelectFile and the two read
    ''' routines.
    ''' </summary>
    Friend sCustomerID As String

    ''' <summary>
    ''' Sent by DecryptRtmData as the command's data field. Its length becomes the Lc byte through
    ''' CByte, so a length above 255 throws OverflowException, and a Nothing value throws before the
    ''' decryption command is built; both end in RtmDataDecryptionFailed.
    ''' </summary>
    Friend encryptedRtmData As Byte()

#End Region

    ''' <summary>
    ''' All four card types start disallowed, so ReadCardTF raises IncorrectCardDownloadAttempted
    ''' for every card until the caller sets at least one allow property; CanDownloadCardType reads
    ''' them.
    ''' </summary>
    Sub New()
        allowDriverCardDownload = False
        allowWorkshopCardDownload = False
        allowCompanyCardDownload = False
        allowControlCardDownload = False
    End Sub

    Public Property allowDriverCardDownload As Boolean
    Public Property allowWorkshopCardDownload As Boolean
    Friend Property allowCompanyCardDownload As Boolean
    Friend Property allowControlCardDownload As Boolean

#Region "Collections"
    ''' <summary>
    ''' File IDs for the current card, rebuilt by CreateFileTypeCollections and read by ReadCardTF
    ''' in insertion order with 1-based indexes. Order matters because the application
    ''' identification entry must come before the record files whose lengths it supplies.
    ''' </summary>
    Private colFileLocations As New Collection
#End Region

#Region "Arrays, typed buffers etc."
    'Dedicated buffer for card data file download.
    Private abySave(0) As Byte
    ''' <summary>
    ''' First-generation application name: &amp;HFF followed by five ASCII letters, copied into the
    ''' six-byte name field of SelectTachoFile's select command. ReadICC and ReadIC pass it but with
    ''' InTachoFile False, so no selection by name happens for them.
    ''' </summary>
    Private appName() As Byte = {&HFF, Asc("T"), Asc("A"), Asc("C"), Asc("H"), Asc("O")}
    ''' <summary>
    ''' Second-generation name with the same six-byte layout. ReadGen2CardTF uses it for every
    ''' application select, and the RTM path uses it both to read the card type and to open the
    ''' application before decryption.
    ''' </summary>
    Private G2_appName() As Byte = {&HFF, Asc("S"), Asc("M"), Asc("R"), Asc("D"), Asc("T")}
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised by GetCardStatus, and so by each IsCardInReader call whose connect and transaction
    ''' succeed, with the ATR as spaced hex pairs and the reader state flags spelled out.
    ''' </summary>
    Friend Shared Event GetCardStatusEvent(ByVal sATR As String, ByVal sStatus As String)

    ''' <summary>
    ''' Both read routines raise it with 1 after their Finally block, whether the read succeeded,
    ''' failed or found no card.
    ''' </summary>
    Friend Shared Event ReadComplete(ByVal iReadComplete As Integer)

    ''' <summary>
    ''' ReadCardTF raises it with a new Exception that carries no details when a file read returns
    ''' False; exceptions thrown by card commands in ReadCardTF go to the trace instead and raise no
    ''' event.
    ''' </summary>
    Friend Shared Event ReadError(ByVal e As System.Exception)

    ''' <summary>
    ''' Raised once per ReadCardTF call after all readers, carrying abySave: a single zero byte when
    ''' nothing was read, otherwise the records appended for the last card that passed
    ''' BeginTransaction, which may be partial after a ReadError.
    ''' </summary>
    Friend Shared Event ReturnByteArray(ByVal abySave As System.Array)

    ''' <summary>
    ''' The only instance event here; the others are Shared, so their handlers are attached to the
    ''' class rather than to one instance. Arguments are the percentage, the 1-based file position,
    ''' the list length and the card type.
    ''' </summary>
    Friend Event ReadUpdateProgress(ByVal iPercentageComplete As Integer, _
                                    ByVal iCurrentFile As Integer, _
                                    ByVal iFilesToRead As Integer, _
                                    ByVal iCardType As Integer)

    ''' <summary>
    ''' Raised when the card type is not allowed (ReadCardTF) or is not a workshop card (RTM path);
    ''' it also sets the flag that stops AllPossibleCardsDownloaded for the whole call, even when
    ''' another reader was read in the same call.
    ''' </summary>
    Friend Shared Event IncorrectCardDownloadAttempted()

    ''' <summary>
    ''' Raised after the last file of a full list read, before the download time is written back to
    ''' the card, carrying abySave with any signature records.
    ''' </summary>
    Friend Shared Event SingleCardDownloadComplete(ByVal abySave As System.Array)

    ''' <summary>
    ''' Raised from the Finally block only when no wrong card, read failure or exception was
    ''' recorded, which includes a call in which no reader held a card.
    ''' </summary>
    Friend Shared Event AllPossibleCardsDownloaded()

    Friend Shared Event DecryptedRtmDataAvailable(ByVal abyDecryptedData As System.Array)

    Friend Shared Event RtmDataDecryptionFailed(ByVal e As Exception)

    ''' <summary>
    ''' Raised only by the RTM path, for each reader that reports no card, or whose connect fails
    ''' after InitialiseReader succeeded.
    ''' </summary>
    Friend Shared Event CardNotFound()

#End Region

#Region "Class Routines"

    '*******************************************************************************
    ' Function: BeginTransaction
    '
    ' Description: After connecting to the card it is required to establish a new
    ' transaction so that any activity cannot be interrupted.
    '
    '*******************************************************************************
    Friend Function BeginTransaction() As Boolean
        Dim lRetValue As Integer
        Dim lDwActiveProtocol As Integer

        '
        ' Reconnect to the card (T=0 or T=1) before starting the transaction.
        '
        lDwActiveProtocol = SCARD_PROTOCOL_T0

        ' SCARD_PROTOCOL_Tx is T=0 or T=1. SCARD_LEAVE_CARD reconnects
        ' without resetting the card.
        lRetValue = SCardReconnect(CardReference, _
            SCARD_SHARE_SHARED, _
            SCARD_PROTOCOL_Tx, _
            SCARD_LEAVE_CARD, lDwActiveProtocol)

        ' Both calls must succeed for True; on either failure LastError gets the API message and
        ' the function keeps its default False. LastError is not cleared on success, so the trace
        ' below can show an earlier message.
        If lRetValue = SCARD_S_SUCCESS Then
            ' Gives this connection exclusive use of the card until SCardEndTransaction, so the
            ' select, hash, read and sign sequences that follow are not interleaved with other
            ' applications' commands.
            lRetValue = SCardBeginTransaction(CardReference)
            If lRetValue = SCARD_S_SUCCESS Then
                BeginTransaction = True
            Else
                LastError = "Error attempting new transaction." & vbCrLf & ApiErrorMessage(lRetValue)
            End If
        Else
            LastError = "Error reconnecting to the card when attempting a new transaction." & vbCrLf & ApiErrorMessage(lRetValue)
        End If

        Trace.WriteLine("BeginTransaction [" & LastError & "]")

    End Function

    '*******************************************************************************
    ' Function: EndTransaction
    '
    ' Description: Transactions are terminated when all activity is complete.
    '
    '*******************************************************************************
    Friend Function EndTransaction() As Boolean
        Dim lRetValue As Integer

        ' This result is overwritten by the disconnect result on the next step, so only the
        ' disconnect decides the return value and the logged error.
        lRetValue = SCardEndTransaction(CardReference, SCARD_LEAVE_CARD)
        ' After this CardReference names no connection, so InitialiseCard must run again before
        ' another card command; GetCardType and GetCardStatus call this function, which is why the
        ' read routines reconnect after them.
        lRetValue = SCardDisconnect(CardReference, SCARD_LEAVE_CARD)

        If lRetValue = SCARD_S_SUCCESS Then
            EndTransaction = True
        Else
            LastError = "Error ending the transaction." & vbCrLf & ApiErrorMessage(lRetValue)
        End If

        Trace.WriteLine("EndTransaction[" & LastError & "]")

    End Function

    '*******************************************************************************
    ' Function: InitialiseReader
    '
    ' Description: Waits for the configured delay, establishes the context to the
    ' resource manager and reads the status of the reader.
    '
    ' Returns: Boolean
    '
    '*******************************************************************************
    Private Function InitialiseReader(ByVal sReaderName As String) As Boolean
        ' lTimeout is never assigned and stays 0, so SCardGetStatusChangeA below returns the
        ' current state at once instead of waiting for a change.
        Dim lRet, lTimeout, lCount As Integer
        Dim InitDelay As Integer = 0

        ' Three state structures are declared but only element 0 is filled, and lCount passes 1.
        Dim ReaderState(2) As SCARD_READERSTATEA

        Trace.WriteLine("Pre-Reader Init Sleep...")
        Try
            ' Registry.GetValue returns the default "10000" (milliseconds) when the value name is
            ' missing and Nothing when the key itself is missing, which CInt turns into 0. A
            ' non-numeric value makes CInt throw; the catch traces it and InitDelay stays 0.
            InitDelay = CInt(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\DriverCardReader", "InitDelay", "10000"))
            Trace.WriteLine("Read registry value of [" & InitDelay.ToString() & "] for InitDelay")
        Catch ex As Exception
            Trace.WriteLine(ex, 2)
        End Try
        ' Blocks the calling thread for the whole delay; ReadCardTF calls this function twice per
        ' card, so the default costs 20 seconds per card.
        Threading.Thread.Sleep(InitDelay)
        Trace.WriteLine("Pre-Reader Init Sleep complete.")

        '
        ' Establish the current context to the resource manager, releasing the previous one.
        '
        If miContext <> 0 Then SCardReleaseContext(miContext)
        ' Zeroed so the handle released above cannot be used again.
        miContext = 0

        lCount = 1
        ReaderState(0).dwCurrentState = SCARD_STATE_UNAWARE
        ' The name is null-terminated for the ANSI structure, and SCARD_STATE_UNAWARE asks for the
        ' current state without assuming a previous one.
        ReaderState(0).szReader = sReaderName & vbNullChar
        lRet = SCardEstablishContext(SCARD_SCOPE_SYSTEM, 0, 0, miContext)
        If lRet = SCARD_S_SUCCESS Then
            ReaderState(0).Initialize()

            lRet = SCardGetStatusChangeA(miContext, lTimeout, ReaderState(0), lCount)
            If lRet = SCARD_S_SUCCESS Then
                'Like the original API, make no assumptions as to card presence.
                'This function is indicating it succeeded getting the reader status.
                InitialiseReader = True
            End If
        End If

    End Function

    '*******************************************************************************
    ' Function: InitialiseCard
    '
    ' Description: This function ensures that the context connects to the card.
    '
    '*******************************************************************************
    Private Function InitialiseCard(ByVal sReaderName As String) As Boolean
        Dim iCardHandle As Integer
        Dim iActiveProtocol As Integer

        Trace.WriteLine("ENTRY InitialiseCard")

        Try
            iCardHandle = 0
            iActiveProtocol = SCARD_PROTOCOL_T1

            ' An existing context is reused; after GetCardStatus has zeroed miContext a new one is
            ' made here. The establish result is not checked, so a failure there shows up as a
            ' failed connect below.
            If miContext = 0 Then
                Trace.WriteLine("Established context.")
                SCardEstablishContext(SCARD_SCOPE_SYSTEM, 0, 0, miContext)
            End If

            Trace.WriteLine("PRE:SCardConnectA Result")

            ' Shared mode with only T=1 offered; the negotiated protocol written to
            ' iActiveProtocol stays local and CardProtocol keeps T=1.
            Dim lRetValue As Integer = SCardConnectA(miContext, sReaderName, SCARD_SHARE_SHARED, SCARD_PROTOCOL_T1, iCardHandle, iActiveProtocol)

            Trace.WriteLine("SCardConnectA Result [" & lRetValue.ToString & "]")

            ' Stored before the result is checked, so the field is overwritten even when the
            ' connect fails.
            CardReference = iCardHandle

            If lRetValue = SCARD_S_SUCCESS Then
                ' SCardCancel ends any SCardGetStatusChange wait still pending on this context;
                ' its result is only traced and does not affect the True return.
                lRetValue = SCardCancel(miContext)
                Trace.WriteLine("SCardCancel Result [" & lRetValue.ToString & "]")
                Trace.WriteLine("EXIT InitialiseCard - Success")
                Return True
            End If

        Catch ex As Exception
            Trace.WriteLine(ex, 2)
        End Try

        Trace.WriteLine("EXIT InitialiseCard - Failure")
        Return False

    End Function

    '*******************************************************************************
    ' Function: SelectFile
    '
    ' Description: This is used to select any file on the card.  Only one file can be
    ' current at any time.
    '
    '*******************************************************************************
    Private Function SelectFile(ByVal iCardRef As Integer, _
                                ByVal lProtocol As Integer, _
                                   ByVal iLocByteOne As Byte, _
                                   ByVal iLocByteTwo As Byte, _
                                   ByRef sError As String) As Boolean

        Trace.WriteLine("ENTRY : SelectFile")

        Dim pioSendPci As SCARD_IO_REQUEST

        Try
            ' The select asks for no response data, so the card answers with just the two status
            ' bytes at abyRecv(0) and abyRecv(1); the rest of the buffer is spare room for the
            ' transmit call.
            Dim abyRecv(BYTE_MAX) As Byte
            Dim abyCommand(6) As Byte

            With pioSendPci
                abyCommand(0) = &H0
                abyCommand(1) = INS_SELECT_FILE
                ' ISO 7816-4 SELECT: P1 &H02 selects an elementary file under the current
                ' directory, P2 &H0C asks for no response data, and Lc 2 precedes the two file ID
                ' bytes, so callers must have the right directory current first.
                abyCommand(2) = &H2
                abyCommand(3) = &HC
                abyCommand(4) = &H2
                abyCommand(5) = iLocByteOne
                abyCommand(6) = iLocByteTwo

                .dwProtocol = lProtocol
                .dbPciLength = Len(pioSendPci)

                Trace.WriteLine("SelectFile iCardRef [" & iCardRef.ToString & "]")
                Trace.WriteLine("SelectFile pioSendPci.dwProtocol [" & pioSendPci.dwProtocol.ToString & "]")
                Trace.WriteLine("SelectFile pioSendPci.dbPciLength [" & pioSendPci.dbPciLength.ToString & "]")
                Trace.WriteLine("abyCommand" & ToHexString(abyCommand))

                ' One SCARD_IO_REQUEST serves as send and receive PCI; lengths come from the array
                ' bounds, 7 command bytes and BYTE_MAX + 1 receive bytes.
                Dim lRetValue As Integer = SCardTransmit(iCardRef, pioSendPci, abyCommand(0), UBound(abyCommand) - LBound(abyCommand) + 1, pioSendPci, abyRecv(0), UBound(abyRecv) - LBound(abyRecv) + 1)
                Trace.WriteLine("SelectFile SCardTransmit [" & lRetValue.ToString & "]")
                Trace.WriteLine("abyRecv" & ToHexString(abyRecv))

                ' Zero is SCARD_S_SUCCESS; only then are the status bytes examined, and SW1 &H90
                ' alone counts as success without checking SW2.
                If lRetValue = 0 Then
                    Select Case abyRecv(0)
                        Case &H90
                            SelectFile = True
                        Case &H6A
                            ' An &H6A with any SW2 other than &H82 fails without setting sError.
                            If abyRecv(1) = &H82 Then sError = "Error when using SelectFile. No file is present at that location."
                        Case &H67
                            sError = "Error when using SelectFile. T=1. Le byte is present."
                        Case &H69
                            sError = "Error when using SelectFile. T=0. No response required."
                        Case &H64 'File corrupted
                            sError = "Error when using SelectFile. The selected file is corrupted."
                        Case &H65 ' File Corrupted
                            sError = "Error when using SelectFile. The selected file is corrupted."
                        Case Else
                            sError = "Error when using SelectFile. Unknown error attempting to select: " & iLocByteOne & " " & iLocByteTwo & "."
                    End Select
                Else
                    sError = "Error when using SelectFile." & vbCrLf & ApiErrorMessage(lRetValue)
                End If

            End With

        Catch ex As Exception
            ' We should not really swallow exceptions but we are never told if we busted a card download
            Dim message As String = ex.Message & " " & sCustomerID
            ' An exception is only traced; the function returns False and sError keeps its
            ' previous text.
            Trace.WriteLine(message)
        Finally

        End Try

        Trace.WriteLine("EXIT : SelectFile")

    End Function

    '*******************************************************************************
    ' Function: GetCardType
    '
    ' Description: This function reads the type of card from the first byte of the
    ' application identification file.
    '
    ' As these can be quite different between different card types, using different
    ' lengths to read the file is acceptable.
    '
    ' Returns: Boolean
    '*******************************************************************************
    Private Function GetCardType(ByRef abyAppName() As Byte, _
                                 Optional ByRef iCardType As Integer = DRIVER_CARD) As Boolean
        Dim abyResult(1) As Byte
        ' 0 is no card type: it stays when the type cannot be read.
        iCardType = 0

        Try
            'Additional bytes used to define card type allow for cards programmed
            'with the wrong amount of bytes.
            For l_i As Integer = 1 To 3
                ' Tries the driver, workshop and control lengths in turn and stops at the first
                ' read that succeeds. ReadBinary only succeeds when SW1 &H90 sits right after the
                ' requested length, so a length the file does not answer fails that pass and the
                ' next length is tried.
                Select Case l_i
                    Case 1
                        'First look for a driver card, using Tachograph card response length.
                        ReDim abyResult(EXPECTED_LENGTH_APPLICATION_ID_DRI)
                    Case 2
                        ReDim abyResult(EXPECTED_LENGTH_APPLICATION_ID_WRK)
                    Case 3
                        ReDim abyResult(EXPECTED_LENGTH_APPLICATION_ID_CON)
                End Select

                ' The read length is the constant itself, as CByte(UBound) of an array ReDimmed to
                ' that bound; the application is selected by the given name and no hash is made
                ' because bSigned is left False.
                If SelectAndReadEF(True, LOC_BYTE_ONE_TACHOGRAPH, _
                     LOC_BYTE_TWO_APPLICATION_ID, _
                     CByte(UBound(abyResult)), abyResult, abyAppName) Then

                    ' Byte 0 becomes the type: 1 driver, 2 workshop, 3 control and 4 company,
                    ' matching the constants above; any other value passes through and is refused
                    ' by CanDownloadCardType.
                    iCardType = abyResult(0)

                    Return True

                End If
            Next l_i

        Catch ex As Exception
            ' An exception gives False with iCardType still 0.
            Return False
        Finally
            ' Runs on every exit, including Return True, and disconnects the card, so callers must
            ' connect again before the next command.
            EndTransaction()
        End Try

        ' All three reads failed without an exception.
        Return False

    End Function

    '*******************************************************************************
    ' Procedure: CreateFileTypeCollections
    '
    ' Description: This populates the Locations collection for either driver or
    ' workshop cards.
    '
    ' Returns: Nothing
    '
    '*******************************************************************************
    Private Sub CreateFileTypeCollections(ByVal iCardType As Integer)

        ' Cleared first so the previous card's list does not carry over; an unknown type leaves it
        ' empty and the read loop does nothing.
        colFileLocations.Clear()

        Select Case iCardType
            ' Fifteen driver files in read order. APPLICATION_ID sits before events, faults,
            ' activity, vehicles and places because reading it sets the counts ReadMultiFile uses
            ' to size those files.
            Case DRIVER_CARD
                'If a driver card has been inserted create the list of files.
                colFileLocations.Add(DriverFileLocations.FILE_LOC_ICC)
                colFileLocations.Add(DriverFileLocations.FILE_LOC_IC)
                colFileLocations.Add(DriverFileLocations.FILE_LOC_APPLICATION_ID)
                colFileLocations.Add(DriverFileLocations.FILE_LOC_CARD_CERT)
                colFileLocations.Add(DriverFileLocations.FILE_LOC_CA_CERT)
                colFileLocations.Add(DriverFileLocations.FILE_LOC_IDENTIFICATION)
                colFileLocations.Add(DriverFileLocations.FILE_LOC_DRIVING_LICENCE_INFO)
                colFileLocations.Add(DriverFileLocations.FILE_LOC_EVENTS_DATA)
                colFileLocations.Add(DriverFileLocations.FILE_LOC_FAULTS_DATA)
                colFileLocations.Add(DriverFileLocations.FILE_LOC_DRIVER_ACTIVITY_DATA)
                colFileLocations.Add(DriverFileLocations.FILE_LOC_VEHICLES_USED)
                colFileLocations.Add(DriverFileLocations.FILE_LOC_PLACES)
                colFileLocations.Add(DriverFileLocations.FILE_LOC_CURRENT_USAGE)
                colFileLocations.Add(DriverFileLocations.FILE_LOC_CONTROL_ACTIVITY_DATA)
                colFileLocations.Add(DriverFileLocations.FILE_LOC_SPECIFIC_CONDITIONS)

            ' Fifteen workshop files; calibration follows APPLICATION_ID because its record count
            ' comes from ReadApplicationIdentificationWS. Sensor installation data and the card
            ' download file are handled by ReadWorkshopFile but not listed, so only iFileID
            ' reaches them.
            Case WORKSHOP_CARD
                'If a workshop card has been inserted create the list of files.
                colFileLocations.Add(WorkshopFileLocations.FILE_LOC_ICC)
                colFileLocations.Add(WorkshopFileLocations.FILE_LOC_IC)
                colFileLocations.Add(WorkshopFileLocations.FILE_LOC_APPLICATION_ID)
                colFileLocations.Add(WorkshopFileLocations.FILE_LOC_CARD_CERT)
                colFileLocations.Add(WorkshopFileLocations.FILE_LOC_CA_CERT)
                colFileLocations.Add(WorkshopFileLocations.FILE_LOC_IDENTIFICATION)
                colFileLocations.Add(WorkshopFileLocations.FILE_LOC_CALIBRATION)
                colFileLocations.Add(WorkshopFileLocations.FILE_LOC_EVENTS_DATA)
                colFileLocations.Add(WorkshopFileLocations.FILE_LOC_FAULTS_DATA)
                colFileLocations.Add(WorkshopFileLocations.FILE_LOC_DRIVER_ACTIVITY_DATA)
                colFileLocations.Add(WorkshopFileLocations.FILE_LOC_VEHICLES_USED)
                colFileLocations.Add(WorkshopFileLocations.FILE_LOC_PLACES)
                colFileLocations.Add(WorkshopFileLocations.FILE_LOC_CURRENT_USAGE)
                colFileLocations.Add(WorkshopFileLocations.FILE_LOC_CONTROL_ACTIVITY_DATA)
                colFileLocations.Add(WorkshopFileLocations.FILE_LOC_SPECIFIC_CONDITIONS)

            ' Six files, the last chosen by type. The identification file that
            ' ReadControlCompanyFile can read behind an external authentication is not in this
            ' list.
            Case CONTROL_CARD, COMPANY_CARD ' New to also expose required data from company and control cards

                colFileLocations.Add(CompanyFileLocations.FILE_LOC_ICC)
                colFileLocations.Add(CompanyFileLocations.FILE_LOC_IC)
                colFileLocations.Add(CompanyFileLocations.FILE_LOC_APPLICATION_ID)
                colFileLocations.Add(CompanyFileLocations.FILE_LOC_CARD_CERT)
                colFileLocations.Add(CompanyFileLocations.FILE_LOC_CA_CERT)
                colFileLocations.Add(If(iCardType = COMPANY_CARD, CompanyFileLocations.FILE_LOC_CONTROLER_ACT_DATA_COM, CompanyFileLocations.FILE_LOC_CONTROLER_ACT_DATA_CON))

        End Select

    End Sub

    Private Function OpenG2TachoApplicationAndDecryptRtmData(ByVal iCardRef As Integer, ByVal iProtocol As Integer)
        Trace.WriteLine("Entering OpenG2TachoApplicationAndDecryptRtmData")
        Dim l_b_SelectedG2TachoApp As Boolean = SelectTachoFile(iCardRef, iProtocol, G2_appName, sError)

        If l_b_SelectedG2TachoApp Then
            Return DecryptRtmData(iCardRef, iProtocol)
        Else
            ' The exception carries no message; the select error text stays in sError, and the
            ' caller's catch reports this as RtmDataDecryptionFailed.
            Throw New InvalidOperationException
        End If

    End Function

    Private Function GetResponseData(ByVal iCardRef As Integer, _
                                ByVal iProtocol As Integer,
            ByVal bytesExpected As Byte)
        Trace.WriteLine("Entering GetResponseData")
        ' bytesExpected elements, sized to take every buffer slot before the status word.
        Dim l_a_By_Results(bytesExpected - 1) As Byte

        Dim pioSendPci As SCARD_IO_REQUEST
        Dim abyRecv(bytesExpected + 1) As Byte 'Room for the bytesExpected data bytes plus SW1/SW2 right after them.
        Dim abyCommand(4) As Byte

        abyCommand(0) = &H0
        abyCommand(1) = INS_GET_RESPONSE
        abyCommand(2) = &H0
        abyCommand(3) = &H0
        ' Le asks for exactly the count the card gave in SW2 of the preceding 61 XX reply.
        abyCommand(4) = bytesExpected

        With pioSendPci
            .dwProtocol = iProtocol
            .dbPciLength = Len(pioSendPci)
            ' lRetValue is not examined; the status word decides. The reply must fill the buffer
            ' exactly: for bytesExpected 16, abyRecv has 18 bytes, the status must sit at indexes
            ' 16 and 17, and bytes 0 to 15 are copied out; a shorter reply leaves zeros there and
            ' throws below.
            Dim lRetValue As Integer = SCardTransmit(iCardRef, _
                pioSendPci, _
                abyCommand(0), _
                UBound(abyCommand) - LBound(abyCommand) + 1, _
                pioSendPci, _
                abyRecv(0), _
                UBound(abyRecv) - LBound(abyRecv) + 1)
        End With

        '
        ' SW1/SW2 must equal 9000
        '
        If abyRecv(abyRecv.Length - 2) = &H90 And abyRecv(abyRecv.Length - 1) = &H0 Then
            '
            'Remove these SW1 SW2 from the Return Data
            '
            Array.Copy(abyRecv, 0, l_a_By_Results, 0, abyRecv.Length - 2)
        Else
            ' Caught by InitialiseCardAndDecryptRtmData, which raises RtmDataDecryptionFailed with
            ' this exception.
            Throw New InvalidOperationException("SW1/SW2 do not equal 9000")
        End If

        Return l_a_By_Results
    End Function

    ''' <summary>
    ''' Sends PROCESS DSRC MESSAGE with encryptedRtmData as the data field. The card answers 61 XX
    ''' and keeps the XX plain bytes, which GetResponseData fetches.
    ''' </summary>
    Private Function DecryptRtmData(ByVal iCardRef As Integer, _
                                ByVal iProtocol As Integer)
        Trace.WriteLine("Entering DecryptRtmData")

        Dim pioSendPci As SCARD_IO_REQUEST
        Dim abyRecv(1) As Byte 'Room for SW1/SW2 only.
        ' Five header bytes plus the data: the bound is Length + 4, so 32 encrypted bytes give a
        ' 37-byte command with Lc 32 at index 4 and data from index 5.
        Dim abyCommand(encryptedRtmData.Length + 4) As Byte

        ' CLA &H80 marks a proprietary class; P1 and P2 are sent as given and no Le follows the
        ' data, so the reply holds only status bytes.
        abyCommand(0) = &H80
        abyCommand(1) = INS_PERFORM_SECURITY_OPERATION
        abyCommand(2) = &H80
        abyCommand(3) = &HB0
        abyCommand(4) = CByte(encryptedRtmData.Length)
        Array.Copy(encryptedRtmData, 0, abyCommand, 5, encryptedRtmData.Length)

        With pioSendPci
            .dwProtocol = iProtocol
            .dbPciLength = Len(pioSendPci)
            Dim lRetValue As Integer = SCardTransmit(iCardRef, _
                pioSendPci, _
                abyCommand(0), _
                UBound(abyCommand) - LBound(abyCommand) + 1, _
                pioSendPci, _
                abyRecv(0), _
                UBound(abyRecv) - LBound(abyRecv) + 1)
        End With

        '
        ' SW1 must equal 61, SW2 gives the number of plain bytes waiting
        '
        If abyRecv(0) = &H61 Then
            ' SW2 is the count of waiting plain bytes and becomes GetResponseData's Le, which also
            ' sizes the returned array.
            Return GetResponseData(iCardRef, iProtocol, abyRecv(1))
        Else
            ' Any other SW1, including &H90, throws, so a card that answers without queued data
            ' counts as a failure.
            Throw New InvalidOperationException("SW1/SW2 do not equal 61XX")
        End If
    End Function

    Friend Sub InitialiseCardAndDecryptRtmData()
        Trace.WriteLine("ENTRY : InitialiseCardAndDecryptRtmData")

        ' True means an outcome has already been reported (wrong card or failure event), and the
        ' Finally block then skips AllPossibleCardsDownloaded.
        Dim bNoErrors As Boolean = False
        Dim abyDecryptedRtmData() As Byte

        Try
            If sCardReaderName <> "" Then
                ' We are not polling all readers for the card, we know a reader name

                colCardReaderNames.Clear()
                ' The collection is replaced by this single name, so readers listed by the caller
                ' are dropped for this call.
                colCardReaderNames.Add(sCardReaderName)
                Trace.WriteLine("Found Reader [" & sCardReaderName & "]")
                sCardReaderName = ""
            End If

            Trace.WriteLine("Reader Count [" & colCardReaderNames.Count.ToString & "]")

            ' Check all possible card readers
            For i As Integer = 1 To colCardReaderNames.Count

                Trace.WriteLine("Reader [" & colCardReaderNames.Item(i).ToString & "]")

                ' Try to read card
                If IsCardInReader(colCardReaderNames.Item(i).ToString) Then
                    Trace.WriteLine("IsCardInReader returns true.")

                    'Card Present
                    If InitialiseReader(colCardReaderNames.Item(i).ToString) Then

                        If InitialiseCard(colCardReaderNames.Item(i).ToString) Then

                            'Get what type of card has been inserted, using the gen2 application.
                            GetCardType(G2_appName, iCardType)

                            ' GetCardType ended with EndTransaction, which disconnected the card,
                            ' so the workshop branch runs InitialiseReader and InitialiseCard
                            ' again before BeginTransaction.
                            If Not (iCardType = WORKSHOP_CARD) Then
                                Trace.WriteLine("Non-Workshop card inserted [" & iCardType.ToString & "]")

                                RaiseEvent IncorrectCardDownloadAttempted()
                                ' Setting the flag here suppresses AllPossibleCardsDownloaded for
                                ' the whole call, even if a later reader holds a workshop card
                                ' that is decrypted.
                                bNoErrors = True
                            Else

                                'The card type is workshop card.
                                'Now we try and decrypt the data

                                If InitialiseReader(colCardReaderNames.Item(i).ToString) Then
                                    If InitialiseCard(colCardReaderNames.Item(i).ToString) Then
                                        ' BeginTransaction reconnects without a reset and takes
                                        ' exclusive use before the select and decryption commands.
                                        If BeginTransaction() Then
                                            ' This throws when the G2 application cannot be
                                            ' selected or the card refuses the message. The catch
                                            ' below raises RtmDataDecryptionFailed, and neither
                                            ' DecryptedRtmDataAvailable nor
                                            ' AllPossibleCardsDownloaded is raised.
                                            abyDecryptedRtmData = OpenG2TachoApplicationAndDecryptRtmData(CardReference, CardProtocol)
                                            Trace.WriteLine("Raising DecryptedRtmDataAvailable event")
                                            RaiseEvent DecryptedRtmDataAvailable(abyDecryptedRtmData)
                                        End If
                                    End If
                                End If

                            End If

                        Else
                            Trace.WriteLine("Raise no card event")
                            ' Reached when InitialiseCard fails after a card was reported; the
                            ' loop still goes on to the next reader.
                            RaiseEvent CardNotFound()
                        End If

                        ' Ends and disconnects after each reader that passed InitialiseReader,
                        ' also when InitialiseCard failed.
                        EndTransaction()

                    End If 'Initialise Reader
                Else
                    Trace.WriteLine("Raise no card event")
                    RaiseEvent CardNotFound()

                End If

            Next i

        Catch ex As Exception
            Dim message As String = ex.Message & " " & sCustomerID
            Trace.WriteLine(message)
            ' Any exception, from decryption or elsewhere, ends the loop, so later readers are not
            ' tried.
            RaiseEvent RtmDataDecryptionFailed(ex)
            bNoErrors = True
        Finally
            If Not bNoErrors Then
                ' Raised even when every reader raised CardNotFound, since those paths leave the
                ' flag False.
                RaiseEvent AllPossibleCardsDownloaded()
            End If
        End Try
        RaiseEvent ReadComplete(1)
    End Sub

    '*******************************************************************************
    ' Procedure: ReadCard
    '
    ' Description: This call initiates a check to determine what card is in the
    ' reader then the correct information is read from it.
    '
    '*******************************************************************************
    Friend Sub ReadGen1CardTF()
        ' Selects with appName, the first-generation name; ReadGen2CardTF below uses G2_appName
        ' instead.
        ReadCardTF(False)
    End Sub

    Friend Sub ReadGen2CardTF()
        ReadCardTF(True)
    End Sub

    Friend Sub ReadCardTF(ByVal gen2 As Boolean)
        Trace.WriteLine("ENTRY : Read Card TF")

        Dim bNoErrors As Boolean = False

        ' Seven bytes are allocated but only the first six are filled and used, since
        ' SelectTachoFile copies six bytes from index 0.
        Dim abyAppName(6) As Byte
        ' GetReturnedArray hands on abySave at the end, so a card that is not read returns it empty.
        ClearDownloadByteArray()

        Try
            If Not (gen2) Then
                Array.Copy(appName, abyAppName, 6)
            Else
                Array.Copy(G2_appName, abyAppName, 6)
            End If

            If sCardReaderName <> "" Then
                ' We are not polling all readers for the card, we know a reader name

                colCardReaderNames.Clear()
                colCardReaderNames.Add(sCardReaderName)
                Trace.WriteLine("Found Reader [" & sCardReaderName & "]")
                sCardReaderName = ""
            End If

            Trace.WriteLine("Reader Count [" & colCardReaderNames.Count.ToString & "]")

            ' Check all possible card readers
            For i As Integer = 1 To colCardReaderNames.Count

                Trace.WriteLine("Reader [" & colCardReaderNames.Item(i).ToString & "]")

                ' Try to read card
                If IsCardInReader(colCardReaderNames.Item(i).ToString) Then
                    Trace.WriteLine("IsCardInReader returns true.")

                    'Card Present
                    If InitialiseReader(colCardReaderNames.Item(i).ToString) Then

                        If InitialiseCard(colCardReaderNames.Item(i).ToString) Then

                            'Get what type of card has been inserted.
                            GetCardType(abyAppName, iCardType)

                            ' Type 0 from an unreadable application file lands here too, as does
                            ' any type whose allow property is False.
                            If Not (CanDownloadCardType(iCardType)) Then
                                Trace.WriteLine("Non-Driver card inserted [" & iCardType.ToString & "]")

                                RaiseEvent IncorrectCardDownloadAttempted()
                                bNoErrors = True
                            Else
                                CreateFileTypeCollections(iCardType)

                                ' Second connect sequence, needed because GetCardType
                                ' disconnected: it waits the configured delay again and reconnects
                                ' before BeginTransaction.
                                If InitialiseReader(colCardReaderNames.Item(i).ToString) Then
                                    If InitialiseCard(colCardReaderNames.Item(i).ToString) Then
                                        If BeginTransaction() Then

                                            ' Each card starts a new buffer, so with several
                                            ' readers ReturnByteArray at the end carries only the
                                            ' last card's records, while
                                            ' SingleCardDownloadComplete delivers each card's
                                            ' buffer as it finishes.
                                            ReDim abySave(0)
                                            Dim abyResult(0) As Byte

                                            Dim lTotal As Integer, iPerComp As Integer
                                            lTotal = colFileLocations.Count()

                                            For i2 As Integer = 1 To lTotal
                                                ' Floating division rounded by CInt: for a 15-file
                                                ' list pass 1 gives 7, pass 3 gives 20 and pass 15
                                                ' gives 100.
                                                iPerComp = CInt(i2 / lTotal * 100)

                                                Dim iFileToRead As Integer
                                                If iFileID <> 0 Then
                                                    iFileToRead = iFileID
                                                Else
                                                    iFileToRead = CInt(colFileLocations.Item(i2))
                                                End If

                                                Dim bReadFileStatus As Boolean

                                                Select Case iCardType
                                                    Case DRIVER_CARD
                                                        bReadFileStatus = ReadDriverFile(iFileToRead, abyResult, abyAppName)
                                                    Case WORKSHOP_CARD
                                                        bReadFileStatus = ReadWorkshopFile(iFileToRead, abyResult, abyAppName)
                                                    Case CONTROL_CARD, COMPANY_CARD
                                                        bReadFileStatus = ReadControlCompanyFile(iFileToRead, abyResult, abyAppName)
                                                End Select

                                                If bReadFileStatus Then
                                                    ' UBound(abyResult) equals the data length because
                                                    ' ReadBinary and ReadMultiFile leave one element
                                                    ' after the data; InsertData copies only the data
                                                    ' before it.
                                                    InsertData(iFileToRead, True, UBound(abyResult), abyResult)
                                                Else
                                                    Dim eError As New System.Exception
                                                    ' The failure is reported and the card released, and
                                                    ' Exit Try skips the remaining files and readers;
                                                    ' Finally then sees the flag and raises no
                                                    ' AllPossibleCardsDownloaded, while ReturnByteArray
                                                    ' still sends the records read so far.
                                                    RaiseEvent ReadError(eError)
                                                    EndTransaction()
                                                    bNoErrors = True

                                                    Exit Try
                                                End If

                                                ' Single-file mode: progress is reported for this
                                                ' one file and the loop ends before
                                                ' SingleCardDownloadComplete, but the download time
                                                ' below is still written because abySave now holds a
                                                ' record.
                                                If iFileID <> 0 Then
                                                    RaiseEvent ReadUpdateProgress(iPerComp, i2, lTotal, iCardType)
                                                    Exit For
                                                End If

                                                RaiseEvent ReadUpdateProgress(iPerComp, i2, lTotal, iCardType)

                                                If i2 = lTotal Then
                                                    RaiseEvent SingleCardDownloadComplete(abySave)

                                                End If
                                            Next

                                            'Write the download time back to the card
                                            If UBound(abySave) > 0 Then
                                                Dim iLocByteTwo As Byte
                                                If iCardType = DRIVER_CARD Then
                                                    iLocByteTwo = LOC_BYTE_TWO_CARD_DOWNLOAD_DRI
                                                ElseIf iCardType = WORKSHOP_CARD Then
                                                    iLocByteTwo = LOC_BYTE_TWO_CARD_DOWNLOAD_WRK
                                                End If
                                                ' Runs only after at least one record was appended,
                                                ' since the first record raises UBound(abySave)
                                                ' above 0. The select uses P1 &H02, so it works
                                                ' within the directory the last read left current.
                                                If SelectFile(CardReference, CardProtocol, LOC_BYTE_ONE_TACHOGRAPH, iLocByteTwo, sError) Then
                                                    ' This writes 4 bytes at offset 0: the seconds from
                                                    ' 1970-01-01 to the UTC time now, as hex. For
                                                    ' 1,000,000,000 seconds Hex gives "3B9ACA00",
                                                    ' written as 3B 9A CA 00. The write comes after
                                                    ' SingleCardDownloadComplete, and its outcome is
                                                    ' passed to no event.
                                                    UpdateBinary(CardReference, CardProtocol, 4, Hex(DateDiff("s", DATE_ORIGIN, Date.UtcNow, FirstDayOfWeek.Sunday)))

                                                End If

                                            End If

                                        End If
                                    End If
                                End If
                            End If

                        End If

                        ' Ends and disconnects for each reader that passed InitialiseReader,
                        ' except when a failed file read or an exception has already left the
                        ' loop.
                        EndTransaction()

                    End If 'Initialise Reader

                End If

            Next i

        Catch ex As Exception
            ' We should not really swallow exceptions but we are never told if we busted a card download
            Dim message As String = ex.Message & " " & sCustomerID
            ' An exception from any command, such as the Err.Raise calls in GetChallenge and
            ' ExternalAuthenticate, lands here: it is traced, no ReadError is raised, later
            ' readers are skipped and AllPossibleCardsDownloaded is suppressed.
            Trace.WriteLine(message)
            bNoErrors = True
        Finally
            If Not bNoErrors Then
                RaiseEvent AllPossibleCardsDownloaded()
            End If
        End Try

        ' Not reached when Abort ends the thread: Abort raises these itself, with code 0.
        RaiseEvent ReturnByteArray(abySave)
        RaiseEvent ReadComplete(1)
        Trace.WriteLine("EXIT : Read Card TF")
    End Sub

    Private Function CanDownloadCardType(ByVal cardType As Integer) As Boolean
        Dim CanDownload As Boolean = False

        ' Only the four known types can pass, each gated by its allow property; 0 and any other
        ' value give False.
        Select Case cardType
            Case DRIVER_CARD
                If Me.allowDriverCardDownload Then CanDownload = True
            Case WORKSHOP_CARD
                If Me.allowWorkshopCardDownload Then CanDownload = True
            Case CONTROL_CARD
                If Me.allowControlCardDownload Then CanDownload = True
            Case COMPANY_CARD
                If Me.allowCompanyCardDownload Then CanDownload = True
        End Select

        Return CanDownload

    End Function

    '*******************************************************************************
    ' Function: UpdateBinary
    '
    ' Description: This function writes data to the card. In this applicaton it used
    ' to write back the download date but could be used to write demographic information
    '
    '*******************************************************************************
    Private Function UpdateBinary(ByVal iCardRef As Integer, ByVal iProtocol As Integer, _
                        ByVal iDataLength As Integer, _
                        ByRef sDataToWrite As String, _
                        Optional ByVal P1 As Byte = 0, Optional ByVal P2 As Byte = 0, _
                        Optional ByVal sError As String = "") As Boolean

        Dim pioSendPci As SCARD_IO_REQUEST

        'This could be for T=1 or T=0
        Dim abyRecv(BYTE_MAX) As Byte
        ' Header plus data: the bound is iDataLength + 4, so 4 data bytes give a 9-byte command
        ' with Lc at index 4 and data at indexes 5 to 8.
        Dim abyCommand(iDataLength + 4) As Byte
        Dim lRetValue As Integer

        abyCommand(0) = &H0
        abyCommand(1) = INS_UPDATE_BINARY
        ' P1 and P2 give the write offset; both default to 0, so the bytes go to the start of the
        ' selected file.
        abyCommand(2) = P1
        abyCommand(3) = P2

        abyCommand(4) = CByte(iDataLength)

        Dim l_i_ByteNumber As Integer
        Dim l_i_i As Integer
        ' Two hex digits are taken at characters 1, 3, 5 and 7 only, so at most four bytes are
        ' written and characters after the eighth are ignored; "0A0B0C0D" gives &H0A, &H0B, &H0C
        ' and &H0D at indexes 5 to 8.
        For l_i_i = 1 To Len(sDataToWrite)
            Select Case l_i_i
                Case 1, 3, 5, 7
                Case Else : Continue For
            End Select

            l_i_ByteNumber += 1
            abyCommand(l_i_ByteNumber + 4) = CByte("&H" & Mid(sDataToWrite, l_i_i, 2))
        Next

        With pioSendPci
            .dwProtocol = iProtocol
            .dbPciLength = Len(pioSendPci)
            lRetValue = SCardTransmit(iCardRef, _
                pioSendPci, _
                abyCommand(0), _
                UBound(abyCommand) - LBound(abyCommand) + 1, _
                pioSendPci, _
                abyRecv(0), _
                UBound(abyRecv) - LBound(abyRecv) + 1)

        End With

    End Function

    '*******************************************************************************
    ' Function: ReadDriverFile
    '
    '
    ' Needs abyAppName to see which card type.
    '*******************************************************************************
    Private Function ReadDriverFile(ByVal FileToRead As Integer, _
                   ByRef abyResult() As Byte, _
                   ByRef abyAppName() As Byte, _
                   Optional ByVal CardReference As Integer = 0) As Boolean

        'Used to hold the file locations.
        Dim bFileChosen As Boolean
        Dim byLocationTwo As Byte, byReturnLength As Byte, bAuth As Boolean

        ' Two kinds of case: ICC, IC, application ID, certificates and the record files return
        ' from their own readers, while the remaining single files only set a location, length and
        ' hash flag for the shared SelectAndReadEF call at the end.
        Select Case FileToRead
            'Driver Files
            Case DriverFileLocations.FILE_LOC_ICC
                If ReadICC(CardReference, CardProtocol, abyResult) Then Return True
            Case DriverFileLocations.FILE_LOC_IC
                If ReadIC(CardReference, CardProtocol, abyResult) Then Return True
            Case DriverFileLocations.FILE_LOC_APPLICATION_ID
                ' Reading this file also refreshes the record counts that the record-file cases
                ' below rely on.
                If ReadApplicationIdentification(abyResult, abyAppName) Then Return True Else Return False
            Case DriverFileLocations.FILE_LOC_CARD_CERT
                If ReadCardCertificate(CardReference, CardProtocol, abyResult, abyAppName) Then Return True Else Return False
            Case DriverFileLocations.FILE_LOC_CA_CERT
                If ReadCACertificate(CardReference, CardProtocol, abyResult, abyAppName) Then Return True Else Return False
            Case DriverFileLocations.FILE_LOC_IDENTIFICATION
                byLocationTwo = LOC_BYTE_TWO_IDENTIFICATION
                byReturnLength = EXPECTED_LENGTH_IDENTIFICATION_DRI
                bFileChosen = True
                bAuth = True
            Case DriverFileLocations.FILE_LOC_DRIVING_LICENCE_INFO
                byLocationTwo = LOC_BYTE_TWO_DRIVER_LICENCE_INFO
                byReturnLength = EXPECTED_LENGTH_DRIVER_LICENCE_INFO
                bFileChosen = True
                bAuth = True
            Case DriverFileLocations.FILE_LOC_EVENTS_DATA
                ' Events and faults are read as NoOfEvents or NoOfFaults records times the group
                ' count, with no extra bytes.
                If ReadMultiFile(CardReference, CardProtocol, _
                   LOC_BYTE_TWO_EVENTS_DATA, _
                   EXPECTED_LENGTH_EVENTS_DATA, abyResult, abyAppName, NoOfEvents, 0, GROUP_RECS_EVENTS) Then Return True

            Case DriverFileLocations.FILE_LOC_FAULTS_DATA
                If ReadMultiFile(CardReference, CardProtocol, _
                   LOC_BYTE_TWO_FAULTS_DATA, _
                   EXPECTED_LENGTH_FAULTS_DATA, abyResult, abyAppName, NoOfFaults, 0, GROUP_RECS_FAULTS) Then Return True

            Case DriverFileLocations.FILE_LOC_DRIVER_ACTIVITY_DATA
                ' Record length 1 times NoOfActivityLength makes the byte count the stored
                ' activity length plus the extra bytes.
                If ReadMultiFile(CardReference, CardProtocol, _
                   LOC_BYTE_TWO_DRIVER_ACTIVITIES, _
                   1, abyResult, abyAppName, NoOfActivityLength, ExtraBytes.EXTRA_BYTES_DRI_ACTS, 1) Then Return True

            Case DriverFileLocations.FILE_LOC_VEHICLES_USED
                If ReadMultiFile(CardReference, CardProtocol, _
                   LOC_BYTE_TWO_VEHICLES_USED, _
                   EXPECTED_LENGTH_VEHICLES_USED, abyResult, abyAppName, NoOfVehicleRecs, ExtraBytes.EXTRA_BYTES_VEHICLES_USED, 1) Then Return True

            Case DriverFileLocations.FILE_LOC_PLACES
                If ReadMultiFile(CardReference, CardProtocol, _
                   LOC_BYTE_TWO_PLACES, _
                   EXPECTED_LENGTH_PLACES, abyResult, abyAppName, NoOfPlaceRecs, ExtraBytes.EXTRA_BYTES_PLACES, 1) Then Return True

            Case DriverFileLocations.FILE_LOC_SPECIFIC_CONDITIONS
                ' A record count of 0 makes ReadMultiFile read just the expected length.
                If ReadMultiFile(CardReference, CardProtocol, _
                   LOC_BYTE_TWO_SPECIFIC_CONDITIONS, _
                   EXPECTED_LENGTH_SPEC_COND_DRI, abyResult, abyAppName, 0, 0, 1) Then Return True

            Case DriverFileLocations.FILE_LOC_CURRENT_USAGE
                byLocationTwo = LOC_BYTE_TWO_CARD_CURRENT_USE
                byReturnLength = EXPECTED_LENGTH_CARD_CURRENT_USE
                bFileChosen = True
                bAuth = True

            Case DriverFileLocations.FILE_LOC_CONTROL_ACTIVITY_DATA
                byLocationTwo = LOC_BYTE_TWO_CONTROLER_ACTIVITY
                byReturnLength = EXPECTED_LENGTH_CONTROL_ACTIVITY
                bFileChosen = True
                bAuth = True

            ' Not in the driver list, so only iFileID reaches it, and it is read without a hash
            ' because bAuth stays False.
            Case DriverFileLocations.FILE_LOC_CARD_DOWNLOAD
                byLocationTwo = LOC_BYTE_TWO_CARD_DOWNLOAD_DRI
                byReturnLength = EXPECTED_LENGTH_CARD_DOWNLOAD_DRI
                bFileChosen = True

            ' Unknown IDs, and known IDs whose reader fails, return the default False, which
            ' ReadCardTF reports as ReadError.
            Case Else
                ReadDriverFile = False

        End Select

        ' bAuth becomes bSigned, so these files are hashed by the card between the select and the
        ' read.
        If bFileChosen Then

            If SelectAndReadEF(True, _
                               LOC_BYTE_ONE_TACHOGRAPH, _
                               byLocationTwo, _
                               byReturnLength, _
                               abyResult, abyAppName, , , , bAuth) Then Return True

        End If
    End Function

    '*******************************************************************************
    ' Function: ReadWorkshopFile
    '
    ' Needs abyAppName to see which card type.
    '*******************************************************************************
    Private Function ReadWorkshopFile(ByVal FileToRead As Integer, _
                                     ByRef abyResult() As Byte, _
                                     ByRef abyAppName() As Byte) As Boolean

        Dim byLocationTwo As Byte, byReturnLength As Byte
        Dim bFileChosen As Boolean, bAuth As Boolean

        ' Lets the message loop run between files so a UI on this thread stays responsive;
        ' handlers for queued window messages can run here, in the middle of a card transaction.
        Application.DoEvents()

        Select Case FileToRead
            'Workshop Files
            Case WorkshopFileLocations.FILE_LOC_ICC
                If ReadICC(CardReference, CardProtocol, abyResult) Then Return True
            Case WorkshopFileLocations.FILE_LOC_IC
                If ReadIC(CardReference, CardProtocol, abyResult) Then Return True
            Case WorkshopFileLocations.FILE_LOC_APPLICATION_ID
                ' The workshop variant also stores the calibration record count from byte &HA.
                If ReadApplicationIdentificationWS(abyResult, abyAppName) Then Return True Else Return False
            Case WorkshopFileLocations.FILE_LOC_CARD_CERT
                If ReadCardCertificate(CardReference, CardProtocol, abyResult, abyAppName) Then Return True Else Return False
            Case WorkshopFileLocations.FILE_LOC_CA_CERT
                If ReadCACertificate(CardReference, CardProtocol, abyResult, abyAppName) Then Return True Else Return False
            Case WorkshopFileLocations.FILE_LOC_IDENTIFICATION
                byLocationTwo = LOC_BYTE_TWO_IDENTIFICATION
                byReturnLength = EXPECTED_LENGTH_IDENTIFICATION_WRK
                bFileChosen = True
                bAuth = True
            Case WorkshopFileLocations.FILE_LOC_CARD_DOWNLOAD
                byLocationTwo = LOC_BYTE_TWO_CARD_DOWNLOAD_WRK
                byReturnLength = EXPECTED_LENGTH_CARD_DOWNLOAD_WRK
                bFileChosen = True
            Case WorkshopFileLocations.FILE_LOC_CALIBRATION
                ' Calibration size is NoOfCalibRecs records of the expected length plus the extra
                ' bytes.
                If ReadMultiFile(CardReference, CardProtocol, _
                   LOC_BYTE_TWO_CALIBRATION, _
                   EXPECTED_LENGTH_CALIBRATION, abyResult, abyAppName, NoOfCalibRecs, ExtraBytes.EXTRA_BYTES_CALIBRATION, 1) Then Return True
            ' Not in the workshop list; only iFileID reaches it.
            Case WorkshopFileLocations.FILE_LOC_SENSOR_INSTALLATION
                byLocationTwo = LOC_BYTE_TWO_SENSOR_INST_DATA
                byReturnLength = EXPECTED_LENGTH_SENSOR_INST_DATA
                bFileChosen = True
                bAuth = True
            Case WorkshopFileLocations.FILE_LOC_EVENTS_DATA
                If ReadMultiFile(CardReference, CardProtocol, _
                   LOC_BYTE_TWO_EVENTS_DATA, _
                   EXPECTED_LENGTH_EVENTS_DATA, abyResult, abyAppName, NoOfEvents, 0, GROUP_RECS_EVENTS) Then Return True

            Case WorkshopFileLocations.FILE_LOC_FAULTS_DATA
                If ReadMultiFile(CardReference, CardProtocol, _
                   LOC_BYTE_TWO_FAULTS_DATA, _
                   EXPECTED_LENGTH_FAULTS_DATA, abyResult, abyAppName, NoOfFaults, 0, GROUP_RECS_FAULTS) Then Return True

            Case WorkshopFileLocations.FILE_LOC_DRIVER_ACTIVITY_DATA
                If ReadMultiFile(CardReference, CardProtocol, _
                   LOC_BYTE_TWO_DRIVER_ACTIVITIES, _
                   1, abyResult, abyAppName, NoOfActivityLength, ExtraBytes.EXTRA_BYTES_DRI_ACTS, 1) Then Return True

            Case WorkshopFileLocations.FILE_LOC_VEHICLES_USED
                If ReadMultiFile(CardReference, CardProtocol, _
                   LOC_BYTE_TWO_VEHICLES_USED, _
                   EXPECTED_LENGTH_VEHICLES_USED, abyResult, abyAppName, NoOfVehicleRecs, ExtraBytes.EXTRA_BYTES_VEHICLES_USED, 1) Then Return True

            Case WorkshopFileLocations.FILE_LOC_PLACES
                If ReadMultiFile(CardReference, CardProtocol, _
                   LOC_BYTE_TWO_PLACES, _
                   EXPECTED_LENGTH_PLACES, abyResult, abyAppName, NoOfPlaceRecs, ExtraBytes.EXTRA_BYTES_PLACES, 1) Then Return True

            Case WorkshopFileLocations.FILE_LOC_SPECIFIC_CONDITIONS
                If ReadMultiFile(CardReference, CardProtocol, _
                   LOC_BYTE_TWO_SPECIFIC_CONDITIONS, _
                   EXPECTED_LENGTH_SPEC_COND_WRK, abyResult, abyAppName, 0, 0, 1) Then Return True

            Case WorkshopFileLocations.FILE_LOC_CURRENT_USAGE
                byLocationTwo = LOC_BYTE_TWO_CARD_CURRENT_USE
                byReturnLength = EXPECTED_LENGTH_CARD_CURRENT_USE
                bFileChosen = True
                bAuth = True

            Case WorkshopFileLocations.FILE_LOC_CONTROL_ACTIVITY_DATA
                byLocationTwo = LOC_BYTE_TWO_CONTROLER_ACTIVITY
                byReturnLength = EXPECTED_LENGTH_CONTROL_ACTIVITY
                bFileChosen = True
                bAuth = True

            Case Else
                ReadWorkshopFile = False

        End Select

        If bFileChosen Then

            If SelectAndReadEF(True, _
                               LOC_BYTE_ONE_TACHOGRAPH, _
                               byLocationTwo, _
                               byReturnLength, _
                               abyResult, abyAppName, , , , bAuth) Then Return True

        End If

    End Function

    '*******************************************************************************
    ' Function: ReadControlCompanyFile
    ' Description: This function handles information retrieval from company and
    '  control cards.
    '*******************************************************************************
    Private Function ReadControlCompanyFile(ByVal FileToRead As Integer, _
                                            ByRef abyResult() As Byte, _
                                            ByRef abyAppName() As Byte) As Boolean

        Application.DoEvents()

        Select Case FileToRead
            'Company and Control Files
            Case CompanyFileLocations.FILE_LOC_ICC
                If ReadICC(CardReference, CardProtocol, abyResult) Then Return True

            Case CompanyFileLocations.FILE_LOC_IC
                If ReadIC(CardReference, CardProtocol, abyResult) Then Return True

            Case CompanyFileLocations.FILE_LOC_APPLICATION_ID
                ' Sets NoOfControlActivityRecs, which sizes both controller activity reads below.
                If ReadApplicationIdentificationCC(abyResult, abyAppName) Then Return True Else Return False
            Case CompanyFileLocations.FILE_LOC_CARD_CERT
                If ReadCardCertificate(CardReference, CardProtocol, abyResult, abyAppName) Then Return True Else Return False
            Case CompanyFileLocations.FILE_LOC_CA_CERT
                If ReadCACertificate(CardReference, CardProtocol, abyResult, abyAppName) Then Return True Else Return False
                'Company Specific Data
            Case CompanyFileLocations.FILE_LOC_CONTROLER_ACT_DATA_COM

                ' CreateFileTypeCollections adds this ID only for COMPANY_CARD, and the control ID
                ' below only for CONTROL_CARD.
                If ReadMultiFile(CardReference, CardProtocol, _
                 LOC_BYTE_TWO_CONT_ACT_DATA_COMPANY, EXPECTED_LENGTH_CONTROL_ACT_DATA, _
                 abyResult, abyAppName, NoOfControlActivityRecs, ExtraBytes.EXTRA_BYTES_CONTROLLER_ACT, 1) Then Return True

            Case CompanyFileLocations.FILE_LOC_CONTROLER_ACT_DATA_CON
                If ReadMultiFile(CardReference, CardProtocol, _
                 LOC_BYTE_TWO_CONT_ACT_DATA_CONTROL, _
                 EXPECTED_LENGTH_CONTROL_ACT_DATA, _
                 abyResult, abyAppName, NoOfControlActivityRecs, ExtraBytes.EXTRA_BYTES_CONTROLLER_ACT, 1) Then Return True

            Case CompanyFileLocations.FILE_LOC_IDENTIFICATION

                ' Needs a challenge and external authentication first; a refusing status there
                ' raises an error that ends the whole read in ReadCardTF's catch. Not in the list,
                ' so only iFileID reaches it.
                If ReadIdentification(abyResult, abyAppName) Then Return True Else Return False

            Case Else

                ReadControlCompanyFile = False

        End Select

    End Function

    '*******************************************************************************
    ' Function: ReadICC
    '
    '*******************************************************************************
    Private Function ReadICC(ByRef CardReference As Integer, ByRef CardProtocol As Integer, ByRef abyResult() As Byte) As Boolean

        ' InTachoFile False skips the application select; appName only fills the parameter, and no
        ' hash is made.
        If SelectAndReadEF(False, _
                    LOC_BYTE_ONE_ICC, _
                    LOC_BYTE_TWO_ICC, EXPECTED_LENGTH_ICC, _
                    abyResult, appName) Then

            Return True

        End If

    End Function
    '*******************************************************************************
    ' Function: ReadIC
    '
    '*******************************************************************************
    Private Function ReadIC(ByRef CardReference As Integer, ByRef CardProtocol As Integer, ByRef abyResult() As Byte) As Boolean

        ' Same pattern as ReadICC, with the IC location and length.
        If SelectAndReadEF(False, _
                    LOC_BYTE_ONE_IC, _
                    LOC_BYTE_TWO_IC, EXPECTED_LENGTH_IC, _
                    abyResult, appName) Then

            Return True

        End If

    End Function

    '*******************************************************************************
    ' Function: ReadCardCertificate
    '
    '*******************************************************************************
    Private Function ReadCardCertificate(ByRef CardReference As Integer, ByRef CardProtocol As Integer, ByRef abyResult() As Byte, ByRef abyAppName() As Byte) As Boolean

        ' Selects the application by abyAppName, then the certificate file; certificates are read
        ' without a hash.
        If SelectAndReadEF(True, _
                    LOC_BYTE_ONE_CARD_CERTIFICATE, _
                    LOC_BYTE_TWO_CARD_CERTIFICATE, EXPECTED_LENGTH_CARD_CERTIFICATE, _
                    abyResult, abyAppName) Then

            Return True

        End If

    End Function

    '*******************************************************************************
    ' Function: ReadCACertificate
    '
    '*******************************************************************************
    Private Function ReadCACertificate(ByRef CardReference As Integer, ByRef CardProtocol As Integer, ByRef abyResult() As Byte, ByRef abyAppName() As Byte) As Boolean

        If SelectAndReadEF(True, _
                    LOC_BYTE_ONE_CA_CERTIFICATE, _
                    LOC_BYTE_TWO_CA_CERTIFICATE, EXPECTED_LENGTH_CA_CERTIFICATE, _
                    abyResult, abyAppName) Then

            Return True

        End If

    End Function

    '*******************************************************************************
    ' Function: ReadMultiFile
    '
    '*******************************************************************************
    Private Function ReadMultiFile(ByRef CardReference As Integer, ByRef CardProtocol As Integer, _
                                   ByVal LocationByteTwo As Byte, ByVal ExpectedLen As Integer, _
                                   ByRef abyResult() As Byte, ByRef abyAppName() As Byte, _
                                   Optional ByVal NumberOfRecs As Integer = 0, _
                                   Optional ByVal ExtraBytes As Integer = 0, _
                                   Optional ByVal NoOfGroupRecs As Integer = 1) As Boolean

        Dim NoOfReads, TempLen, iLen, TempStorage As Integer, HighByte As Double, Offset As Byte
        Dim TempResult() As Byte = {0}

        Application.DoEvents()

        '
        'Calculate the total length to be read in.
        '
        If NumberOfRecs > 0 Then
            ' Example: 10 records of 24 bytes in 2 groups plus 4 extra bytes gives 10 * 24 * 2 + 4
            ' = 484 bytes. With a count of 0, for example when the application identification file
            ' has not been read, only one record length plus extra bytes is read.
            iLen = (ExpectedLen * NumberOfRecs * NoOfGroupRecs) + ExtraBytes
        Else
            iLen = ExpectedLen + ExtraBytes
        End If

        ' Files longer than 255 bytes are read in passes. HighByte holds the number of full
        ' 255-byte passes before the last, and the last pass reads the remaining 1 to 255 bytes,
        ' TempLen. For 600 bytes this gives 255 bytes at offset 0, 255 at offset 255, then 90 at
        ' offset 510; for 510 bytes, 255 at offset 0 and 255 at offset 255.
        If iLen > 255 Then
            HighByte = (iLen - 1) / 255
            RoundDown(HighByte)
            ' For the 484-byte example HighByte is 1 after rounding down 483 / 255, so TempLen is
            ' 229 and two passes read 255 and 229 bytes; 256 bytes give passes of 255 and 1.
            TempLen = iLen - (HighByte * 255)
        Else
            TempLen = iLen
        End If

        For i As Integer = 1 To HighByte + 1

            Offset = &HFF
            ' Offset holds the length requested from ReadBinary, not a position: &HFF for full
            ' passes and TempLen for the last.
            If i = HighByte + 1 Then Offset = CType(TempLen, Byte)

            ' The position goes in P1 and P2, built by GetHexLorR from (i - 1) * 255 with the True
            ' call filling P1. Every pass selects the application and file again and hashes, since
            ' InTachoFile and bSigned are both True.
            If SelectAndReadEF(True, LOC_BYTE_ONE_TACHOGRAPH, LocationByteTwo, Offset, abyResult, abyAppName, _
                               CByte("&H" & GetHexLorR((i - 1) * 255, True)), _
                               CByte("&H" & GetHexLorR((i - 1) * 255, False)), , True) = True Then

                ' Each pass returns its data plus one trailing element, so growing TempResult by
                ' UBound(abyResult) keeps one spare zero at the end. For 484 bytes TempResult
                ' starts as {0}, grows to 256 elements with data at 0 to 254, then to 485 with
                ' data at 255 to 483; its UBound of 484 equals the byte count InsertData expects.
                TempStorage = UBound(TempResult)

                ReDim Preserve TempResult(TempStorage + UBound(abyResult))

                For iCount As Integer = 0 To UBound(abyResult) - 1
                    TempResult(((i - 1) * 255) + iCount) = abyResult(iCount)
                Next

            Else
                ' A failed pass returns False, leaving abyResult as the last successful read
                ' produced it rather than the collected data.
                Exit Function
            End If

        Next

        ' Only after every pass succeeds does abyResult take the collected array.
        abyResult = TempResult

        ReadMultiFile = True

    End Function

    '*******************************************************************************
    ' Function: ReadApplicationIdentification
    '
    ' This function extracts the data lengths from file 501 for facilitating the
    ' detection of card type.
    '*******************************************************************************
    Private Function ReadApplicationIdentification(ByRef abyResult() As Byte, ByRef abyAppName() As Byte) As Boolean

        If SelectAndReadEF(True, _
            LOC_BYTE_ONE_TACHOGRAPH, _
            LOC_BYTE_TWO_APPLICATION_ID, EXPECTED_LENGTH_APPLICATION_ID_DRI, _
            abyResult, abyAppName, , , , True) Then

            ' Counts from fixed offsets: events at &H3, faults at &H4, activity length big-endian
            ' in &H5 and &H6, vehicle records in &H7 and &H8, places at &H9. The 16-bit values are
            ' built as hex text, so bytes &H12 and &H34 give "&H1234", which is 4660.
            NoOfEvents = abyResult(&H3)
            NoOfFaults = abyResult(&H4)
            NoOfActivityLength = CInt("&H" & GetHexChar(abyResult(&H5)) & GetHexChar(abyResult(&H6)))
            NoOfVehicleRecs = CInt("&H" & GetHexChar(abyResult(&H7)) & GetHexChar(abyResult(&H8)))
            NoOfPlaceRecs = abyResult(&H9)

            Return True
        End If

    End Function

    '*******************************************************************************
    ' Function: ReadApplicationIdentificationWS
    '
    ' This function extracts the data lengths from file 501 for facilitating the
    ' detection of card type.
    '*******************************************************************************
    Private Function ReadApplicationIdentificationWS(ByRef abyResult() As Byte, ByRef abyAppName() As Byte) As Boolean


        If SelectAndReadEF(True, _
            LOC_BYTE_ONE_TACHOGRAPH, _
            LOC_BYTE_TWO_APPLICATION_ID, EXPECTED_LENGTH_APPLICATION_ID_WRK, _
            abyResult, abyAppName, , , , True) Then

            NoOfEvents = abyResult(&H3)
            NoOfFaults = abyResult(&H4)
            NoOfActivityLength = CInt("&H" & GetHexChar(abyResult(&H5)) & GetHexChar(abyResult(&H6)))
            NoOfVehicleRecs = CInt("&H" & GetHexChar(abyResult(&H7)) & GetHexChar(abyResult(&H8)))
            NoOfPlaceRecs = abyResult(&H9)
            ' The workshop layout adds the calibration record count at &HA.
            NoOfCalibRecs = abyResult(&HA)

            Return True
        End If

    End Function

    '*******************************************************************************
    ' Function: ReadApplicationIdentificationCC
    '
    '*******************************************************************************
    Private Function ReadApplicationIdentificationCC(ByRef abyResult() As Byte, ByRef abyAppName() As Byte) As Boolean

        If SelectAndReadEF(True, _
            LOC_BYTE_ONE_TACHOGRAPH, _
            LOC_BYTE_TWO_APPLICATION_ID, EXPECTED_LENGTH_APPLICATION_ID_CON, _
            abyResult, abyAppName, , , , True) Then

            ' Controller activity record count, big-endian in bytes &H3 and &H4: &H00 and &H0C
            ' give 12.
            NoOfControlActivityRecs = CInt("&H" & GetHexChar(abyResult(&H3)) & GetHexChar(abyResult(&H4)))

            Return True
        End If

    End Function

    '*******************************************************************************
    ' Function: ReadIdentification
    '
    ' Purpose: Reads the Identification file which includes information regarding the
    ' owners of the card.
    '*******************************************************************************
    Private Function ReadIdentification(ByRef abyResult() As Byte, ByRef abyAppName() As Byte) As Boolean

        ' Before we can read the Identification file we need to
        ' perform external authentication as the card is set up in this way.
        If _
            GetChallenge(CardReference, _
                         CardProtocol, _
                         abyResult) Then
            ' GetChallenge first fills abyResult with the challenge, which the read below
            ' replaces. Most refusing statuses in either command raise an error rather than return
            ' False, so those failures leave through ReadCardTF's catch.
            If _
                ExternalAuthenticate(CardReference, _
                                     CardProtocol) Then

                If SelectAndReadEF(True, _
                                      LOC_BYTE_ONE_TACHOGRAPH, _
                                      LOC_BYTE_TWO_IDENTIFICATION, EXPECTED_LENGTH_IDENTIFICATION_COM, _
                                      abyResult, abyAppName, , , , True) Then

                    ReadIdentification = True
                End If

            End If
        End If

    End Function

    '*******************************************************************************
    ' Function: ExternalAuthenticate
    '
    '
    '*******************************************************************************
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Private Function ExternalAuthenticate(ByVal lCardRef As Integer, _
                                          ByVal iProtocol As Integer, _
                                          Optional ByVal sError As String = "", _
                                          Optional ByRef sResponse As String = "") As Boolean

        Dim pioSendPci As SCARD_IO_REQUEST
        Dim abyResponse(BYTE_MAX) As Byte
        Dim lRetValue As Integer
        ' 133-byte command: the five header bytes with Lc &H80 (128) at index 4, then 128 data
        ' bytes.
        Dim abyCommand(132) As Byte

        abyCommand(0) = &H0
        abyCommand(1) = INS_EXTERNAL_AUTHENTICATE
        abyCommand(2) = &H0
        abyCommand(3) = &H0
        abyCommand(4) = &H80

        With pioSendPci
            .dwProtocol = iProtocol
            .dbPciLength = Len(pioSendPci)
            lRetValue = SCardTransmit(lCardRef, _
                   pioSendPci, abyCommand(0), _
                   UBound(abyCommand) - LBound(abyCommand) + 1, _
                   pioSendPci, abyResponse(0), _
                   UBound(abyResponse) - LBound(abyResponse) + 1)
            ' Success needs SW1 &H90. A listed SW1 with its expected SW2 raises with a specific
            ' text, a listed SW1 with any other SW2 returns False without raising, and an unlisted
            ' SW1 raises.
            If lRetValue = 0 Then
                Select Case abyResponse(0)
                    Case &H90
                        ExternalAuthenticate = True
                    Case &H64
                        If abyResponse(1) = 0 Then
                            ' sError is ByVal, so the message reaches the caller only inside the
                            ' raised error.
                            sError = "Error when using ExternalAuthenticate." & vbCrLf & "Selected private key is corrupted."
                            Err.Raise(vbObjectError, "ExternalAuthenticate", sError)
                        End If
                    Case &H65
                        If abyResponse(1) = &H81 Then
                            sError = "Error when using ExternalAuthenticate." & vbCrLf & "Selected private key is corrupted."
                            Err.Raise(vbObjectError, "ExternalAuthenticate", sError)
                        End If
                    Case &H66
                        If abyResponse(1) = &H88 Then
                            sError = "Error when using ExternalAuthenticate." & vbCrLf & "The verification of the cryptogram is incorrect."
                            Err.Raise(vbObjectError, "ExternalAuthenticate", sError)

                        End If
                    Case &H69
                        If abyResponse(1) = &H85 Then
                            sError = "Error when using ExternalAuthenticate." & vbCrLf & "No 'GET CHALLENGE' was issued."
                            Err.Raise(vbObjectError, "ExternalAuthenticate", sError)

                        End If
                    Case &H6A
                        If abyResponse(1) = &H88 Then
                            sError = "Error when using ExternalAuthenticate." & vbCrLf & "No Private/Public Key is present in the Security Environment."
                            Err.Raise(vbObjectError, "ExternalAuthenticate", sError)

                        End If
                    Case &H6F
                        If abyResponse(1) = 0 Then
                            sError = "Error when using ExternalAuthenticate." & vbCrLf & "Wrong CHA in public key."
                            Err.Raise(vbObjectError, "ExternalAuthenticate", sError)

                        End If
                    Case Else
                        sError = "Error when using ExternalAuthenticate." & vbCrLf & "Unknown error attempting to hash file."
                        Err.Raise(vbObjectError, "ExternalAuthenticate", sError)
                End Select

            Else
                sError = "Error when using ExternalAuthenticate." & vbCrLf & ApiErrorMessage(lRetValue)
                Err.Raise(vbObjectError, "ExternalAuthenticate", sError)

            End If
        End With

    End Function

    '*******************************************************************************
    ' Function: GetChallenge
    '
    ' Issues the GET CHALLENGE command and returns the challenge received from the
    ' card.
    '*******************************************************************************
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Private Function GetChallenge(ByVal iCardRef As Integer, _
                                  ByVal lProtocol As Integer, _
                                  ByRef abyResponse() As Byte, _
                                  Optional ByVal sError As String = "") As Boolean

        Dim pioSendPci As SCARD_IO_REQUEST
        ' Le 8 gives eight challenge bytes at 0 to 7, SW1 at 8 and SW2 at 9.
        Dim abyRecv(9) As Byte, _
            abyCommand(4) As Byte, _
            lRetValue As Integer

        abyCommand(0) = &H0
        abyCommand(1) = INS_GET_CHALLENGE
        abyCommand(2) = &H0
        abyCommand(3) = &H0
        abyCommand(4) = &H8

        With pioSendPci
            .dwProtocol = lProtocol
            .dbPciLength = Len(pioSendPci)
            lRetValue = SCardTransmit(iCardRef, _
                pioSendPci, abyCommand(0), _
                UBound(abyCommand) - LBound(abyCommand) + 1, _
                pioSendPci, abyRecv(0), _
                UBound(abyRecv) - LBound(abyRecv) + 1)

            If lRetValue = 0 Then
                If abyRecv(8) = &H90 Then
                    ' The caller receives nine elements, the challenge plus SW1.
                    abyResponse = abyRecv
                    ReDim Preserve abyResponse(UBound(abyResponse) - 1)
                    GetChallenge = True

                Else

                    ' GetBinaryError raises on its own for most SW1 values; for &H69 with an SW2
                    ' other than &H86 or &H82 it returns an empty string and the Err.Raise here
                    ' raises with that.
                    sError = GetBinaryError("GetChallenge", abyRecv(0), abyRecv(1))
                    Err.Raise(vbObjectError, "GetChallenge", sError)

                End If

            Else
                sError = "Error when using UPDATE BINARY:" & vbCrLf & ApiErrorMessage(lRetValue)
                Err.Raise(vbObjectError, "GetChallenge", sError)

            End If

        End With

    End Function

    '*******************************************************************************
    ' Function: GetBinaryError
    ' This will get the error from a bytearray object.
    '*******************************************************************************
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Private Function GetBinaryError(ByVal sFunc As String, _
                                    ByVal SW1 As Byte, _
                                    ByVal SW2 As Byte) As String

        GetBinaryError = ""
        ' Each recognised case sets the text and raises it with Err.Raise; an unrecognised SW1
        ' falls through to the generic message and is raised too, so only &H69 with another SW2
        ' returns without raising.
        Select Case SW1

            Case &H69

                If SW2 = &H86 Then
                    GetBinaryError = "Error when using " & sFunc & "." & vbCrLf & _
                                     "No file has been selected."
                    Err.Raise(vbObjectError, "GetBinaryError", GetBinaryError)
                End If
                If SW2 = &H82 Then
                    GetBinaryError = "Error when using " & sFunc & "." & vbCrLf & _
                                     "Access Control is not permitted, try using encryption."
                    Err.Raise(vbObjectError, "GetBinaryError", GetBinaryError)
                End If
                Exit Function

            Case &HB0

                GetBinaryError = "Error when using " & sFunc & "." & vbCrLf & _
                                 "Selected offset is not compatible."
                Err.Raise(vbObjectError, "GetBinaryError", GetBinaryError)
                Exit Function

            Case &H67, &H6C

                GetBinaryError = "Error when using " & sFunc & "." & vbCrLf & _
                                 "The size of data to be read is not compatible."
                Err.Raise(vbObjectError, "GetBinaryError", GetBinaryError)
                Exit Function

            Case &H64, &H65

                GetBinaryError = "Error when using " & sFunc & "." & vbCrLf & _
                                 "The selected file is corrupted."
                Err.Raise(vbObjectError, "GetBinaryError", GetBinaryError)
                Exit Function

            Case &H62

                GetBinaryError = "Error when using " & sFunc & "." & vbCrLf & _
                                 "Integrity error."
                Err.Raise(vbObjectError, "GetBinaryError", GetBinaryError)
                Exit Function

        End Select

        GetBinaryError = "Error when using " & sFunc & "." & vbCrLf & _
                                 "Unknown error attempting to " & sFunc & "."
        Err.Raise(vbObjectError, "GetBinaryError", GetBinaryError)

    End Function

    '*******************************************************************************
    ' Function: GetHexChar
    '
    ' This straightforward function is used to return a two digit string value.
    ' Normally called from a more complex, higher function.
    '*******************************************************************************
    Private Function GetHexChar(ByVal iInBuffer As Integer) As String
        GetHexChar = ""
        ' Two padding steps give two hex digits for 0 to 255. The first counts decimal digits: 5
        ' gives "0" then "5". The second checks the hex result: 12 has two decimal digits but Hex
        ' gives "C", padded to "0C"; 200 gives "C8" unchanged, and values above 255 give three or
        ' more digits.
        If Len(CStr(iInBuffer)) = 1 Then
            GetHexChar = GetHexChar & "0"
        End If

        GetHexChar = GetHexChar & Hex(iInBuffer)

        If Len(GetHexChar) = 1 Then
            GetHexChar = "0" & GetHexChar
        End If

    End Function

    '*******************************************************************************
    ' Function: SelectAndReadEF
    '
    ' This function should be called from higher level abstraction routines, the caller
    ' should be worried about what it is doing.
    '
    ' It will return a byte array to the caller - similar to a datareader object.
    '*******************************************************************************
    Private Function SelectAndReadEF(ByVal InTachoFile As Boolean, _
                                    ByVal byLocationOne As Byte, _
                                    ByVal byLocationTwo As Byte, _
                                    ByVal byReturnLength As Byte, _
                                    ByRef abyReturnData() As Byte, _
                                    ByRef abyAppName() As Byte, _
                                    Optional ByVal P1 As Byte = 0, _
                                    Optional ByVal P2 As Byte = 0, _
                                    Optional ByRef sResponse As String = "", _
                                    Optional ByVal bSigned As Boolean = False) As Boolean
        Dim bTachoFileSelected As Boolean

        Trace.WriteLine("ENTRY : SelectAndReadEF")

        ' InTachoFile chooses whether to select the application by name first; with False the read
        ' goes ahead without that step.
        If InTachoFile Then

            bTachoFileSelected = SelectTachoFile(CardReference, CardProtocol, abyAppName, sError)

        Else

            bTachoFileSelected = True

        End If

        ' The file is selected before hashing and before ReadBinary, since the hash works on the
        ' selected file. With bSigned the hash result replaces the application-select result as
        ' the gate for the read.
        If SelectFile(CardReference, CardProtocol, byLocationOne, byLocationTwo, sError) Then
            'Hash File if Required
            If bSigned Then bTachoFileSelected = PerformHashOfFile(CardReference, CardProtocol, sError)

            If bTachoFileSelected Then

                ' P1 and P2 carry the read offset used by ReadMultiFile's passes and are 0 for
                ' other callers; a failed ReadBinary leaves abyReturnData unchanged.
                If ReadBinary(CardReference, CardProtocol, _
                               byReturnLength, _
                               abyReturnData, _
                               sError, P1, P2) Then

                    SelectAndReadEF = True

                End If

            End If

        End If

        Trace.WriteLine("EXIT : SelectAndReadEF")

    End Function

    '*******************************************************************************
    ' Function: PerformHashOfFile
    '
    ' This function provides the single-pass hash of the selected file.
    '*******************************************************************************
    Public Function PerformHashOfFile(ByVal cardRef As Integer, _
                                          ByVal protocol As Integer, Optional ByVal errorMessage As String = Nothing) As Boolean

        Dim pioSendPci As SCARD_IO_REQUEST
        Dim response(BYTE_MAX) As Byte
        Dim retValue As Long

        ' Four bytes only, with no Lc, data or Le, so the card answers with just a status word at
        ' response(0) and response(1).
        Dim abyCommand(3) As Byte

        abyCommand(0) = &H80
        abyCommand(1) = INS_PERFORM_SECURITY_OPERATION
        abyCommand(2) = &H90
        abyCommand(3) = &H0

        With pioSendPci
            .dwProtocol = protocol
            .dbPciLength = Len(pioSendPci)

            retValue = SCardTransmit(cardRef, pioSendPci, abyCommand(0), _
            UBound(abyCommand) - LBound(abyCommand) + 1, _
            pioSendPci, response(0), _
            UBound(response) - LBound(response) + 1)

            ' errorMessage is ByVal, so its texts stay within this call; only the &H64/&H65 case
            ' writes the class field sError.
            If retValue = 0 Then
                Select Case response(0)
                    Case &H64, &H65
                        sError = "Error when using PerformHashOfFile." & vbCrLf & "EF is corrupted."
                    Case &H69
                        If response(1) = &H86 Then
                            errorMessage = "Error when using PerformHashOfFile." & vbCrLf & "Selected file is not transparent."
                        End If
                        If response(1) = &H85 Then
                            errorMessage = "Error when using PerformHashOfFile." & vbCrLf & "No application is selected."
                        End If
                    Case &H90
                        PerformHashOfFile = True
                    Case Else
                        errorMessage = "Error when using PerformHashOfFile." & vbCrLf & "Unknown error attempting to hash file."
                End Select
            Else
                errorMessage = "Error when using PerformHashOfFile." & vbCrLf & ApiErrorMessage(retValue)
            End If

        End With

    End Function

    '*******************************************************************************
    ' Function: SelectTachoFile
    '
    ' Selects the tachograph application on the card by its application name.
    '*******************************************************************************
    Private Function SelectTachoFile( _
                    ByVal iCardRef As Integer, _
                    ByVal iProtocol As Integer, _
                    ByRef abyAppName() As Byte, _
                    Optional ByRef sError As String = "") As Boolean
        Trace.WriteLine("Entry : SelectTachoFile")

        ' Cleared on entry so that afterwards sError describes only this select; callers pass the
        ' class field.
        sError = ""

        Dim pioSendPci As SCARD_IO_REQUEST

        Try

            Dim abyRecv(BYTE_MAX) As Byte
            '&H00, &HA4, &H4, &HC, &H6, abyAppName(0), abyAppname(1),
            '                            abyAppName(2), abyAppName(3), abyAppname(4), abyAppName(5)
            Dim abyCommand(10) As Byte
            Dim lRetValue As Integer

            abyCommand(0) = &H0
            abyCommand(1) = INS_SELECT_FILE
            ' P1 &H04 selects by application name, P2 &H0C asks for no response data, and Lc 6
            ' announces the six name bytes copied next from abyAppName, of which only the first
            ' six elements are used.
            abyCommand(2) = &H4
            abyCommand(3) = &HC
            abyCommand(4) = &H6
            Array.Copy(abyAppName, 0, abyCommand, 5, 6)

            With pioSendPci

                .dwProtocol = iProtocol
                .dbPciLength = Len(pioSendPci)
                lRetValue = SCardTransmit(iCardRef, _
                                       pioSendPci, abyCommand(0), _
                                       UBound(abyCommand) - LBound(abyCommand) + 1, _
                                       pioSendPci, abyRecv(0), _
                                       UBound(abyRecv) - LBound(abyRecv) + 1)

                Trace.WriteLine("SCardTransmit result:" & lRetValue.ToString())

                If lRetValue = 0 Then
                    ' SW1 &H90 is the only success; an exception or a transport failure also
                    ' returns False, the latter with an API error message.
                    Select Case abyRecv(0)
                        Case &H90
                            SelectTachoFile = True
                        Case &H6A
                            If abyRecv(1) = &H82 Then sError = "Error when using SelectFile." & vbCrLf & _
                                                               "No file is present at that location."
                        Case &H67
                            sError = "Error when using SelectFile." & vbCrLf & _
                                     "T=1. Le byte is present."
                        Case &H69
                            sError = "Error when using SelectFile." & vbCrLf & _
                                     "T=0. No response required."
                        Case &H64, &H65
                            sError = "Error when using SelectFile." & vbCrLf & _
                                     "The selected file is corrupted."
                        Case Else

                            sError = "Error when using SelectFile." & vbCrLf & _
                                     "Unknown error attempting to select Tacho File."
                    End Select
                Else
                    sError = "Error when using SelectFile." & vbCrLf & _
                             ApiErrorMessage(lRetValue)
                End If


                If sError.Length > 0 Then
                    Trace.WriteLine(sError)

                End If
            End With

        Catch ex As Exception
            Trace.WriteLine(ex, 2)


        End Try

        Trace.WriteLine("Exit : SelectTachoFile")

    End Function

    '*******************************************************************************
    ' Function: ReadBinary
    '
    ' The function is used to retrieve data from an already selected file on the card.
    ' Of course, before reading EF content a file has to be selected.
    '*******************************************************************************
    Private Function ReadBinary(ByVal lCardRef As Integer, _
                                ByVal lProtocol As Integer, _
                                ByVal byReturnLength As Byte, _
                                ByRef abyResponse() As Byte, _
                                Optional ByRef sError As String = "", _
                                Optional ByVal P1 As Byte = 0, _
                                Optional ByVal P2 As Byte = 0) As Boolean

        Dim pioSendPci As SCARD_IO_REQUEST
        Dim abyRecv() As Byte
        Dim abyCommand(4) As Byte
        Dim lRetValue As Integer

        ' Room for the requested bytes plus SW1 and SW2: 24 requested gives 26 elements, data at 0
        ' to 23 and SW1 at 24.
        ReDim abyRecv(byReturnLength + 1)

        abyCommand(0) = &H0
        abyCommand(1) = INS_READ_BINARY

        abyCommand(2) = P1
        abyCommand(3) = P2
        ' Le is the requested length; P1 and P2 hold the offset, 0 unless ReadMultiFile sets them.
        abyCommand(4) = byReturnLength

        With pioSendPci
            .dwProtocol = lProtocol
            .dbPciLength = Len(pioSendPci)
            lRetValue = SCardTransmit(lCardRef, _
                   pioSendPci, abyCommand(0), _
                   UBound(abyCommand) - LBound(abyCommand) + 1, _
                   pioSendPci, abyRecv(0), _
                   UBound(abyRecv) - LBound(abyRecv) + 1)

            If lRetValue = 0 Then
                ' Success needs SW1 &H90 exactly at index byReturnLength, so a reply of another
                ' length fails; SW2 is not checked and no error text is set on failure.
                If abyRecv(byReturnLength) = &H90 Then
                    abyResponse = abyRecv
                    ' Dropping only SW2 leaves the data followed by SW1, so the returned UBound
                    ' equals the data length, which InsertData and ReadMultiFile rely on.
                    ReDim Preserve abyResponse(UBound(abyResponse) - 1)
                    Return True
                End If
            End If

        End With

    End Function

    '*******************************************************************************
    ' Function: IsCardInReader
    '
    ' Description: This function returns whether a card is present in the given
    ' reader.
    '
    ' Returns: Boolean
    '
    '*******************************************************************************
    Friend Function IsCardInReader(ByVal cardReader As String) As Boolean
        Try
            Dim sStatus As String = ""
            Dim sATR As String = ""
            'We are responsible for determining whether or not the card is present.
            'Thus it should be returned from the function call to whether the
            'status was successfully retrieved, not whether the card is present.
            Dim cardPresent As Boolean = False
            ' GetCardStatus connects before querying the state, so a card that cannot be connected
            ' reads as absent; cardPresent stays False unless the state flags include PRESENT, and
            ' exceptions also give False.
            GetCardStatus(cardReader, sStatus, cardPresent, sATR)
            Trace.WriteLine("CardPresent [" & cardPresent.ToString & "]")
            Return cardPresent
        Catch ex As Exception
            Trace.WriteLine(ex, 2)
            Return False
        End Try

    End Function

    Friend Function GetCardStatus(ByVal sReaderName As String, _
                                  ByRef sStatus As String, ByRef CardIn As Boolean, ByRef sATR As String) As Boolean
        Dim lRet, lTimeout, lCount, lNewContext As Integer
        Dim ReaderState(2) As SCARD_READERSTATEA

        ' Connect and begin a transaction first; the status query only runs when both succeed, and
        ' EndTransaction at the end runs either way.
        If InitialiseCard(sReaderName) Then

            If BeginTransaction() Then

                sATR = ""

                ' This context goes to lNewContext and is released below; the status query and
                ' the release of miContext use the existing context.
                lRet = SCardEstablishContext(SCARD_SCOPE_SYSTEM, 0, 0, lNewContext)

                lCount = 1

                ReaderState(0).szReader = sReaderName & vbNullChar
                ReaderState(0).dwCurrentState = SCARD_STATE_UNAWARE
                ReaderState(0).Initialize()

                ' Queried on miContext with a timeout of 0, so it returns the current state
                ' immediately.
                lRet = SCardGetStatusChangeA(miContext, lTimeout, ReaderState(0), lCount)

                If lRet = SCARD_S_SUCCESS Then
                    ' Only here does CardIn change; the function returns True when the query
                    ' succeeded, not when a card is present.
                    sStatus = GetEventStatus(ReaderState(0).dwEventState, CardIn)
                    GetCardStatus = True
                End If

                lRet = SCardReleaseContext(miContext)
                SCardReleaseContext(lNewContext)
                ' The ended context is forgotten, so the next InitialiseCard establishes a new one.
                miContext = 0

                ' The ATR is taken from the state structure the status call filled, after the
                ' contexts have been released.
                If ReaderState(0).cbAtr > 0 Then
                    sATR = ATRasString(ReaderState(0).rgbAtr, ReaderState(0).cbAtr)
                Else
                    sATR = ""
                End If

                RaiseEvent GetCardStatusEvent(sATR, sStatus) 'Raised to send all info to the display if needed.

            End If
        End If
        ' Runs on every path and disconnects, so the read routines must connect again after
        ' IsCardInReader.
        EndTransaction()

    End Function

    '*******************************************************************************
    ' Function: ATRasString
    '
    ' Description: This function returns a string value for proper screen display of
    ' the ATR sequence.
    '
    '*******************************************************************************
    Private Function ATRasString(ByVal abytArray As System.Array, ByVal iArraySize As Integer) As String
        Dim iLoop As Integer

        ATRasString = ""
        For iLoop = 0 To iArraySize - 1
            If iLoop <> 0 And (iLoop Mod 8) = 0 Then
                ATRasString += ""
            ElseIf iLoop <> 0 And (iLoop Mod 4) = 0 Then
                ATRasString += ""
            End If
            ' Each byte becomes two upper-case hex digits and a space: &H3B, &H0F gives "3B 0F ",
            ' with the trailing space kept.
            If abytArray(iLoop) = 0 Then
                ATRasString += "00 "
            ElseIf 16 > abytArray(iLoop) Then
                ATRasString += "0" & Hex(abytArray(iLoop)) & " "
            Else
                ATRasString += Hex(abytArray(iLoop)) & " "
            End If
        Next

    End Function

    '*******************************************************************************
    ' Function: GetEventStatus
    '
    ' Description: This function returns a string value for proper screen display of
    ' the event status.
    '
    '*******************************************************************************
    Private Function GetEventStatus(ByVal dwEventState As Integer, _
          Optional ByRef CardIn As Boolean = False) As String
        Dim sStatus As String

        ' Each set flag adds its name on its own line after the hex state; for example &H22 lists
        ' SCARD_STATE_CHANGED and SCARD_STATE_PRESENT.
        sStatus = "Eventstate: 0x" & Hex(dwEventState)
        sStatus = sStatus & vbCrLf

        If dwEventState And SCARD_STATE_UNAWARE Then   '0x00000000
            sStatus = sStatus & "SCARD_STATE_UNAWARE" & vbCrLf
        End If
        If dwEventState And SCARD_STATE_IGNORE Then   '0x00000001
            sStatus = sStatus & "SCARD_STATE_IGNORE" & vbCrLf
        End If
        If dwEventState And SCARD_STATE_CHANGED Then   '0x00000002
            sStatus = sStatus & "SCARD_STATE_CHANGED" & vbCrLf
        End If
        If dwEventState And SCARD_STATE_UNKNOWN Then   '0x00000004
            sStatus = sStatus & "SCARD_STATE_UNKNOWN" & vbCrLf
        End If
        If dwEventState And SCARD_STATE_UNAVAILABLE Then   '0x00000008
            sStatus = sStatus & "SCARD_STATE_UNAVAILABLE" & vbCrLf
        End If
        ' CardIn is changed only by the EMPTY and PRESENT flags; PRESENT is tested later, so with
        ' both set the result is True, and with neither the caller's value stands.
        If dwEventState And SCARD_STATE_EMPTY Then   '0x00000010
            sStatus = sStatus & "SCARD_STATE_EMPTY" & vbCrLf
            CardIn = False
        End If
        If dwEventState And SCARD_STATE_PRESENT Then   '0x00000020
            sStatus = sStatus & "SCARD_STATE_PRESENT" & vbCrLf
            CardIn = True
        End If
        If dwEventState And SCARD_STATE_ATRMATCH Then   '0x00000040
            sStatus = sStatus & "SCARD_STATE_ATRMATCH" & vbCrLf
        End If
        If dwEventState And SCARD_STATE_EXCLUSIVE Then   '0x00000080
            sStatus = sStatus & "SCARD_STATE_EXCLUSIVE" & vbCrLf
        End If
        If dwEventState And SCARD_STATE_INUSE Then   '0x00000100
            sStatus = sStatus & "SCARD_STATE_INUSE" & vbCrLf
        End If
        If dwEventState And SCARD_STATE_MUTE Then   '0x00000200
            sStatus = sStatus & "SCARD_STATE_MUTE" & vbCrLf
        End If
        If dwEventState And SCARD_STATE_UNPOWERED Then   '0x00000400
            sStatus = sStatus & "SCARD_STATE_UNPOWERED" & vbCrLf
        End If

        GetEventStatus = sStatus

    End Function

    '*******************************************************************************
    ' Function: InsertData
    ' Appends a file record (file ID, data flag, length and data) to the download
    ' buffer, followed by its signature where one is required.
    '*******************************************************************************
    Private Sub InsertData(ByVal FileID As Integer, _
                        ByVal IsData As Boolean, _
                        ByVal Length As Integer, _
                        ByRef abyData() As Byte)

        Dim i As Integer

        Dim iSav As Integer = UBound(abySave)
        ' abyData has one element after the data (see ReadBinary), so idat is the last data index.
        Dim idat As Integer = UBound(abyData) - 1

        ' abySave starts as a single zero element (ClearDownloadByteArray or the ReDim in
        ' ReadCardTF), so the first record overwrites index 0; later records begin one past the
        ' last element, after any signature.
        If iSav > 0 Then iSav = iSav + 1 'To avoid having 256 as first element in the array.  0 based.

        ' Record layout: file ID in two bytes, a flag byte (0 for data, 1 otherwise), the length
        ' in two bytes, then the data. For 24 data bytes as the first record the bound is 0 + 5 +
        ' 23 = 28, with the header at 0 to 4 and data at 5 to 28.
        ReDim Preserve abySave(iSav + 5 + idat)
        ' GetHexLorR splits each value into two bytes, the call with True giving the first; the
        ' length below is split the same way.
        abySave(iSav) = CType("&H" & GetHexLorR(FileID, True), Byte)
        abySave(iSav + 1) = CType("&H" & GetHexLorR(FileID), Byte)

        If IsData = True Then
            abySave(iSav + 2) = 0
        Else
            abySave(iSav + 2) = 1
        End If

        abySave(iSav + 3) = CType("&H" & GetHexLorR(Length, True), Byte)
        abySave(iSav + 4) = CType("&H" & GetHexLorR(Length), Byte)

        For i = 0 To idat
            abySave(iSav + i + 5) = abyData(i)
        Next

        ' The signature, when one is made, follows this record directly in abySave.
        InsertSignature(FileID, abySave)

    End Sub

    Private Sub InsertSignature(ByVal iFileID As Integer, ByRef bytData() As Byte)
        'Add the elements to the end of the DLInfo Array.

        Dim abySigna() As Byte = {0}

        ' Only file IDs in this list get a signature record; for any other ID nothing is appended.
        If (iFileID = FILE_LOC_APPLICATION_ID Or _
                           iFileID = FILE_LOC_IDENTIFICATION Or _
                           iFileID = FILE_LOC_DRIVING_LICENCE_INFO Or _
                           iFileID = FILE_LOC_EVENTS_DATA Or _
                           iFileID = FILE_LOC_FAULTS_DATA Or _
                           iFileID = FILE_LOC_DRIVER_ACTIVITY_DATA Or _
                           iFileID = FILE_LOC_VEHICLES_USED Or _
                           iFileID = FILE_LOC_PLACES Or _
                           iFileID = FILE_LOC_CURRENT_USAGE Or _
                           iFileID = FILE_LOC_CONTROL_ACTIVITY_DATA Or _
                           iFileID = FILE_LOC_SPECIFIC_CONDITIONS Or _
                           iFileID = FILE_LOC_CALIBRATION Or _
                           iFileID = FILE_LOC_CONTROLER_ACT_DATA_COM Or _
                           iFileID = FILE_LOC_CONTROLER_ACT_DATA_CON Or _
                           iFileID = FILE_LOC_SENSOR_INSTALL_DATA) Then

            ' Asks for 128 signature bytes (&H80); on failure nothing is appended and no error
            ' reaches the caller, so the record stays without a signature.
            If ComputeDigitalSignature(CardReference, _
                                       CardProtocol, &H80, iFileID, abySigna) Then

                AppendArrays(bytData, abySigna)

            End If

        End If

    End Sub

    Private Sub AppendArrays(ByRef MainArray() As Byte, ByRef AddArray() As Byte)
        Dim lMainElement, lAddElement, i, j As Long

        ' The new bound is both bounds plus 1, keeping every element of both arrays: a 5-element
        ' array (bound 4) and a 130-element one (bound 129) give bound 134, with the added array
        ' at 5 to 134.
        lAddElement = UBound(MainArray) + UBound(AddArray) + 1
        lMainElement = UBound(MainArray)
        ReDim Preserve MainArray(lAddElement)

        j = 0

        For i = lMainElement + 1 To lAddElement
            'Copy the element from the second array to the main array.
            MainArray(i) = AddArray(j)
            j = j + 1
        Next

    End Sub

    Private Function ComputeDigitalSignature( _
                    ByVal iCardRef As Integer, _
                    ByVal iProtocol As Integer, _
                    ByVal byReturnLength As Byte, _
                    ByVal iFileID As Integer, _
                    ByRef abyResponse() As Byte, _
                    Optional ByVal sError As String = "") As Boolean
        Dim pioSendPci As SCARD_IO_REQUEST
        ' 128 signature bytes plus SW1 at 128 and SW2 at 129, matching the &H80 the caller passes
        ' as byReturnLength.
        Dim abyRecv(129) As Byte
        Dim abyCommand(4) As Byte
        Dim lRetValue As Long

        abyCommand(0) = &H0
        abyCommand(1) = INS_PERFORM_SECURITY_OPERATION
        abyCommand(2) = &H9E
        abyCommand(3) = &H9A
        abyCommand(4) = &H80

        With pioSendPci

            .dwProtocol = iProtocol
            .dbPciLength = Len(pioSendPci)
            lRetValue = SCardTransmit(iCardRef, _
                                   pioSendPci, abyCommand(0), _
                                   UBound(abyCommand) - LBound(abyCommand) + 1, _
                                   pioSendPci, abyRecv(0), _
                                   UBound(abyRecv) - LBound(abyRecv) + 1)

            If lRetValue = 0 Then
                ' SW1 is read at index byReturnLength, so the signature must be exactly that long
                ' to count as success.
                Select Case abyRecv(byReturnLength)
                    Case &H64, &H65
                        sError = "Error when using ComputeDigitalSignature." & vbCrLf & _
                                                   "EF is corrupted."
                    Case &H90
                        '
                        'The signature shall be prefixed with a header containing the EF identification and
                        'the length of the DSig(EF) used in the computation of the token. By default this length =
                        '&H80.
                        'fileID || 01 || 00 || 80
                        '
                        Dim abyHeader(4) As Byte

                        abyHeader(0) = CType("&H" & GetHexLorR(iFileID, True), Byte)
                        abyHeader(1) = CType("&H" & GetHexLorR(iFileID), Byte)
                        abyHeader(2) = &H1
                        abyHeader(3) = 0
                        abyHeader(4) = &H80

                        ' Header plus reply: 5 + 130 = 135 elements, bound 134.
                        AppendArrays(abyHeader, abyRecv)

                        abyResponse = abyHeader
                        ' Cutting the bound to 132 drops SW1 and SW2, leaving 133 bytes: the
                        ' header, which follows InsertData's layout with flag 1 and length &H0080,
                        ' then the 128 signature bytes.
                        ReDim Preserve abyResponse(UBound(abyResponse) - 2)

                        Return True

                    Case Else

                        sError = "Error when using ComputeDigitalSignature." & vbCrLf & _
                                                    "Unknown error attempting to hash file."
                End Select
            Else
                sError = "Error when using ComputeDigitalSignature." & vbCrLf & _
                                           ApiErrorMessage(lRetValue)
            End If

        End With

    End Function

    Friend Sub ClearDownloadByteArray()
        ' One zero element is the empty state InsertData expects, and what ReturnByteArray sends
        ' when no card is read.
        ReDim abySave(0)
    End Sub

#End Region
End Class
