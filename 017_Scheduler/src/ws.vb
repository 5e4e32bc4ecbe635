' Declares the memory layouts and callback signatures used to exchange data with native networking
' code for FTP, HTTP, ICMP, IMAP, NNTP, POP, SMTP, Gopher and similar clients; the module holds
' types only, no procedures. VB structures marshal sequentially by default, so each field's order
' and width must match the native side, and inserting, removing or reordering a field shifts every
' offset after it. Text fields are fixed inline buffers through ByValTStr, while native DWORD,
' LONG, handle and pointer values are all carried in 4-byte Integers. The delegates all share one
' four-argument signature and differ only in name.
Partial Module SocketTools4

''' <summary>
''' Under the default Ansi character set each ByValTStr buffer occupies SizeConst bytes, so the
''' three names fill 512+64+64 = 640 bytes before bIsDirectory, and a file name is cut to 511
''' characters when marshaled out so the terminator fits.
''' </summary>
Public Structure FTPFILESTATUS
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> Public szFileName As String
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=64)> Public szFileOwner As String
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=64)> Public szFileGroup As String
    ''' <summary>
    ''' A native Boolean held in four bytes; test it against zero rather than comparing with VB
    ''' True, which is -1 and will not equal a native true such as 1.
    ''' </summary>
    Public bIsDirectory As Integer                             ' Boolean
    ''' <summary>
    ''' A DWORD in a signed Integer: sizes above 2,147,483,647 read as negative, so 3,000,000,000
    ''' bytes shows as -1,294,967,296, and adding 4,294,967,296 recovers the real size.
    ''' </summary>
    Public dwFileSize As Integer                               ' DWORD
    Public dwFileLinks As Integer                              ' DWORD
    Public dwFileVersion As Integer                            ' DWORD
    Public dwFilePerms As Integer                              ' DWORD
    ''' <summary>
    ''' The eight WORD fields of SYSTEMTIME add 16 bytes at offset 660, right after the five
    ''' Integers.
    ''' </summary>
    Public stFileDate As SYSTEMTIME                            ' SYSTEMTIME
End Structure

''' <summary>
''' Five 4-byte counters, 20 bytes, precede two 512-byte path buffers; HTTPTRANSFERSTATUS and
''' SMTPTRANSFERSTATUS repeat this counter block alone, and the IMAP, NNTP and POP status structures
''' put an id field in front of it.
''' </summary>
Public Structure FTPTRANSFERSTATUS
    Public dwBytesTotal As Integer                             ' DWORD
    Public dwBytesCopied As Integer                            ' DWORD
    Public dwBytesPerSecond As Integer                         ' DWORD
    Public dwTimeElapsed As Integer                            ' DWORD
    Public dwTimeEstimated As Integer                          ' DWORD
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> Public szLocalFile As String
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> Public szRemoteFile As String
End Structure

''' <summary>
''' Four Integers, 16 bytes, come before buffers of 128, 256 and 256 bytes, so a host name longer
''' than 127 characters is truncated when marshaled out.
''' </summary>
Public Structure GOPHERITEM
    Public nType As Integer                                 ' Integer
    Public nPort As Integer                                  ' Integer
    ''' <summary>
    ''' The reserved fields carry no data here but hold their places, so removing them would move
    ''' szHostName 8 bytes earlier than the native side expects.
    ''' </summary>
    Public nReserved1 As Integer                               ' Integer
    Public nReserved2 As Integer                               ' Integer
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Public szHostName As String
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Public szSelector As String
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Public szDescription As String
End Structure

