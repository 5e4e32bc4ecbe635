Option Strict Off
Option Explicit On
Module CryptoAPI
	
	'--------------------------------------------------------------------------------
	' Cryptographic API Wrapper
	'
	'--------------------------------------------------------------------------------
	' API methods used:
	'
	' CryptAcquireContext
	' CryptCreateHash
	' CryptDeriveKey
	' CryptEncrypt
	' CryptDecrypt
	' CryptDestroyHash
	' CryptDestroyKey
	' CryptReleaseContext
	'
	'--------------------------------------------------------------------------------
	
	' API constants required for this wrapper.
	
	' For a list of all Win32 Microsoft Cryptographic Providers, see WINCRYPT.H
	Private Const SERVICE_PROVIDER As String = "Microsoft Base Cryptographic Provider v1.0" 'Service Provider Name
	Private Const KEY_CONTAINER As String = "Metallica" 'Name of container for cryptographic keyset
	Private Const PROV_RSA_FULL As Integer = 1 'Used with Crypto Context.
	
	Private Const PP_NAME As Integer = 4 'Get name of Provider
	Private Const PP_CONTAINER As Integer = 6 'Get name of Container
	
	Private Const CRYPT_NEWKEYSET As Integer = 8 'Used for CryptAcquireContext
	
	Private Const ALG_CLASS_DATA_ENCRYPT As Integer = (3 * 2 ^ 13) '3 shifted left 13 bits
	Private Const ALG_CLASS_HASH As Integer = (4 * 2 ^ 13) '4 shifted left 13 bits
	
	Private Const ALG_TYPE_ANY As Integer = 0
	Private Const ALG_TYPE_STREAM As Integer = (4 * 2 ^ 9) '4 shifted left 9 bits
	
	Private Const ALG_SID_RC4 As Integer = 1
	Private Const ALG_SID_MD5 As Integer = 3
	
	'Stream algorithm, CAPI provides RC4
	Private Const CALG_MD5 As Integer = (ALG_CLASS_HASH Or ALG_TYPE_ANY Or ALG_SID_MD5)
	Private Const CALG_RC4 As Integer = (ALG_CLASS_DATA_ENCRYPT Or ALG_TYPE_STREAM Or ALG_SID_RC4)
	
	Private Const ENCRYPT_ALGORITHM As Integer = CALG_RC4 'Encryption Algorithm
	Private Const NUMBER_ENCRYPT_PASSWORD As String = "´o¸sçPQ]"
	
	' API Functions needed.
	Private Declare Function CryptAcquireContext Lib "advapi32.dll" Alias "CryptAcquireContextA" (ByRef phProv As Integer, ByVal pszContainer As String, ByVal pszProvider As String, ByVal dwProvType As Integer, ByVal dwFlags As Integer) As Integer
	Private Declare Function CryptGetProvParam Lib "advapi32.dll" (ByVal hProv As Integer, ByVal dwParam As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.AnsiBStr)> ByRef pbData As String, ByRef pdwDataLen As Integer, ByVal dwFlags As Integer) As Integer
	Private Declare Function CryptGetProvParamBytes Lib "advapi32.dll" Alias "CryptGetProvParam" (ByVal hProv As Integer, ByVal dwParam As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPArray)> ByVal pbData() As Byte, ByRef pdwDataLen As Integer, ByVal dwFlags As Integer) As Integer
	Private Declare Function CryptCreateHash Lib "advapi32.dll" (ByVal hProv As Integer, ByVal Algid As Integer, ByVal hKey As Integer, ByVal dwFlags As Integer, ByRef phHash As Integer) As Integer
	Private Declare Function CryptHashData Lib "advapi32.dll" (ByVal hHash As Integer, ByVal pbData As String, ByVal dwDataLen As Integer, ByVal dwFlags As Integer) As Integer
	Private Declare Function CryptDeriveKey Lib "advapi32.dll" (ByVal hProv As Integer, ByVal Algid As Integer, ByVal hBaseData As Integer, ByVal dwFlags As Integer, ByRef phKey As Integer) As Integer
	Private Declare Function CryptDestroyHash Lib "advapi32.dll" (ByVal hHash As Integer) As Integer
	Private Declare Function CryptEncrypt Lib "advapi32.dll" (ByVal hKey As Integer, ByVal hHash As Integer, ByVal Final As Integer, ByVal dwFlags As Integer, ByVal pbData As String, ByRef pdwDataLen As Integer, ByVal dwBufLen As Integer) As Integer
	Private Declare Function CryptDestroyKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
	Private Declare Function CryptReleaseContext Lib "advapi32.dll" (ByVal hProv As Integer, ByVal dwFlags As Integer) As Integer
	Private Declare Function CryptDecrypt Lib "advapi32.dll" (ByVal hKey As Integer, ByVal hHash As Integer, ByVal Final As Integer, ByVal dwFlags As Integer, ByVal pbData As String, ByRef pdwDataLen As Integer) As Integer
	
	
	Public Const Crypto_P2 As String = "6167696C697374696365787065616C69646F63696F"
	Public Function EncryptData(ByVal data As String, ByVal Password As String) As String
		Dim sEncrypted As String
		Dim lECount As Integer
		Dim Password_Renamed As String
		
		'between 1 and 99999999... then encoded into unprintable characters
		lECount = 0
		Password_Renamed = Password & lECount
		
		sEncrypted = EncryptDecrypt(data, Password_Renamed, True)
		
		'Add first 8 chars which indicate the counter for retries in case of binary data
		'we send this back to Decrypt
		EncryptData = EncryptNumber(lECount) & sEncrypted
	End Function
	Public Function EncryptDataRecursive(ByVal data As String, ByVal Password As String) As String
		Dim sE As String
		Dim P As Integer
		Dim P1 As String
		'between 1 and 99999999... then encoded into unprintable characters
		P1 = ""
		P = 0
		P1 = Password & P
		
		'if data includes a return, line feed or character 0 then try a different password
		sE = EncryptDecrypt(data, P1, True)
		
		Do While InStr(1, sE, vbCr, CompareMethod.Binary) > 0 Or InStr(1, sE, vbLf, CompareMethod.Binary) > 0 Or InStr(1, sE, Chr(0), CompareMethod.Binary) > 0 Or InStr(1, sE, vbTab, CompareMethod.Binary) > 0
			P = P + 1
			P1 = Password & P
			sE = EncryptDecrypt(data, P1, True)
			If P = 99999999 Then
				Err.Raise(vbObjectError + 999, "EncryptData", "This data cannot be successfully encrypted")
				EncryptDataRecursive = ""
				Exit Function
			End If
		Loop 
		
		'Add first 8 chars which indicate the P counter for retries in case of binary data
		'we send this back to Decrypt
		EncryptDataRecursive = EncryptNumber(P) & sE
	End Function
	
	Public Function DecryptData(ByVal data As String, ByVal Password As String) As String
		Dim sDecrypted As String
		Dim lECount As Integer
		Dim sP As String
		
		sDecrypted = ""
		Try
			lECount = DecryptNumber(Mid(data, 1, 8))
			sP = Password & lECount
			sDecrypted = EncryptDecrypt(Mid(data, 9), sP, False)
		Catch ex As Exception
			'the decryption didn't work
			sDecrypted = ""
		End Try
		Return sDecrypted
	End Function
	''' <summary>
	''' Encrypts data with a key made of Password followed by the two further key parts (the form
	''' the core calls; its callers pass "" for both parts).
	''' </summary>
	Public Function EncryptData(ByVal data As String, ByVal Password As String, ByVal KeyPart2 As String, ByVal KeyPart3 As String) As String
		Return EncryptData(data, Password & KeyPart2 & KeyPart3)
	End Function
	''' <summary>
	''' Decrypts what the 4-argument EncryptData made with the same key parts; "" when it cannot.
	''' </summary>
	Public Function DecryptData(ByVal data As String, ByVal Password As String, ByVal KeyPart2 As String, ByVal KeyPart3 As String) As String
		Return DecryptData(data, Password & KeyPart2 & KeyPart3)
	End Function
	Public Function GetCSPDetails() As String
		Dim hProv As Integer
		Dim sBuff As String
		Dim lRetVal As Integer
		Dim pbData() As Byte
		Dim pdwDataLen As Integer
		
		sBuff = ""
		
		'/*******************************************************************
		'* First, establish a cryptographic context.
		'*******************************************************************/
		lRetVal = CryptAcquireContext(hProv, KEY_CONTAINER, SERVICE_PROVIDER, PROV_RSA_FULL, CRYPT_NEWKEYSET)
		If lRetVal = 0 Then
			lRetVal = CryptAcquireContext(hProv, KEY_CONTAINER, SERVICE_PROVIDER, PROV_RSA_FULL, 0)
		End If
		If lRetVal = 0 Then '/* error encountered in acquiring context */
			HandleError("Error during CryptAcquireContext for a new key container." & vbNewLine & "A container with this name probably already exists.")
			GetCSPDetails = "CryptAcquireContext Error"
			Exit Function
		End If
		
		'/*******************************************************************
		'* Get Name of Provider
		'*******************************************************************/
		pdwDataLen = 1000
		ReDim pbData(pdwDataLen)
		lRetVal = CryptGetProvParamBytes(hProv, PP_NAME, pbData, pdwDataLen, 0)
		If lRetVal Then
			sBuff = "Cryptographic Service Provider name: " & ByteToStr((pbData), pdwDataLen)
		End If
		
		'/*******************************************************************
		'* Get Name of Container
		'*******************************************************************/
		pdwDataLen = 1000
		ReDim pbData(pdwDataLen)
		lRetVal = CryptGetProvParamBytes(hProv, PP_CONTAINER, pbData, pdwDataLen, 0)
		If lRetVal Then
			sBuff = sBuff & vbNewLine & "Key Container name: " & ByteToStr((pbData), pdwDataLen)
		End If
		
		'/*******************************************************************
		'* Release the cryptographic context
		'*******************************************************************/
		If hProv Then
			CryptReleaseContext(hProv, 0)
		End If
		
		GetCSPDetails = sBuff
		
	End Function
	Private Function EncryptDecrypt(ByVal data As String, ByVal Password As String, ByVal Encrypt As Boolean) As String
		
		'Encryption takes password and uses it to seed the CryptCreateHash API.
		'Encrypt/Decrypt the data.
		
		'create a crypto context
		Dim hProv As Integer
		Dim hHash As Integer
		Dim hKey As Integer
		Dim Text_Renamed As String
		Dim pdwDataLen As Integer
		
		'// First, establish a cryptographic and hash context.
		'These API must be called in this order to gain full control of your key container.
		
		'Next, use Crypto Context handle to initialize encryption, and decryption.
		
		'First, attempt to create a new key container, then fall back to the existing one.
		If AcquireContext(hProv, CRYPT_NEWKEYSET) = 0 Then
			If AcquireContext(hProv, 0) = 0 Then
				HandleError("Error during CryptAcquireContext for a new key container." & vbNewLine & "A container with this name probably already exists.")
				' No system crypto library (not Windows): the same key derivation and cipher in managed code.
				EncryptDecrypt = DerivedKeyRC4(data, Password, Encrypt)
				Exit Function
			End If
		End If
		
		'Create hash object - to be used to seed the password to generate a symmetric key
		If CryptCreateHash(hProv, CALG_MD5, 0, 0, hHash) = 0 Then
			HandleError("Error during CryptCreateHash!")
		End If
		
		'Hash the password
		If CryptHashData(hHash, Password, Len(Password), 0) = 0 Then
			HandleError("Error during CryptHashData.")
		End If
		
		'Create Derived key for Encrypting/Decrypting
		If CryptDeriveKey(hProv, ENCRYPT_ALGORITHM, hHash, 0, hKey) = 0 Then
			HandleError("Error during CryptDeriveKey!")
		End If
		
		'At this point we can now use HKey for Encryption AND Decryption
		
		Text_Renamed = data
		pdwDataLen = Len(data) 'do not add 1 for vbNullChar (an'esc chars cause probs for encrypt)
		If Encrypt Then
			'Encrypt
			If CryptEncrypt(hKey, 0, 1, 0, Text_Renamed, pdwDataLen, pdwDataLen) = 0 Then
				HandleError("Error during CryptEncrypt.")
			End If
		Else
			'Decrypt
			If CryptDecrypt(hKey, 0, 1, 0, Text_Renamed, pdwDataLen) = 0 Then
				HandleError("Error during CryptDecrypt.")
			End If
		End If
		EncryptDecrypt = Mid(Text_Renamed, 1, pdwDataLen)
		
TidyUp: 
		'Destroy Key
		If hKey Then
			CryptDestroyKey(hKey)
		End If
		
		'Destroy hash object
		If hHash Then
			CryptDestroyHash(hHash)
		End If
		
		'Release provider handle.
		If hProv Then
			CryptReleaseContext(hProv, 0)
		End If
		
	End Function
	
	''' <summary>
	''' CryptAcquireContext; where the system has no such library (not Windows), that counts as the
	''' call failing (0).
	''' </summary>
	Private Function AcquireContext(ByRef hProv As Integer, ByVal dwFlags As Integer) As Integer
		Try
			Return CryptAcquireContext(hProv, KEY_CONTAINER, SERVICE_PROVIDER, PROV_RSA_FULL, dwFlags)
		Catch ex As DllNotFoundException
			Return 0
		Catch ex As EntryPointNotFoundException
			Return 0
		End Try
	End Function

	''' <summary>
	''' What the base provider does with the calls above: the key is derived from the MD5 hash of the
	''' password (40 bits, the rest of the 128-bit key zero), and RC4 encrypts or decrypts the text's
	''' bytes (one byte a character, code page 1252, as the ANSI Declares pass them; a character up to 255
	''' is its own byte, and the encrypted text is one character a byte, which EncodeHex and DecodeHex keep).
	''' </summary>
	Private Function DerivedKeyRC4(ByVal data As String, ByVal Password As String, ByVal Encrypt As Boolean) As String
		Dim ansi As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
		Dim hash() As Byte = System.Security.Cryptography.MD5.Create().ComputeHash(ansi.GetBytes(Password))
		Dim key(15) As Byte
		Array.Copy(hash, key, 5)
		Dim S(255) As Integer
		Dim i, j, t As Integer
		For i = 0 To 255
			S(i) = i
		Next
		j = 0
		For i = 0 To 255
			j = (j + S(i) + key(i Mod 16)) And 255
			t = S(i) : S(i) = S(j) : S(j) = t
		Next
		Dim buf() As Byte = Array.ConvertAll(data.ToCharArray, Function(c) If(AscW(c) < 256, CByte(AscW(c)), ansi.GetBytes(c.ToString)(0)))
		i = 0 : j = 0
		For n As Integer = 0 To buf.Length - 1
			i = (i + 1) And 255
			j = (j + S(i)) And 255
			t = S(i) : S(i) = S(j) : S(j) = t
			buf(n) = CByte(buf(n) Xor S((S(i) + S(j)) And 255))
		Next
		Return If(Encrypt, System.Text.Encoding.GetEncoding(28591), ansi).GetString(buf)
	End Function

	Private Sub HandleError(ByVal Error_Renamed As String)
	End Sub
	
	' Converts a NULL terminated string of bytes to a string.
	Private Function ByteToStr(ByRef ByteArray() As Byte, ByVal lLength As Integer) As String
		Dim iCount As Integer
		Dim strTemp As String
		strTemp = ""
		For iCount = LBound(ByteArray) To LBound(ByteArray) + lLength - 1
			strTemp = strTemp & Chr(ByteArray(iCount))
		Next 
		ByteToStr = strTemp
	End Function
	Private Function EncryptNumber(ByVal lNumber As Integer) As String
		Dim iCount As Integer
		Dim sData As String
		Dim sResult As String
		
		sData = ""
		sResult = ""
		
		'0000000-99999999
		sData = Format(lNumber, "00000000")
		
		'encryption can change characters ending in \0 which cause problems with
		'the C++ and VB programs... so we encode the number into 8 unprintable
		'characters before sending
		For iCount = 1 To 8
			sResult = sResult & Chr(Asc(Mid(NUMBER_ENCRYPT_PASSWORD, iCount, 1)) + Val(Mid(sData, iCount, 1)))
		Next 
		
		EncryptNumber = sResult
	End Function
	Private Function DecryptNumber(ByVal sNumber As String) As Integer
		Dim iCount As Integer
		Dim lNum As Integer
		
		lNum = 0
		For iCount = 1 To 8
			lNum = (10 * lNum) + (Asc(Mid(sNumber, iCount, 1)) - Asc(Mid(NUMBER_ENCRYPT_PASSWORD, iCount, 1)))
		Next 
		DecryptNumber = lNum
		
	End Function
End Module
