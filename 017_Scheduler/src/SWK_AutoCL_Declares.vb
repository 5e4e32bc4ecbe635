''' <summary>
''' Declares integer constants and one native entry point for code that fetches data from a server
''' through an external library. The constants are error codes, option flags and status codes that
''' callers compare against or pass into SK_GetTCDataEx. Nothing here holds state or needs calls in
''' a set order.
''' </summary>
Module SWK_AutoCL_Declares

    ''' <summary>
    ''' Error codes run without gaps from 0 to 28, so each name maps to exactly one value, and zero
    ''' stands for no error.
    ''' </summary>
    Public Const SWKERR_NONE As Integer = 0
    Public Const SWKERR_WINSOCK_STARTUP_ERROR As Integer = 1
    Public Const SWKERR_WINSOCK_CANNOT_RESOLVE_HOST As Integer = 2
    Public Const SWKERR_WINSOCK_CANNOT_CREATE_SOCKET As Integer = 3
    Public Const SWKERR_WINSOCK_CANNOT_CONNECT_TO_SERVER As Integer = 4
    Public Const SWKERR_WINSOCK_CANNOT_SEND_DATA As Integer = 5
    Public Const SWKERR_WINSOCK_CANNOT_READ_DATA As Integer = 6
    Public Const SWKERR_NO_MORE_SOFTWARE_KEYS_AVAILABLE As Integer = 7
    Public Const SWKERR_INVALID_SERVER_RESPONSE As Integer = 8
    Public Const SWKERR_CANNOT_ALLOCATE_MEMORY As Integer = 9
    Public Const SWKERR_WINSOCK_CANNOT_RESOLVE_PROXY As Integer = 10
    Public Const SWKERR_WININET_UNAVAILABLE As Integer = 11
    Public Const SWKERR_WININET_FUNCTION_UNAVAILABLE As Integer = 12
    Public Const SWKERR_NO_CONNECTION As Integer = 13
    Public Const SWKERR_INTERNAL_ERROR As Integer = 14
    Public Const SWKERR_WINSOCK_CONNECT_ERROR As Integer = 15
    Public Const SWKERR_WINSOCK_BUFFER_OVERFLOW As Integer = 16
    Public Const SWKERR_PARTIAL_CONNECTION As Integer = 17
    Public Const SWKERR_INVALID_PROXY_LOGIN As Integer = 18
    Public Const SWKERR_SERVER_DOWN As Integer = 19
    Public Const SWKERR_FILE_ERROR As Integer = 20
    Public Const SWKERR_FTP_FILENOTFOUND As Integer = 21
    Public Const SWKERR_CANCEL As Integer = 22
    Public Const SWKERR_ERROR_CREATING_WINDOW As Integer = 23
    Public Const SWKERR_COULD_NOT_CREATE_FILE As Integer = 24
    Public Const SWKERR_ITEMNOTFOUND As Integer = 25
    Public Const SWKERR_INVALIDPASSWORD As Integer = 26
    Public Const SWKERR_UPLOADFAILED As Integer = 27
    Public Const SWKERR_CONNECTION_TIMEOUT As Integer = 28

    ''' <summary>
    ''' These two values sit outside the 0 to 28 range, so they cannot clash with the codes above.
    ''' </summary>
    Public Const ERR_INVALID_REGKEY1 As Integer = 69
    Public Const ERR_INVALID_REGKEY2 As Integer = 70

    ''' <summary>
    ''' Each connectivity flag is a distinct power of two (1 through 32), so several can be combined
    ''' with Or into one integer and tested with And.
    ''' </summary>
    Public Const SK_FULL_CONNECTIVITY As Integer = 1
    Public Const SK_WININET_CONNECTIVITY_ONLY As Integer = 2
    Public Const SK_CONNECTIVITY_QUICKCHECK As Integer = 4
    Public Const SK_CONNECTIVITY_FULLCHECK As Integer = 8
    Public Const SK_GET_PROXY As Integer = 16
    Public Const SK_PROXY_CONNECTION_TEST As Integer = 32
    ''' <summary>
    ''' Zero sets no bit, so SK_NO_OVERWRITE is just the absence of SK_OVERWRITE. The opt-in bits 2
    ''' and 4 can be added alongside either.
    ''' </summary>
    Public Const SK_NO_OVERWRITE As Integer = 0
    Public Const SK_OVERWRITE As Integer = 1
    Public Const SK_OPTIN1 As Integer = 2
    Public Const SK_OPTIN2 As Integer = 4
    Public Const SK_SOCKET_FLAG_CONNECTIONONLY As Integer = 1
    Public Const SK_HIDE_PROXY_BUTTON As Integer = 1
    ''' <summary>
    ''' 32768 is bit 15, clear of the low flag bits 1 to 32, so Or-ing it onto those flags never
    ''' collides.
    ''' </summary>
    Public Const SK_SECURE_CONNECTION As Integer = 32768

    Public Const SK_FILEOPT_HTTP As Integer = 1
    Public Const SK_FILEOPT_FTP As Integer = 2

    Public Const SK_FILEFLAG_VALIDATERETRY As Integer = 1
    Public Const SK_FILEFLAG_NOIDEDIT As Integer = 2
    Public Const SK_FILEFLAG_NOPASSEDIT As Integer = 4

    ''' <summary>
    ''' Status codes are consecutive values 1 to 6, not bits, so they must be compared for equality
    ''' rather than masked.
    ''' </summary>
    Public Const SK_STATUS_FILESIZE As Integer = 1
    Public Const SK_STATUS_RECEIVING As Integer = 2
    Public Const SK_STATUS_ERROR As Integer = 3
    Public Const SK_CALLBACK_CANCEL As Integer = 4
    Public Const SK_STATUS_FINISHED As Integer = 5
    Public Const SK_STATUS_SENDING As Integer = 6

    Public Const SK_STRIP_HEADER As Integer = 1

    ''' <summary>
    ''' Without an Ansi or Unicode modifier, Declare marshals the String arguments as ANSI.
    ''' resultLength and status are ByRef, so the native function gets their addresses and can write
    ''' results back into the caller's variables.
    ''' </summary>
    Friend Declare Function SK_GetTCDataEx Lib "SKCA32.DLL" Alias "SK_GetTCDataEx" (ByVal flags As Integer, ByVal server As String, ByVal page As String, ByVal request As String,
    ByVal options As Integer, ByVal proxy As String, ByVal bufferSize As Integer, ByVal timeout As Integer, ByRef resultLength As Integer, ByRef status As Integer, ByVal response As String) As Integer


End Module