Public Structure HTTPFORMPROPERTIES
    Public nFormMethod As Integer                               ' Integer
    Public nFormType As Integer                                 ' Integer
    ''' <summary>
    ''' A string address stored as an Integer, not a String; to read the text, widen it to an IntPtr
    ''' and use one of Marshal's PtrToString methods, keeping in mind the field is four bytes wide,
    ''' the size of a 32-bit address.
    ''' </summary>
    Public lpszFormAction As Integer                            ' LPCTSTR
    Public dwReserved1 As Integer                               ' DWORD
    Public dwReserved2 As Integer
End Structure

Public Structure HTTPTRANSFERSTATUS
    Public dwBytesTotal As Integer                             ' DWORD
    Public dwBytesCopied As Integer                            ' DWORD
    Public dwBytesPerSecond As Integer                         ' DWORD
    Public dwTimeElapsed As Integer                            ' DWORD
    Public dwTimeEstimated As Integer                          ' DWORD
End Structure

Public Structure ICMPTIME
    Public dwTripAverage As Integer                         ' DWORD
    Public dwTripMaximum As Integer                         ' DWORD
    Public dwTripMinimum As Integer                         ' DWORD
    Public dwTripTime As Integer                            ' DWORD
End Structure

Public Structure ICMPTRACE
    Public nDistance As Integer                         ' Integer
    ''' <summary>
    ''' A 32-bit address in a signed Integer; values with the top bit set come out negative, so
    ''' treat it as unsigned before comparing or doing arithmetic on it.
    ''' </summary>
    Public dwHostAddress As Integer                     ' DWORD
    Public dwTripAverage As Integer                     ' DWORD
    Public dwTripMaximum As Integer                     ' DWORD
    Public dwTripMinimum As Integer                     ' DWORD
End Structure

''' <summary>
''' Ten 4-byte fields make 40 bytes with no strings, so the character set does not affect this
''' layout.
''' </summary>
Public Structure IMAPMAILBOX
    Public nMessages As Integer                             ' Integer
    Public nRecentMessages As Integer                       ' Integer
    ''' <summary>
    ''' Holds a message id, whereas IMAPMAILBOXSTATUS holds a count of unseen messages at the same
    ''' offset, so the two structures cannot stand in for each other.
    ''' </summary>
    Public nUnseenMessageId As Integer                      ' Integer
    Public dwMailboxUID As Integer                          ' DWORD
    Public dwNextMessageUID As Integer                      ' DWORD
    Public dwFlags As Integer                               ' DWORD
    Public dwPermanentFlags As Integer                      ' DWORD
    Public dwAccessMode As Integer                          ' DWORD
    Public dwReserved1 As Integer                           ' DWORD
    Public dwReserved2 As Integer                           ' DWORD
End Structure

''' <summary>
''' Six fields, 24 bytes, against IMAPMAILBOX's 40; reading one as the other misreads everything
''' from offset 20 on.
''' </summary>
Public Structure IMAPMAILBOXSTATUS
    Public nMessages As Integer                             ' Integer
    Public nRecentMessages As Integer                       ' Integer
    Public nUnseenMessages As Integer                       ' Integer
    Public dwMailboxUID As Integer                          ' DWORD
    Public dwNextMessageUID As Integer                      ' DWORD
    Public dwReserved As Integer                            ' DWORD
End Structure

Public Structure IMAPMESSAGE
    Public nMessageId As Integer                            ' Integer
    Public dwMessageUID As Integer                          ' DWORD
    Public dwSize As Integer                                ' DWORD
    Public dwFlags As Integer                               ' DWORD
    Public dwTimestamp As Integer                           ' DWORD
    Public dwReserved As Integer                            ' DWORD
End Structure

Public Structure IMAPTRANSFERSTATUS
    Public nMessageId As Integer                            ' Integer
    Public dwBytesTotal As Integer                          ' DWORD
    Public dwBytesCopied As Integer                         ' DWORD
    Public dwBytesPerSecond As Integer                      ' DWORD
    Public dwTimeElapsed As Integer                         ' DWORD
    Public dwTimeEstimated As Integer                       ' DWORD
End Structure

Public Structure INETSTREAMINFO
    Public dwStreamThread As Integer                        ' DWORD
    Public dwStreamSize As Integer                          ' DWORD
    Public dwStreamCopied As Integer                        ' DWORD
    Public dwStreamMode As Integer                          ' DWORD
    Public dwStreamError As Integer                         ' DWORD
    Public dwBytesPerSecond As Integer                      ' DWORD
    Public dwTimeElapsed As Integer                         ' DWORD
    Public dwTimeEstimated As Integer                       ' DWORD
End Structure

''' <summary>
''' Seven 4-byte fields take 28 bytes and the 129-byte description ends at byte 157; aligned to 4
''' bytes, the marshaled structure is 160 bytes.
''' </summary>
Public Structure INITDATA
    Public dwSize As Integer                                ' DWORD
    Public dwVersionMajor As Integer                        ' DWORD
    Public dwVersionMinor As Integer                        ' DWORD
    Public dwVersionBuild As Integer                        ' DWORD
    Public dwOptions As Integer                             ' DWORD
    Public dwReserved1 As Integer                           ' DWORD
    Public dwReserved2 As Integer                           ' DWORD
    ''' <summary>
    ''' 129 bytes leave room for 128 characters plus the terminating null.
    ''' </summary>
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=129)> Public szDescription As String
End Structure

''' <summary>
''' Three Integers, 12 bytes, then 256+128+128+512 = 1,024 bytes of text, so stPosted begins at
''' offset 1,036 and the structure ends at 1,052.
''' </summary>
Public Structure NEWSARTICLE
    Public nArticleId As Integer                            ' Integer
    Public nBytes As Integer                                ' Integer
    Public nLines As Integer                                ' Integer
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Public szSubject As String
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Public szAuthor As String
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Public szMessageId As String
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> Public szReferences As String
    Public stPosted As SYSTEMTIME
