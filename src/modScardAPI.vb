' Declares everything needed to talk to smart cards through the Windows winscard.dll API, plus the
' file identifiers, command bytes and expected record lengths used to read tachograph-style cards.
' The usual sequence, per that API, is: open a context with SCardEstablishContext, list readers
' with SCardListReadersA, and open a card handle with SCardConnectA. Commands then go through
' SCardTransmit, optionally inside a Begin/EndTransaction pair, before SCardDisconnect and
' SCardReleaseContext. ParseMultistring splits the null-separated reader list into an array, and
' ApiErrorMessage turns a failing return code into system text. LastError is module-wide state
' that any caller can read or overwrite.
Option Strict Off
Option Explicit On
Module modScardAPI
	'Contains all Declarations for the Smart Card conversation
	
	'Smart Card Style Constants.
	Public Structure GUID
		'If the Field definition includes the MarshalAs attribute with the UnmanagedType.ByValArray type,
		'then the Field must be initialized before calling the function that accepts this structure. To initialize a Field, call the Initialize method.
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)> Public Data1 As Integer
		''' <summary>
		''' The fields are laid out 4 + 2 + 2 + 8 bytes, so a marshalled GUID occupies 16 bytes, the
		''' same size as a native GUID.
		''' </summary>
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I2)> Public Data2 As Short
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I2)> Public Data3 As Short
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=8)> Public Data4() As Byte
		Public Sub Initialize()
			' ReDim Data4(7) creates indices 0 to 7, which is exactly the 8 bytes that SizeConst
			' requires. If Data4 is left unallocated, marshalling fails.
			ReDim Data4(7)
		End Sub
	End Structure
	''' <summary>
	''' Scope values are passed as dwScope to SCardEstablishContext; the context it returns stays
	''' valid until SCardReleaseContext is called on it.
	''' </summary>
	Public Const SCARD_SCOPE_USER As Integer = &H0 'Public Constants definitions
	'Progression
	Public Const SCARD_S_SUCCESS As Integer = 0 ' / completed successfully
	'
	Public Const READER_BUFFER_SIZE As Short = 2048
	''' <summary>
	''' Both SCARD_S_SUCCESS and NO_ERROR are 0, so either can be compared against the Integer every
	''' Declare below returns.
	''' </summary>
	Public Const NO_ERROR As Integer = 0 ' general return code for success
	
	''' <summary>
	''' Message text kept for callers to report through LastError or elsewhere when a reader list
	''' comes back empty.
	''' </summary>
	Public Const ERR_NO_READERS As String = "no readers found"
	'Smart card scope
	Public Const SCARD_SCOPE_TERMINAL As Integer = &H1 'Public Constants definitions
	Public Const SCARD_SCOPE_SYSTEM As Integer = &H2 'Public Constants definitions
	'
	'Std Constants
	Public Const SCARD_AUTOALLOCATE As Integer = -1
	''' <summary>
	''' Each group name ends with two null characters, the terminator of a winscard multi-string, so
	''' it can be passed directly as a one-entry group list.
	''' </summary>
	Public Const SCARD_ALL_READERS As String = "SCard$AllReaders" & vbNullChar & vbNullChar
	Public Const SCARD_DEFAULT_READERS As String = "SCard$DefaultReaders" & vbNullChar & vbNullChar
	Public Const SCARD_LOCAL_READERS As String = "SCard$LocalReaders" & vbNullChar & vbNullChar
	Public Const SCARD_SYSTEM_READERS As String = "SCard$SystemReaders" & vbNullChar & vbNullChar
	''' <summary>
	''' Provider ids are passed as dwProviderId to SCardGetCardTypeProviderNameA and
	''' SCardSetCardTypeProviderNameA.
	''' </summary>
	Public Const SCARD_PROVIDER_PRIMARY As Integer = 1
	Public Const SCARD_PROVIDER_CSP As Integer = 2
	'
	'Protocol
	Public Const SCARD_PROTOCOL_UNDEFINED As Integer = &H0 'Public Constants definitions
	Public Const SCARD_PROTOCOL_T0 As Integer = &H1 'Public Constants definitions
	Public Const SCARD_PROTOCOL_T1 As Integer = &H2 'Public Constants definitions
	Public Const SCARD_PROTOCOL_RAW As Integer = &H10000 'Public Constants definitions
	''' <summary>
	''' T0 Or T1 evaluates to &amp;H1 Or &amp;H2 = 3, so a connect with this mask accepts whichever
	''' of the two protocols the card offers.
	''' </summary>
	Public Const SCARD_PROTOCOL_Tx As Integer = (SCARD_PROTOCOL_T0 Or SCARD_PROTOCOL_T1)
	''' <summary>
	''' &amp;H80000000 does not fit as a positive Integer, so the constant holds -2147483648; only
	''' its bit pattern matters when it is combined with other flags.
	''' </summary>
	Public Const SCARD_PROTOCOL_DEFAULT As Integer = &H80000000 'Public Constants definitions
	''' <summary>
	''' OPTIMAL and UNDEFINED share the value 0, so a returned protocol of 0 cannot tell them apart.
	''' </summary>
	Public Const SCARD_PROTOCOL_OPTIMAL As Integer = &H0 'Public Constants definitions
	'
	'Shared Modes
	Public Const SCARD_SHARE_EXCLUSIVE As Integer = 1
	''' <summary>
	''' Share modes go into dwShareMode of SCardConnectA and SCardReconnect. SHARED lets other
	''' applications open the same reader, while EXCLUSIVE blocks them.
	''' </summary>
	Public Const SCARD_SHARE_SHARED As Integer = 2
	Public Const SCARD_SHARE_DIRECT As Integer = 3
	'
	'Disposition Constants.
	Public Const SCARD_LEAVE_CARD As Integer = 0
	''' <summary>
	''' Dispositions are passed to SCardDisconnect, SCardEndTransaction and SCardReconnect, and say
	''' what happens to the card when the handle or transaction ends.
	''' </summary>
	Public Const SCARD_RESET_CARD As Integer = 1
	Public Const SCARD_UNPOWER_CARD As Integer = 2
	Public Const SCARD_EJECT_CARD As Integer = 3
	'
	' Smart Card Device class.
	Public Const MAXIMUM_ATTR_STRING_LENGTH As Integer = 32
	''' <summary>
	''' A fixed upper limit, exposed for callers that size arrays of reader states.
	''' </summary>
	Public Const MAXIMUM_SMARTCARD_READERS As Integer = 10
	'
	' Smart card states.
	Public Const SCARD_UNKNOWN As Integer = 0
	''' <summary>
	''' These are consecutive values, not bit flags: a state reported by SCardStatusA is exactly one
	''' of them and is compared with =, not And.
	''' </summary>
	Public Const SCARD_ABSENT As Integer = 1
	Public Const SCARD_PRESENT As Integer = 2
	Public Const SCARD_SWALLOWED As Integer = 3
	Public Const SCARD_POWERED As Integer = 4
	Public Const SCARD_NEGOTIABLE As Integer = 5
	Public Const SCARD_SPECIFIC As Integer = 6
	'
	' Power States.
	Public Const SCARD_POWER_DOWN As Integer = 0
	''' <summary>
	''' Power values are sequential codes and cannot be combined.
	''' </summary>
	Public Const SCARD_COLD_RESET As Integer = 1
	Public Const SCARD_WARM_RESET As Integer = 2
	'
	' List Smart Card IOCTLs.
	Public Const FILE_DEVICE_SMARTCARD As Integer = &H310000
	''' <summary>
	''' Each code is the device base plus four times a function number, so POWER is &amp;H310000 + 4
	''' = &amp;H310004 and GET_STATE is &amp;H310000 + 56 = &amp;H310038. These values go into
	''' dwControlCode of SCardControl.
	''' </summary>
	Public Const IOCTL_SMARTCARD_POWER As Integer = (FILE_DEVICE_SMARTCARD + (1 * 4))
	Public Const IOCTL_SMARTCARD_GET_ATTRIBUTE As Integer = (FILE_DEVICE_SMARTCARD + (2 * 4))
	Public Const IOCTL_SMARTCARD_SET_ATTRIBUTE As Integer = (FILE_DEVICE_SMARTCARD + (3 * 4))
	Public Const IOCTL_SMARTCARD_CONFISCATE As Integer = (FILE_DEVICE_SMARTCARD + (4 * 4))
	Public Const IOCTL_SMARTCARD_TRANSMIT As Integer = (FILE_DEVICE_SMARTCARD + (5 * 4))
	Public Const IOCTL_SMARTCARD_EJECT As Integer = (FILE_DEVICE_SMARTCARD + (6 * 4))
	Public Const IOCTL_SMARTCARD_SWALLOW As Integer = (FILE_DEVICE_SMARTCARD + (7 * 4))
	Public Const IOCTL_SMARTCARD_IS_PRESENT As Integer = (FILE_DEVICE_SMARTCARD + (10 * 4))
	Public Const IOCTL_SMARTCARD_IS_ABSENT As Integer = (FILE_DEVICE_SMARTCARD + (11 * 4))
	Public Const IOCTL_SMARTCARD_SET_PROTOCOL As Integer = (FILE_DEVICE_SMARTCARD + (12 * 4))
	Public Const IOCTL_SMARTCARD_GET_STATE As Integer = (FILE_DEVICE_SMARTCARD + (14 * 4))
	Public Const IOCTL_SMARTCARD_GET_LAST_ERROR As Integer = (FILE_DEVICE_SMARTCARD + (15 * 4))
	'
	' List all Smart card attribute values
	Public Const SCARD_CLASS_VENDOR_INFO As Integer = &H10000
	''' <summary>
	''' Class values occupy the upper 16 bits. An attribute id below is its class plus a small tag
	''' in the lower bits, passed as dwAttrId to SCardGetAttrib or SCardSetAttrib.
	''' </summary>
	Public Const SCARD_CLASS_COMMUNICATIONS As Integer = &H20000
	Public Const SCARD_CLASS_PROTOCOL As Integer = &H30000
	Public Const SCARD_CLASS_POWER_MGMT As Integer = &H40000
	Public Const SCARD_CLASS_SECURITY As Integer = &H50000
	Public Const SCARD_CLASS_MECHANICAL As Integer = &H60000
	Public Const SCARD_CLASS_VENDOR_DEFINED As Integer = &H70000
	Public Const SCARD_CLASS_IFD_PROTOCOL As Integer = &H80000
	Public Const SCARD_CLASS_ICC_STATE As Integer = &H90000
	''' <summary>
	''' SYSTEM uses &amp;H7FFF in the upper half, so the ids derived from it, such as DEVICE_UNIT =
	''' &amp;H7FFF0001, stay positive Integers.
	''' </summary>
	Public Const SCARD_CLASS_SYSTEM As Integer = &H7FFF0000
	'
	Public Const SCARD_ATTR_VENDOR_NAME As Integer = SCARD_CLASS_VENDOR_INFO + &H100
	''' <summary>
	''' For example, VENDOR_IFD_TYPE is &amp;H10000 + &amp;H101 = &amp;H10101.
	''' </summary>
	Public Const SCARD_ATTR_VENDOR_IFD_TYPE As Integer = SCARD_CLASS_VENDOR_INFO + &H101
	Public Const SCARD_ATTR_VENDOR_IFD_VERSION As Integer = SCARD_CLASS_VENDOR_INFO + &H102
	Public Const SCARD_ATTR_VENDOR_IFD_SERIAL_NO As Integer = SCARD_CLASS_VENDOR_INFO + &H103
	Public Const SCARD_ATTR_CHANNEL_ID As Integer = SCARD_CLASS_COMMUNICATIONS + &H110
	Public Const SCARD_ATTR_PROTOCOL_TYPES As Integer = SCARD_CLASS_PROTOCOL + &H120
	Public Const SCARD_ATTR_DEFAULT_CLK As Integer = SCARD_CLASS_PROTOCOL + &H121
	Public Const SCARD_ATTR_MAX_CLK As Integer = SCARD_CLASS_PROTOCOL + &H122
	Public Const SCARD_ATTR_DEFAULT_DATA_RATE As Integer = SCARD_CLASS_PROTOCOL + &H123
	Public Const SCARD_ATTR_MAX_DATA_RATE As Integer = SCARD_CLASS_PROTOCOL + &H124
	Public Const SCARD_ATTR_MAX_IFSD As Integer = SCARD_CLASS_PROTOCOL + &H125
	Public Const SCARD_ATTR_POWER_MGMT_SUPPORT As Integer = SCARD_CLASS_POWER_MGMT + &H131
	Public Const SCARD_ATTR_USER_TO_CARD_AUTH_DEVICE As Integer = SCARD_CLASS_SECURITY + &H140
	Public Const SCARD_ATTR_USER_AUTH_INPUT_DEVICE As Integer = SCARD_CLASS_SECURITY + &H142
	Public Const SCARD_ATTR_CHARACTERISTICS As Integer = SCARD_CLASS_MECHANICAL + &H150
	''' <summary>
	''' IFD_PROTOCOL attributes start at tag &amp;H201, so CURRENT_PROTOCOL_TYPE is &amp;H80000 +
	''' &amp;H201 = &amp;H80201.
	''' </summary>
	Public Const SCARD_ATTR_CURRENT_PROTOCOL_TYPE As Integer = SCARD_CLASS_IFD_PROTOCOL + &H201
	Public Const SCARD_ATTR_CURRENT_CLK As Integer = SCARD_CLASS_IFD_PROTOCOL + &H202
	Public Const SCARD_ATTR_CURRENT_F As Integer = SCARD_CLASS_IFD_PROTOCOL + &H203
	Public Const SCARD_ATTR_CURRENT_D As Integer = SCARD_CLASS_IFD_PROTOCOL + &H204
	Public Const SCARD_ATTR_CURRENT_N As Integer = SCARD_CLASS_IFD_PROTOCOL + &H205
	Public Const SCARD_ATTR_CURRENT_W As Integer = SCARD_CLASS_IFD_PROTOCOL + &H206
	Public Const SCARD_ATTR_CURRENT_IFSC As Integer = SCARD_CLASS_IFD_PROTOCOL + &H207
	Public Const SCARD_ATTR_CURRENT_IFSD As Integer = SCARD_CLASS_IFD_PROTOCOL + &H208
	Public Const SCARD_ATTR_CURRENT_BWT As Integer = SCARD_CLASS_IFD_PROTOCOL + &H209
	Public Const SCARD_ATTR_CURRENT_CWT As Integer = SCARD_CLASS_IFD_PROTOCOL + &H20A
	Public Const SCARD_ATTR_CURRENT_EBC_ENCODING As Integer = SCARD_CLASS_IFD_PROTOCOL + &H20B
	Public Const SCARD_ATTR_EXTENDED_BWT As Integer = SCARD_CLASS_IFD_PROTOCOL + &H20C
	Public Const SCARD_ATTR_ICC_PRESENCE As Integer = SCARD_CLASS_ICC_STATE + &H300
	Public Const SCARD_ATTR_ICC_INTERFACE_STATUS As Integer = SCARD_CLASS_ICC_STATE + &H301
	Public Const SCARD_ATTR_CURRENT_IO_STATE As Integer = SCARD_CLASS_ICC_STATE + &H302
	Public Const SCARD_ATTR_ATR_STRING As Integer = SCARD_CLASS_ICC_STATE + &H303
	Public Const SCARD_ATTR_ICC_TYPE_PER_ATR As Integer = SCARD_CLASS_ICC_STATE + &H304
	Public Const SCARD_ATTR_ESC_RESET As Integer = SCARD_CLASS_VENDOR_DEFINED + &HA000
	Public Const SCARD_ATTR_ESC_CANCEL As Integer = SCARD_CLASS_VENDOR_DEFINED + &HA003
	Public Const SCARD_ATTR_ESC_AUTHREQUEST As Integer = SCARD_CLASS_VENDOR_DEFINED + &HA005
	Public Const SCARD_ATTR_MAXINPUT As Integer = SCARD_CLASS_VENDOR_DEFINED + &HA007
	''' <summary>
	''' The _A and _W pairs below are the ANSI and wide-character variants of the same name
	''' attribute.
	''' </summary>
	Public Const SCARD_ATTR_DEVICE_UNIT As Integer = SCARD_CLASS_SYSTEM + &H1
	Public Const SCARD_ATTR_DEVICE_IN_USE As Integer = SCARD_CLASS_SYSTEM + &H2
	Public Const SCARD_ATTR_DEVICE_FRIENDLY_NAME_A As Integer = SCARD_CLASS_SYSTEM + &H3
	Public Const SCARD_ATTR_DEVICE_SYSTEM_NAME_A As Integer = SCARD_CLASS_SYSTEM + &H4
	Public Const SCARD_ATTR_DEVICE_FRIENDLY_NAME_W As Integer = SCARD_CLASS_SYSTEM + &H5
	Public Const SCARD_ATTR_DEVICE_SYSTEM_NAME_W As Integer = SCARD_CLASS_SYSTEM + &H6
	Public Const SCARD_ATTR_SUPRESS_T1_IFS_REQUEST As Integer = SCARD_CLASS_SYSTEM + &H7
	'
	' Reader states.
	Public Const SCARD_STATE_UNAWARE As Integer = 0, SCARD_STATE_IGNORE As Integer = 1
	''' <summary>
	''' Each reader-state value is a distinct bit from &amp;H2 up to &amp;H400, so several can be
	''' set together in dwEventState and must be tested with And. The S suffix makes each literal a
	''' Short that widens to Integer without changing its value.
	''' </summary>
	Public Const SCARD_STATE_CHANGED As Integer = &H2S, SCARD_STATE_UNKNOWN As Integer = &H4S, SCARD_STATE_UNAVAILABLE As Integer = &H8S, SCARD_STATE_EMPTY As Integer = &H10S, SCARD_STATE_PRESENT As Integer = &H20S, SCARD_STATE_ATRMATCH As Integer = &H40S
	Public Const SCARD_STATE_EXCLUSIVE As Integer = &H80S
	Public Const SCARD_STATE_INUSE As Integer = &H100S, SCARD_STATE_MUTE As Integer = &H200S
	Public Const SCARD_STATE_UNPOWERED As Integer = &H400S
	'
	' Smard Card Reader Dialog Styles.
	Public Const SC_DLG_MINIMAL_UI As Integer = &H1
	''' <summary>
	''' Dialog style values are single bits that can be combined with Or.
	''' </summary>
	Public Const SC_DLG_NO_UI As Integer = &H2
	Public Const SC_DLG_FORCE_UI As Integer = &H4
	''' <summary>
	''' &amp;H8000 here is an Integer constant, so it stays positive at 32768.
	''' </summary>
	Public Const SCERR_NOCARDNAME As Integer = &H4000
	Public Const SCERR_NOGUIDS As Integer = &H8000
	''' <summary>
	''' A zero Integer passed where a Declare takes ByVal Integer for an optional pointer argument,
	''' such as the reserved parameters of SCardEstablishContext.
	''' </summary>
	Public Const lNull As Integer = 0
	
	''' <summary>
	''' This header precedes a transmit or receive and gives the protocol in use and the header
	''' length. Callers fill dwProtocol with the active protocol returned by SCardConnectA.
	''' </summary>
	Public Structure SCARD_IO_REQUEST
		''' <summary>
		''' Two 4-byte fields, so a filled-in header has a length of 8 bytes.
		''' </summary>
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)> Public dwProtocol As Integer
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)> Public dbPciLength As Integer
	End Structure
	''' <summary>
	''' This is the per-reader record for SCardGetStatusChangeA and SCardLocateCardsA. The caller
	''' sets szReader and dwCurrentState, and the call writes dwEventState, cbAtr and rgbAtr back
	''' into it.
	''' </summary>
	Public Structure SCARD_READERSTATEA
		''' <summary>
		''' The reader name must match one of the names returned by SCardListReadersA.
		''' </summary>
		Public szReader As String
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)> Public pvUserData As Integer
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)> Public dwCurrentState As Integer
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)> Public dwEventState As Integer
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I4)> Public cbAtr As Integer
		''' <summary>
		''' The ATR bytes are stored inline in a fixed 35-byte block, and cbAtr says how many of
		''' them are filled.
		''' </summary>
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=35)> Public rgbAtr() As Byte
		Public Sub Initialize()
			' Initialize must be called before the structure is passed to a Declare, because the
			' ByValArray field cannot be marshalled while rgbAtr is Nothing.
			ReDim rgbAtr(35)
		End Sub
	End Structure
	''' <summary>
	''' The shape of a T=0 request: the I/O header, two status bytes and a five-byte command header.
	''' </summary>
	Public Structure SCARD_T0_REQUEST
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Public ioRequest As SCARD_IO_REQUEST
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I1)> Public bSw1 As Byte
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I1)> Public bSw2 As Byte
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct, SizeConst:=5)> Public CmdBytes As SCARD_T0_Command
	End Structure
	
	''' <summary>
	''' The five one-byte fields class, instruction and three parameters, in the order they go on
	''' the wire.
	''' </summary>
	Public Structure SCARD_T0_Command
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I1)> Public bCla As Byte
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I1)> Public bIns As Byte
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I1)> Public bP1 As Byte
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I1)> Public bP2 As Byte
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.I1)> Public bP3 As Byte
	End Structure
	
	''' <summary>
	''' A T=1 request carries only the I/O header and has no extra fields.
	''' </summary>
	Public Structure SCARD_T1_REQUEST
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> Public ioRequest As SCARD_IO_REQUEST
	End Structure
	
	''' <summary>
	''' Backing field for LastError. It is Nothing until something assigns it and is shared by every
	''' caller of the module.
	''' </summary>
	Private sError As String
	
	''' <summary>
	''' A plain pass-through to sError with no validation, so any assigned value, including Nothing,
	''' is returned unchanged.
	''' </summary>
	Public Property LastError() As String
		Get
			LastError = sError
		End Get
		Set(ByVal Value As String)
			sError = Value
		End Set
	End Property
	'Returns the system error message for an API error code.
	Public Function ApiErrorMessage(ByVal lngError As Integer) As String
		
		Dim strErrMsg As String
		Dim lngCount As Integer
		
		' Preallocates 256 null characters for FormatMessageA to write into, and Len(strErrMsg)
		' tells the call that size.
		strErrMsg = New String(Chr(0), 256)
		' Retrieves the relevant error message
		
		lngCount = FormatMessageA(EFORMAT_MESSAGE.FORMAT_MESSAGE_FROM_SYSTEM Or EFORMAT_MESSAGE.FORMAT_MESSAGE_IGNORE_INSERTS, 0, lngError, 0, strErrMsg, Len(strErrMsg), 0)
		' FormatMessageA returns the number of characters it wrote; 0 means no message was found
		' for lngError or the call failed.
		If lngCount <> 0 Then
			' Keeps the first lngCount - 1 characters, so the last character written and all the
			' unused padding nulls are dropped.
			ApiErrorMessage = Left(strErrMsg, lngCount - 1)
		Else
			' On failure the caller gets an empty string rather than an error, so an unknown code
			' yields no text.
			ApiErrorMessage = ""
		End If
	End Function
	
	' Splits a null-separated list of reader names into an array
	Public Function ParseMultistring(ByRef strMultistring As String, ByRef intReaderCount As Short) As Object
		
		' The input is a run of names, each ending in Chr(0), with an extra Chr(0) after the last
		' one, such as the list filled in by SCardListReadersA.
		Dim strTemp As String, strReaderList As String
		
		Dim arrReaderList() As String
		
		strTemp = ""
		' The loop works on a copy, so the ByRef argument is left unchanged even though it is
		' declared ByRef.
		strReaderList = strMultistring
		' intReaderCount is ByRef and is reset here, so it always reports the number of names
		' found by this call.
		intReaderCount = 0
		' InStr is 1-based; a value of 1 means the string starts with Chr(0), which is the empty
		' entry that ends the list.
		Dim intEndReaderName As Integer = InStr(strReaderList, Chr(0))
		' The loop stops when no null remains (0) or when the next name is empty (1), so a leading
		' Chr(0) or an input with no null gives a count of 0.
		While intEndReaderName > 1
			' Keeps the name without its terminating null.
			strTemp = Left(strReaderList, intEndReaderName - 1)
			' Grows the array one slot at a time, and Preserve keeps the names already stored.
			ReDim Preserve arrReaderList(intReaderCount)
			arrReaderList(intReaderCount) = strTemp
			
			' Len - (pos + 1) + 1 simplifies to Len - pos, which drops the name and its null. For
			' "A" & Chr(0) & "BB" & Chr(0) & Chr(0), the first pass keeps "BB" & Chr(0) & Chr(0);
			' the second pass keeps Chr(0), InStr then returns 1, and the loop ends with the count
			' at 2.
			strReaderList = Right(strReaderList, Len(strReaderList) - (intEndReaderName + 1) + 1)
			intEndReaderName = InStr(strReaderList, Chr(0))
			intReaderCount = intReaderCount + 1
		End While
		' Returns the array as Object. When no name was found, the array was never ReDimmed, so
		' the result is Nothing and callers must check intReaderCount before indexing.
		ParseMultistring = arrReaderList
	End Function
	
	''' <summary>
	''' A simple holder pairing a reader name with an Integer card type. rName starts as an empty
	''' string, not Nothing.
	''' </summary>
	Public Class Readers
		Public rName As String = ""
		Public rCardType As Integer
	End Class
	
	' File Locations in MF to use for reading the digitachograph files
	Public Enum DriverFileLocations
		''' <summary>
		''' &amp;H5s is a Short literal that widens to the enum's Integer type. The card-type enums
		''' reuse the same values as the Short constants further down.
		''' </summary>
		FILE_LOC_ICC = &H2
		FILE_LOC_IC = &H5s
		FILE_LOC_APPLICATION_ID = &H501S
		''' <summary>
		''' -16128 and -16120 are the signed 16-bit readings of &amp;HC100 and &amp;HC108 (49408 -
		''' 65536 and 49416 - 65536), so these members equal FILE_LOC_CARD_CERT and FILE_LOC_CA_CERT
		''' below.
		''' </summary>
		FILE_LOC_CARD_CERT = -16128
		FILE_LOC_CA_CERT = -16120
		FILE_LOC_IDENTIFICATION = &H520S
		''' <summary>
		''' The driver download id &amp;H50E matches FILE_LOC_CARD_DOWNLOAD_DRI, while the workshop
		''' enum uses &amp;H509, so the member with the same name depends on which enum is used.
		''' </summary>
		FILE_LOC_CARD_DOWNLOAD = &H50EuS
		FILE_LOC_DRIVING_LICENCE_INFO = &H521S
		FILE_LOC_EVENTS_DATA = &H502S
		FILE_LOC_FAULTS_DATA = &H503S
		FILE_LOC_DRIVER_ACTIVITY_DATA = &H504S
		FILE_LOC_VEHICLES_USED = &H505S
		FILE_LOC_PLACES = &H506S
		FILE_LOC_CURRENT_USAGE = &H507S
		FILE_LOC_CONTROL_ACTIVITY_DATA = &H508S
		FILE_LOC_SPECIFIC_CONDITIONS = &H522S
	End Enum
	
	''' <summary>
	''' Same identifiers as the driver set, plus calibration and sensor installation, with a
	''' different card-download id.
	''' </summary>
	Public Enum WorkshopFileLocations
		FILE_LOC_ICC = &H2
		FILE_LOC_IC = &H5s
		FILE_LOC_APPLICATION_ID = &H501S
		FILE_LOC_CA_CERT = -16120
		FILE_LOC_CARD_CERT = -16128
		FILE_LOC_IDENTIFICATION = &H520S
		FILE_LOC_CARD_DOWNLOAD = &H509US
		FILE_LOC_CALIBRATION = &H50AS
		FILE_LOC_SENSOR_INSTALLATION = &H50BS
		FILE_LOC_EVENTS_DATA = &H502S
		FILE_LOC_FAULTS_DATA = &H503S
		FILE_LOC_DRIVER_ACTIVITY_DATA = &H504S
		FILE_LOC_VEHICLES_USED = &H505S
		FILE_LOC_PLACES = &H506S
		FILE_LOC_CURRENT_USAGE = &H507S
		FILE_LOC_CONTROL_ACTIVITY_DATA = &H508S
		FILE_LOC_SPECIFIC_CONDITIONS = &H522S
	End Enum
	
	''' <summary>
	''' The company set shares the header, certificate and identification ids and adds the two
	''' controller-activity ids &amp;H50D and &amp;H50C.
	''' </summary>
	Public Enum CompanyFileLocations
		FILE_LOC_ICC = &H2
		FILE_LOC_IC = &H5s
		FILE_LOC_APPLICATION_ID = &H501S
		FILE_LOC_CARD_CERT = -16128
		FILE_LOC_CA_CERT = -16120
		FILE_LOC_CONTROLER_ACT_DATA_COM = &H50DuS
		FILE_LOC_CONTROLER_ACT_DATA_CON = &H50CuS
		FILE_LOC_IDENTIFICATION = &H520S
	End Enum
	
	Public Enum ExtraBytes
		''' <summary>
		''' VEHICLES_USED and CONTROLLER_ACT both equal 2, so a value of 2 on its own cannot be
		''' mapped back to one member name.
		''' </summary>
		EXTRA_BYTES_VEHICLES_USED = &H2
		EXTRA_BYTES_PLACES = &H1
		EXTRA_BYTES_CALIBRATION = &H3
		EXTRA_BYTES_DRI_ACTS = &H4
		EXTRA_BYTES_CONTROLLER_ACT = &H2
	End Enum
	
	''' <summary>
	''' Flags for dwFlags of FormatMessageA. ApiErrorMessage combines FROM_SYSTEM and IGNORE_INSERTS
	''' into &amp;H1200.
	''' </summary>
	Public Enum EFORMAT_MESSAGE
		FORMAT_MESSAGE_NONE = &H0
		FORMAT_MESSAGE_ALLOCATE_BUFFER = &H100s
		FORMAT_MESSAGE_IGNORE_INSERTS = &H200s
		FORMAT_MESSAGE_FROM_STRING = &H400s
		FORMAT_MESSAGE_FROM_HMODULE = &H800s
		FORMAT_MESSAGE_FROM_SYSTEM = &H1000s
		FORMAT_MESSAGE_ARGUMENT_ARRAY = &H2000s
		''' <summary>
		''' The mask covers the low byte, where the other flag bits are all zero.
		''' </summary>
		FORMAT_MESSAGE_MAX_WIDTH_MASK = &HFFs
	End Enum
	
	' Equipment types
	Public Const ET_RESERVED As Byte = 0
	''' <summary>
	''' One-byte type codes from 0 to 7, declared as Byte so they compare directly with a byte read
	''' from card data.
	''' </summary>
	Public Const ET_DRIVER_CARD As Byte = 1
	Public Const ET_WORKSHOP_CARD As Byte = 2
	Public Const ET_CONTROL_CARD As Byte = 3
	Public Const ET_COMPANY_CARD As Byte = 4
	Public Const ET_MANUFACTURING_CARD As Byte = 5
	Public Const ET_VEHICLE_UNIT As Byte = 6
	Public Const ET_MOTION_SENSOR As Byte = 7
	
	' File locations
	Public Const FILE_LOC_MF As Short = &H3F00S
	''' <summary>
	''' Each id is a two-byte value whose high and low bytes appear separately in the LOC_BYTE
	''' constants. For example, &amp;H0520 splits into &amp;H05 (LOC_BYTE_ONE_TACHOGRAPH) and
	''' &amp;H20 (LOC_BYTE_TWO_IDENTIFICATION).
	''' </summary>
	Public Const FILE_LOC_ICC As Short = &H2S
	Public Const FILE_LOC_IC As Short = &H5S
	Public Const FILE_LOC_TACHOGRAPH As Short = &H500S
	Public Const FILE_LOC_APPLICATION_ID As Short = &H501S
	''' <summary>
	''' With the S suffix, a hex literal above &amp;H7FFF is read as a 16-bit pattern, so
	''' &amp;HC108S is stored as -16120 and matches the enum values above.
	''' </summary>
	Public Const FILE_LOC_CA_CERT As Short = &HC108S
	Public Const FILE_LOC_CARD_CERT As Short = &HC100S
	Public Const FILE_LOC_IDENTIFICATION As Short = &H520S
	Public Const FILE_LOC_CARD_DOWNLOAD_DRI As Short = &H50ES
	Public Const FILE_LOC_CARD_DOWNLOAD_WRK As Short = &H509S
	Public Const FILE_LOC_CALIBRATION As Short = &H50AS
	Public Const FILE_LOC_DRIVING_LICENCE_INFO As Short = &H521S
	Public Const FILE_LOC_EVENTS_DATA As Short = &H502S
	Public Const FILE_LOC_FAULTS_DATA As Short = &H503S
	Public Const FILE_LOC_DRIVER_ACTIVITY_DATA As Short = &H504S
	Public Const FILE_LOC_VEHICLES_USED As Short = &H505S
	Public Const FILE_LOC_PLACES As Short = &H506S
	Public Const FILE_LOC_CURRENT_USAGE As Short = &H507S
	Public Const FILE_LOC_CONTROL_ACTIVITY_DATA As Short = &H508S
	Public Const FILE_LOC_CONTROLER_ACT_DATA_COM As Short = &H50DS
	Public Const FILE_LOC_CONTROLER_ACT_DATA_CON As Short = &H50CS
	Public Const FILE_LOC_SPECIFIC_CONDITIONS As Short = &H522S
	Public Const FILE_LOC_SENSOR_INSTALL_DATA As Short = &H50BS
	
	''' <summary>
	''' A fixed Integer ceiling exposed to callers; nothing in this module reads it.
	''' </summary>
	Public Const BYTE_MAX As Integer = 13784
	Public Const tvwChild As Byte = 4
	
	''' <summary>
	''' These are the high and low bytes of the file ids, ready to be placed in a command as
	''' separate bytes. The uS literals fit in a Byte, so the conversion is allowed in a Const.
	''' </summary>
	Public Const LOC_BYTE_ONE_IC As Byte = &H0uS
	Public Const LOC_BYTE_TWO_IC As Byte = &H5uS
	Public Const LOC_BYTE_ONE_ICC As Byte = &H0uS
	Public Const LOC_BYTE_TWO_ICC As Byte = &H2uS
	Public Const LOC_BYTE_ONE_TACHOGRAPH As Byte = &H5uS
	Public Const LOC_BYTE_TWO_APPLICATION_ID As Byte = &H1uS
	''' <summary>
	''' &amp;HC1 and &amp;H00 recombine as &amp;HC100, and the CA pair &amp;HC1 and &amp;H08
	''' recombine as &amp;HC108.
	''' </summary>
	Public Const LOC_BYTE_ONE_CARD_CERTIFICATE As Byte = &HC1uS
	Public Const LOC_BYTE_TWO_CARD_CERTIFICATE As Byte = &H0uS
	Public Const LOC_BYTE_ONE_CA_CERTIFICATE As Byte = &HC1uS
	Public Const LOC_BYTE_TWO_CA_CERTIFICATE As Byte = &H8uS
	''' <summary>
	''' There is no separate LOC_BYTE_ONE for these entries; the ids from &amp;H0501 to &amp;H0522
	''' all share the high byte &amp;H05 given by LOC_BYTE_ONE_TACHOGRAPH.
	''' </summary>
	Public Const LOC_BYTE_TWO_IDENTIFICATION As Byte = &H20uS
	Public Const LOC_BYTE_TWO_CARD_DOWNLOAD_DRI As Byte = &HEuS
	Public Const LOC_BYTE_TWO_CARD_DOWNLOAD_WRK As Byte = &H9uS
	Public Const LOC_BYTE_TWO_DRIVER_LICENCE_INFO As Byte = &H21uS
	Public Const LOC_BYTE_TWO_EVENTS_DATA As Byte = &H2uS
	Public Const LOC_BYTE_TWO_FAULTS_DATA As Byte = &H3uS
	Public Const LOC_BYTE_TWO_DRIVER_ACTIVITIES As Byte = &H4uS
	Public Const LOC_BYTE_TWO_CONT_ACT_DATA_CONTROL As Byte = &HCuS
	Public Const LOC_BYTE_TWO_CONT_ACT_DATA_COMPANY As Byte = &HDuS
	Public Const LOC_BYTE_TWO_VEHICLES_USED As Byte = &H5uS
	Public Const LOC_BYTE_TWO_PLACES As Byte = &H6uS
	Public Const LOC_BYTE_TWO_CARD_CURRENT_USE As Byte = &H7uS
	Public Const LOC_BYTE_TWO_CONTROLER_ACTIVITY As Byte = &H8uS
	Public Const LOC_BYTE_TWO_SPECIFIC_CONDITIONS As Byte = &H22uS
	Public Const LOC_BYTE_TWO_CALIBRATION As Byte = &HAuS
	Public Const LOC_BYTE_TWO_SENSOR_INST_DATA As Byte = &HBuS
	'expected cards file lengths
	Public Const EXPECTED_LENGTH_IC As Byte = 8uS
	''' <summary>
	''' Lengths are declared as Byte, which limits each one to 255.
	''' </summary>
	Public Const EXPECTED_LENGTH_ICC As Byte = 25uS
	Public Const EXPECTED_LENGTH_APPLICATION_ID_DRI As Byte = 10uS
	Public Const EXPECTED_LENGTH_APPLICATION_ID_CON As Byte = 5uS
	Public Const EXPECTED_LENGTH_APPLICATION_ID_WRK As Byte = 11uS
	Public Const EXPECTED_LENGTH_CARD_CERTIFICATE As Byte = 194uS
	Public Const EXPECTED_LENGTH_CA_CERTIFICATE As Byte = 194uS
	Public Const EXPECTED_LENGTH_IDENTIFICATION_DRI As Byte = 143uS
	Public Const EXPECTED_LENGTH_IDENTIFICATION_CON As Byte = 211uS
	Public Const EXPECTED_LENGTH_IDENTIFICATION_COM As Byte = 139uS
	Public Const EXPECTED_LENGTH_IDENTIFICATION_WRK As Byte = 211uS
	Public Const EXPECTED_LENGTH_CARD_DOWNLOAD_DRI As Byte = 4uS
	Public Const EXPECTED_LENGTH_CARD_DOWNLOAD_WRK As Byte = 2uS
	Public Const EXPECTED_LENGTH_DRIVER_LICENCE_INFO As Byte = 53uS
	Public Const EXPECTED_LENGTH_EVENTS_DATA As Byte = 24uS
	Public Const EXPECTED_LENGTH_FAULTS_DATA As Byte = 24uS
	Public Const EXPECTED_LENGTH_DRIVER_ACTIVITIES As Byte = 4uS
	Public Const EXPECTED_LENGTH_CONTROL_ACT_DATA As Byte = 46uS
	Public Const EXPECTED_LENGTH_VEHICLES_USED As Byte = 31uS
	Public Const EXPECTED_LENGTH_CALIBRATION As Byte = 105uS
	Public Const EXPECTED_LENGTH_PLACES As Byte = 10uS
	Public Const EXPECTED_LENGTH_CARD_CURRENT_USE As Byte = 19uS
	Public Const EXPECTED_LENGTH_CONTROL_ACTIVITY As Byte = 46uS
	''' <summary>
	''' 280 exceeds the Byte range, so this one length is an Integer, unlike its neighbours.
	''' </summary>
	Public Const EXPECTED_LENGTH_SPEC_COND_DRI As Integer = 280
	Public Const EXPECTED_LENGTH_SPEC_COND_WRK As Byte = 10uS
	Public Const EXPECTED_LENGTH_SENSOR_INST_DATA As Byte = 16uS
	
	' Groups to be used in Get Record Qualifier to get multiple records
	Public Const GROUP_RECS_FAULTS As Byte = 2uS
	''' <summary>
	''' Byte values kept for building a record-read qualifier, per the comment above.
	''' </summary>
	Public Const GROUP_RECS_EVENTS As Byte = 6uS
	
	Public Const INS_ERASE_BINARY As Integer = &HEI
	Public Const INS_VERIFY As Integer = &H20I
	Public Const INS_MANAGE_CHANNEL As Integer = &H70I
	Public Const INS_EXTERNAL_AUTHENTICATE As Integer = &H82I
	Public Const INS_GET_CHALLENGE As Integer = &H84I
	Public Const INS_INTERNAL_AUTHENTICATE As Integer = &H88I
	Public Const INS_READ_RECORDS As Integer = &HB2I
	''' <summary>
	''' READ_BINARY and SELECT_FILE are Short rather than Integer, but the value is the same
	''' whichever type holds it.
	''' </summary>
	Public Const INS_READ_BINARY As Short = &HB0s
	Public Const INS_GET_RESPONSE As Integer = &HC0I
	Public Const INS_ENVELOPE As Integer = &HC2I
	Public Const INS_GET_DATA As Integer = &HCAI
	Public Const INS_WRITE_BINARY As Integer = &HD0I
	Public Const INS_WRITE_RECORD As Integer = &HD2I
	Public Const INS_UPDATE_BINARY As Integer = &HD6I
	Public Const INS_PUT_DATA As Integer = &HDAI
	Public Const INS_UPDATE_RECORD As Integer = &HDCI
	Public Const INS_APPEND_RECORD As Integer = &HE2I
	Public Const INS_MANAGE_SECURITY_ENVIRONMENT As Integer = &H22I
	Public Const INS_PERFORM_SECURITY_OPERATION As Integer = &H2AI
	Public Const INS_SELECT_FILE As Short = &HA4S
	
	''' <summary>
	''' A class byte value, &amp;HC (12), for commands that use it as bCla.
	''' </summary>
	Public Const CLA_SECURE As Integer = &HC
	Public Const ERR_NO_CARDS As String = "no cards found"
	Private Const TYPE_DATA As Integer = 0
	Private Const TYPE_SIGNATURE As Integer = 1
	
	''' <summary>
	''' VB date literals are always month/day/year regardless of locale, so this constant is January
	''' 1, 1970 at midnight.
	''' </summary>
	Public Const DATE_ORIGIN As DateTime = #1/1/1970#
	
	'Smart Card Functions.
	Public Declare Function SCardEstablishContext Lib "winscard.dll" (ByVal dwScope As Integer, ByVal pvReserved1 As Integer, ByVal pvReserved2 As Integer, ByRef phContext As Integer) As Integer
	''' <summary>
	''' Each context from SCardEstablishContext must be released once here; any card handles opened
	''' from it should be disconnected first.
	''' </summary>
	Public Declare Function SCardReleaseContext Lib "winscard.dll" (ByVal hContext As Integer) As Integer
	''' <summary>
	''' Frees a buffer that winscard allocated itself when a length of SCARD_AUTOALLOCATE was
	''' passed; the buffer address is passed here as an Integer.
	''' </summary>
	Public Declare Function SCardFreeMemory Lib "winscard.dll" (ByVal hContext As Integer, ByVal pvMem As Integer) As Integer
	Public Declare Function SCardCancel Lib "winscard.dll" (ByVal hContext As Integer) As Integer
	Public Declare Function SCardReconnect Lib "winscard.dll" (ByVal hCard As Integer, ByVal dwShareMode As Integer, ByVal dwPreferredProtocols As Integer, ByVal dwInitialization As Integer, ByRef pdwActiveProtocol As Integer) As Integer
	''' <summary>
	''' The dwDisposition value comes from the Disposition Constants above and decides whether the
	''' card is left, reset, unpowered or ejected.
	''' </summary>
	Public Declare Function SCardDisconnect Lib "winscard.dll" (ByVal hCard As Integer, ByVal dwDisposition As Integer) As Integer
	''' <summary>
	''' A transaction gives this handle sole use of the card until SCardEndTransaction, so a
	''' multi-command sequence is not interleaved with other users of a shared reader.
	''' </summary>
	Public Declare Function SCardBeginTransaction Lib "winscard.dll" (ByVal hCard As Integer) As Integer
	Public Declare Function SCardEndTransaction Lib "winscard.dll" (ByVal hCard As Integer, ByVal dwDisposition As Integer) As Integer
	''' <summary>
	''' Buffers are typed ByRef Byte, so the caller passes one byte variable or array element whose
	''' address becomes the buffer start. pcbRecvLength goes in as the receive capacity and comes
	''' back as the number of bytes actually received.
	''' </summary>
	Public Declare Function SCardTransmit Lib "winscard.dll" (ByVal hCard As Integer, ByRef pioSendPci As SCARD_IO_REQUEST, ByRef pbSendBuffer As Byte, ByVal cbSendLength As Integer, ByRef pioRecvPci As SCARD_IO_REQUEST, ByRef pbRecvBuffer As Byte, ByRef pcbRecvLength As Integer) As Integer
	''' <summary>
	''' dwControlCode takes one of the IOCTL_SMARTCARD values above; pcbBytesReturned reports how
	''' much of the output buffer was filled.
	''' </summary>
	Public Declare Function SCardControl Lib "winscard.dll" (ByVal hCard As Integer, ByVal dwControlCode As Integer, ByRef pvInBuffer As Byte, ByVal cbInBufferSize As Integer, ByRef pvOutBuffer As Byte, ByVal cbOutBufferSize As Integer, ByRef pcbBytesReturned As Integer) As Integer
	Public Declare Function SCardGetAttrib Lib "winscard.dll" (ByVal hCard As Integer, ByVal dwAttrId As Integer, ByRef pbAttr As Byte, ByRef pcbAttrLen As Integer) As Integer
	Public Declare Function SCardSetAttrib Lib "winscard.dll" (ByVal hCard As Integer, ByVal dwAttrId As Integer, ByRef pbAttr As Byte, ByVal cbAttrLen As Integer) As Integer
	Public Declare Function SCardListReaderGroupsA Lib "winscard.dll" (ByVal hContext As Integer, ByVal mszGroups As String, ByRef pcchGroups As Integer) As Integer
	''' <summary>
	''' For the ANSI entry points the reader list is written into the ByVal String buffer
	''' mszReaders. The filled list can then be split with ParseMultistring.
	''' </summary>
	Public Declare Function SCardListReadersA Lib "winscard.dll" (ByVal SCARDCONTEXT As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal mszGroups As String, ByVal mszReaders As String, ByRef pcchReaders As Integer) As Integer
	Public Declare Function SCardListCardsA Lib "winscard.dll" (ByVal hContext As Integer, ByRef pbAtr As Byte, ByRef rgguidInterfaces As GUID, ByVal cguidInterfaceCount As Integer, ByVal mszCards As String, ByRef pcchCards As Integer) As Integer
	''' <summary>
	''' Both aliases bind to the same native SCardListCardsA. Here pbAtr and rgguidInterfaces are
	''' ByVal Integer, so lNull can be passed for them; this variant receives the names as a String.
	''' </summary>
	Public Declare Function SCardListCardsA2 Lib "winscard.dll" Alias "SCardListCardsA" (ByVal hContext As Integer, ByVal pbAtr As Integer, ByVal rgguidInterfaces As Integer, ByVal cguidInterfaceCount As Integer, ByRef mszCards As String, ByRef pcchCards As Integer) As Integer
	''' <summary>
	''' Same entry point again, but the card names are written into a byte buffer starting at the
	''' passed Byte.
	''' </summary>
	Public Declare Function SCardListCardsA3 Lib "winscard.dll" Alias "SCardListCardsA" (ByVal hContext As Integer, ByVal pbAtr As Integer, ByVal rgguidInterfaces As Integer, ByVal cguidInterfaceCount As Integer, ByRef mszCards As Byte, ByRef pcchCards As Integer) As Integer
	Public Declare Function SCardListInterfacesA Lib "winscard.dll" (ByVal hContext As Integer, ByRef szCard As String, ByRef pguidInterfaces As GUID, ByRef pcguidInterfaces As Integer) As Integer
	Public Declare Function SCardGetProviderIdA Lib "winscard.dll" (ByVal hContext As Integer, ByRef szCard As String, ByRef pguidProviderId As GUID) As Integer
	Public Declare Function SCardGetCardTypeProviderNameA Lib "winscard.dll" (ByVal hContext As Integer, ByRef szCardName As String, ByVal dwProviderId As Integer, ByRef szProvider As String, ByRef pcchProvider As Integer) As Integer
	Public Declare Function SCardIntroduceReaderGroupA Lib "winscard.dll" (ByVal hContext As Integer, ByRef szGroupName As String) As Integer
	Public Declare Function SCardForgetReaderGroupA Lib "winscard.dll" (ByVal hContext As Integer, ByRef szGroupName As String) As Integer
	Public Declare Function SCardIntroduceReaderA Lib "winscard.dll" (ByVal hContext As Integer, ByRef szReaderName As String, ByRef szDeviceName As String) As Integer
	Public Declare Function SCardForgetReaderA Lib "winscard.dll" (ByVal hContext As Integer, ByRef szReaderName As String) As Integer
	Public Declare Function SCardAddReaderToGroupA Lib "winscard.dll" (ByVal hContext As Integer, ByRef szReaderName As String, ByRef szGroupName As String) As Integer
	Public Declare Function SCardRemoveReaderFromGroupA Lib "winscard.dll" (ByVal hContext As Integer, ByRef szReaderName As String, ByRef szGroupName As String) As Integer
	Public Declare Function SCardIntroduceCardTypeA Lib "winscard.dll" (ByVal hContext As Integer, ByVal szCardName As String, ByRef pguidPrimaryProvider As GUID, ByRef pguidInterfaces As GUID, ByVal dwInterfaceCount As Integer, ByVal pbAtr As String, ByVal pbAtrMask As String, ByVal cbAtrLen As Integer) As Integer
	Public Declare Function SCardSetCardTypeProviderNameA Lib "winscard.dll" (ByVal hContext As Integer, ByVal szCardName As String, ByVal dwProviderId As Integer, ByVal szProvider As String) As Integer
	Public Declare Function SCardForgetCardTypeA Lib "winscard.dll" (ByVal hContext As Integer, ByVal szCardName As String) As Integer
	''' <summary>
	''' rgReaderStates is ByRef to a single structure, so cReaders should match the number of
	''' contiguous records that the first argument begins.
	''' </summary>
	Public Declare Function SCardLocateCardsA Lib "winscard.dll" (ByVal hContext As Integer, ByVal mszCards As String, ByRef rgReaderStates As SCARD_READERSTATEA, ByVal cReaders As Integer) As Integer
	''' <summary>
	''' Blocks for up to dwTimeout milliseconds until a reader's state differs from dwCurrentState,
	''' then writes dwEventState. Each record needs Initialize called on it first.
	''' </summary>
	Public Declare Function SCardGetStatusChangeA Lib "winscard.dll" (ByVal hContext As Integer, ByVal dwTimeout As Integer, ByRef rgReaderStates As SCARD_READERSTATEA, ByVal cReaders As Integer) As Integer
	''' <summary>
	''' On success phCard holds the card handle and pdwActiveProtocol holds the negotiated protocol,
	''' which goes into dwProtocol of SCARD_IO_REQUEST for later transmits.
	''' </summary>
	Public Declare Function SCardConnectA Lib "winscard.dll" (ByVal hContext As Integer, ByVal szReader As String, ByVal dwShareMode As Integer, ByVal dwPreferredProtocols As Integer, ByRef phCard As Integer, ByRef pdwActiveProtocol As Integer) As Integer
	''' <summary>
	''' pdwState returns one of the sequential card-state values, not a bit set. pbAtr and pcbAtrLen
	''' work like the buffers of SCardTransmit.
	''' </summary>
	Public Declare Function SCardStatusA Lib "winscard.dll" (ByVal hCard As Integer, ByRef mszReaderNames As String, ByRef pcchReaderLen As Integer, ByRef pdwState As Integer, ByRef pdwProtocol As Integer, ByRef pbAtr As Byte, ByRef pcbAtrLen As Integer) As Integer
	''' <summary>
	''' Declared with ByVal String so ApiErrorMessage can pass its preallocated text buffer; nSize
	''' gives the buffer length in characters.
	''' </summary>
	Public Declare Function FormatMessageA Lib "kernel32" (ByVal dwFlags As Integer, ByVal lpSources As Integer, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As String, ByVal nSize As Integer, ByVal Arguments As Integer) As Integer
End Module