End Structure

''' <summary>
''' The 256-byte name follows 12 bytes of Integers, so it starts at offset 12 and the structure is
''' 268 bytes.
''' </summary>
Public Structure NEWSGROUP
    Public nFirstArticle As Integer                         ' Integer
    Public nLastArticle As Integer                          ' Integer
    Public dwAccess As Integer                           ' DWORD
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Public szName As String
End Structure

Public Structure NNTPTRANSFERSTATUS
    Public nArticleId As Integer                            ' Integer
    Public dwBytesTotal As Integer                          ' DWORD
    Public dwBytesCopied As Integer                         ' DWORD
    Public dwBytesPerSecond As Integer                      ' DWORD
    Public dwTimeElapsed As Integer                         ' DWORD
    Public dwTimeEstimated As Integer                       ' DWORD
End Structure

Public Structure NVTDISPLAYINFO
    ''' <summary>
    ''' A window handle and a font handle held as 4-byte Integers; wrap them in an IntPtr to pass
    ''' them to a .NET API that takes a handle.
    ''' </summary>
    Public hWnd As Integer                         ' HWND
    Public hFont As Integer                        ' HFONT
    Public xPos As Integer                         ' int
    Public yPos As Integer                         ' int
    Public cxClient As Integer                     ' int
    Public cyClient As Integer                     ' int
    Public cxChar As Integer                       ' int
    Public cyChar As Integer                       ' int
    Public nScrollCol As Integer                   ' int
    Public nScrollRow As Integer                   ' int
    Public nMaxScrollCol As Integer                ' int
    Public nMaxScrollRow As Integer                ' int
End Structure

Public Structure POINT
    Public x As Integer                             ' LONG, sorry couldn't resist it
    Public y As Integer
End Structure

Public Structure POPTRANSFERSTATUS
    Public nMessageId As Integer                            ' Integer
    Public dwBytesTotal As Integer                          ' DWORD
    Public dwBytesCopied As Integer                         ' DWORD
    Public dwBytesPerSecond As Integer                      ' DWORD
    Public dwTimeElapsed As Integer                         ' DWORD
    Public dwTimeEstimated As Integer                       ' DWORD
End Structure


''' <summary>
''' The declared order left, top, right, bottom is the order the native side reads, 16 bytes in all.
''' </summary>
Public Structure RECT
    Public nLeft As Integer                                 ' LONG
    Public nTop As Integer                                  ' LONG
    Public nRight As Integer                                ' LONG
    Public nBottom As Integer                               ' LONG
End Structure

''' <summary>
''' Nine 4-byte fields fill 36 bytes, cData sits at offset 36, and padding to 4-byte alignment
''' brings the marshaled size to 40.
''' </summary>
Public Structure SECURITYCREDENTIALS
    Public dwSize As Integer                                ' DWORD
    Public dwProtocol As Integer                            ' DWORD
    Public dwOptions As Integer                             ' DWORD
    Public dwReserved1 As Integer                           ' DWORD
    Public dwReserved2 As Integer                           ' DWORD
    ''' <summary>
    ''' Name, password and certificate fields are addresses held as Integers, so the text they point
    ''' to must stay allocated and unmoved for as long as the native side may read it.
    ''' </summary>
    Public lpszUserName As Integer                          ' LPCTSTR
    Public lpszPassword As Integer                          ' LPCTSTR
    Public lpszCertStore As Integer                         ' LPCTSTR
    Public lpszCertName As Integer                          ' LPCTSTR
    Public cData As Byte
End Structure

''' <summary>
''' Eight DWORDs take 32 bytes, two 16-byte SYSTEMTIME values follow at offsets 32 and 48, and the
''' two string addresses end the structure at 72 bytes.
''' </summary>
Public Structure SECURITYINFO
    Public dwSize As Integer                                ' DWORD
    Public dwProtocol As Integer                            ' DWORD
    Public dwCipher As Integer                              ' DWORD
    Public dwCipherStrength As Integer                      ' DWORD
    Public dwHash As Integer                                ' DWORD
    Public dwHashStrength As Integer                        ' DWORD
    Public dwKeyExchange As Integer                         ' DWORD
    Public dwCertStatus As Integer                          ' DWORD
    Public stCertIssued As SYSTEMTIME             ' SYSTEMTIME
    Public stCertExpires As SYSTEMTIME            ' SYSTEMTIME
    ''' <summary>
    ''' Like the credential strings, issuer and subject arrive as addresses; convert each to an
    ''' IntPtr and read it with Marshal to get the text.
    ''' </summary>
    Public lpszCertIssuer As Integer                        ' LPCTSTR
    Public lpszCertSubject As Integer                       ' LPCTSTR
End Structure

Public Structure SIZE
    Public cx As Integer                                    ' LONG
    Public cy As Integer
End Structure

Public Structure SMTPTRANSFERSTATUS
    Public dwBytesTotal As Integer                          ' DWORD
    Public dwBytesCopied As Integer                         ' DWORD
    Public dwBytesPerSecond As Integer                      ' DWORD
    Public dwTimeElapsed As Integer                         ' DWORD
    Public dwTimeEstimated As Integer                       ' DWORD
End Structure

#If False Then ' Out of the build: Global_Enums.SYSTEMTIME (same fields) is the copy in use.
''' <summary>
''' Edits inside this excluded block have no effect on any layout above.
''' </summary>
Public Structure SYSTEMTIME
    Public wYear As Short                            ' WORD
    Public wMonth As Short                           ' WORD
    Public wDayOfWeek As Short                       ' WORD
    Public wDay As Short                             ' WORD
    Public wHour As Short                            ' WORD
    Public wMinute As Short                          ' WORD
    Public wSecond As Short                          ' WORD
    Public wMilliseconds As Short                    ' WORD
End Structure
#End If

''' <summary>
''' All fourteen delegates take the same four Integers: client handle, event id, error code and a
''' parameter; distinct types let each protocol's callback be declared by its own name, though a
''' method matching one matches all.
''' </summary>
Public Delegate Sub FingerEventDelegate(ByVal hClient As Integer, ByVal nEventId As Integer, ByVal dwError As Integer, ByVal dwParam As Integer)                                            ' EVENT_FINGER

''' <summary>
''' A delegate handed to native code must stay referenced from managed code for as long as the
''' native side may call it, since the garbage collector can otherwise reclaim it.
''' </summary>
Public Delegate Sub FtpEventDelegate(ByVal hClient As Integer, ByVal nEventId As Integer, ByVal dwError As Integer, ByVal dwParam As Integer)                                               ' EVENT_FTP

Public Delegate Sub GopherEventDelegate(ByVal hClient As Integer, ByVal nEventId As Integer, ByVal dwError As Integer, ByVal dwParam As Integer)                                           'EVENT_GOPHER

Public Delegate Sub HttpEventDelegate(ByVal hClient As Integer, ByVal nEventId As Integer, ByVal dwError As Integer, ByVal dwParam As Integer)                                             ' EVENT_HTTP

Public Delegate Sub IcmpEventDelegate(ByVal hClient As Integer, ByVal nEventId As Integer, ByVal dwError As Integer, ByVal dwParam As Integer)

Public Delegate Sub ImapEventDelegate(ByVal hClient As Integer, ByVal nEventId As Integer, ByVal dwError As Integer, ByVal dwParam As Integer)

Public Delegate Sub InetEventDelegate(ByVal hClient As Integer, ByVal nEventId As Integer, ByVal dwError As Integer, ByVal dwParam As Integer)                                              ' EVENT_INET

Public Delegate Sub NntpEventDelegate(ByVal hClient As Integer, ByVal nEventId As Integer, ByVal dwError As Integer, ByVal dwParam As Integer)                                             ' EVENT_NNTP

Public Delegate Sub PopEventDelegate(ByVal hClient As Integer, ByVal nEventId As Integer, ByVal dwError As Integer, ByVal dwParam As Integer)                                             ' EVENT_POP

Public Delegate Sub RshEventDelegate(ByVal hClient As Integer, ByVal nEventId As Integer, ByVal dwError As Integer, ByVal dwParam As Integer)                                             ' EVENT_RSH

Public Delegate Sub SmtpEventDelegate(ByVal hClient As Integer, ByVal nEventId As Integer, ByVal dwError As Integer, ByVal dwParam As Integer)                                             ' EVENT_SMTP

Public Delegate Sub TelnetEventDelegate(ByVal hClient As Integer, ByVal nEventId As Integer, ByVal dwError As Integer, ByVal dwParam As Integer)                                             ' EVENT_TELNET

Public Delegate Sub TimeEventDelegate(ByVal hClient As Integer, ByVal nEventId As Integer, ByVal dwError As Integer, ByVal dwParam As Integer)                                             ' EVENT_TIME

Public Delegate Sub WhoisEventDelegate(ByVal hClient As Integer, ByVal nEventId As Integer, ByVal dwError As Integer, ByVal dwParam As Integer)                                            ' EVENT_WHOIS

End Module
