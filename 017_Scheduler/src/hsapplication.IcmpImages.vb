' Builds ICMP packets and writes images under the application's html\images folder. Initialize
' fills the header fields, serializes the packet and computes its checksum from 16-bit words of
' the result. WriteHTMLImage and WriteHTMLImageFile both check the destination with
' CheckPrivateImagePathOk, create any missing folder, and refuse to replace an existing file
' unless OverWrite is set. The file extension picks the save format or rejects the write.
Option Explicit On
Option Strict On
Imports System.Text
Imports System.Web
Imports System.IO
Imports Scheduler.clsJQuery
Imports Scheduler.clsJQuery.jDataTable

Imports System.Data.SQLite
Imports System.Net.Mail
Imports System.Data
Imports System.Net.Mime.MediaTypeNames
Imports System.Drawing.Imaging
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService
	Implements HomeSeerAPI.IHSApplication
	Implements HomeSeer.PluginSdk.IHsController
#Region "structures"
    ''' <summary>
    ''' Header fields in wire order: type, code, checksum, identifier, sequence, then the payload.
    ''' </summary>
    Structure IcmpPacket

        Dim type_message As Byte
        Dim subCode_type As Byte
        Dim complement_checkSum As UShort
        Dim identifier As UShort
        Dim sequenceNumber As UShort 'Optional.
        Dim data As Byte()

        Sub Initialize(ByVal type As Byte, ByVal subCode As Byte, ByVal payload As Byte())
            type_message = type
            subCode_type = subCode
            ' The checksum is zeroed before serializing so that its own field adds nothing to the
            ' sum computed below.
            complement_checkSum = UShort.Parse("0")
            identifier = UShort.Parse("45")
            sequenceNumber = UShort.Parse("0")
            data = payload

            Dim serializedPacked As Byte() = Serialize()

            ' 16-bit words, an odd last byte padded with zero, read in machine byte order by BitConverter.
            If serializedPacked.Length() Mod 2 = 1 Then ReDim Preserve serializedPacked(serializedPacked.Length())
            ' An 11-byte packet (3-byte payload) is padded to 12 bytes, giving 6 words.
            Dim buffer As UInt16() = New UInt16(serializedPacked.Length() \ 2 - 1) {}
            Dim it As Integer = 0
            For i As Integer = 0 To (buffer.Length() - 1) Step 1
                buffer(i) = System.BitConverter.ToUInt16(serializedPacked, it)
                it += 2
            Next
            complement_checkSum = MCheckSum.Calculate(buffer, buffer.Length)
        End Sub

        ''' <summary>
        ''' The header is 8 bytes plus the payload, so a 32-byte payload gives 40. data must be set
        ''' first, because its Length is read here.
        ''' </summary>
        Function Size() As Integer
            Return (1 + 1 + 2 + 2 + 2 + data.Length)
        End Function

        Function Serialize() As Byte()
            ' BitConverter uses machine byte order, so the checksum, identifier and sequence bytes
            ' follow the host's endianness.
            Dim sequenceNumber_b As Byte() = BitConverter.GetBytes(sequenceNumber)
            Dim complement_checkSum_b As Byte() = BitConverter.GetBytes(complement_checkSum)
            Dim identifier_b As Byte() = BitConverter.GetBytes(identifier)

            Dim iterator As Integer = 0
            Dim _result As Byte() = New Byte(Size() - 1) {}

            _result(0) = type_message
            _result(1) = subCode_type

            iterator += 2

            Array.Copy(complement_checkSum_b, 0, _result, iterator, 2)
            iterator += 2

            Array.Copy(identifier_b, 0, _result, iterator, 2)
            iterator += 2

            Array.Copy(sequenceNumber_b, 0, _result, iterator, 2)
            iterator += 2

            ' The payload starts at offset 8, after the three 2-byte fields at offsets 2, 4 and 6.
            If (data.Length > 0) Then Array.Copy(data, 0, _result, iterator, data.Length)

            Return (_result)
        End Function


    End Structure
#End Region

	''' <summary>
	''' Returns False rather than throwing for a rejected path, a folder failure, an existing file
	''' without OverWrite, an unknown extension or a save error.
	''' </summary>
	Function WriteHTMLImage(ByVal Image As Drawing.Image, ByVal Dest As String, ByVal OverWrite As Boolean) As Boolean Implements HomeSeerAPI.IHSApplication.WriteHTMLImage
		Dim FName As String, Ext As String

		If Not CheckPrivateImagePathOk(Dest) Then Return False

		FName = Global_Utils.FixPath(gExePath & "\html\images\" & Dest)
        Try
            If Not IO.Directory.Exists(IO.Path.GetDirectoryName(FName)) Then
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FName))
            End If
        Catch ex As Exception
            Return (False)
        End Try
        ' The existence check comes before the extension check, so the folder may already have
        ' been created when the extension is rejected.
        If File.Exists(FName) And Not OverWrite Then Return False
		Ext = IO.Path.GetExtension(FName)

		Try
			' The extension is lowercased, so ".JPG" is saved as JPEG.
			Select Case Ext.ToLower
				Case ".jpg"
					Image.Save(FName, ImageFormat.Jpeg)
				Case ".png"
					Image.Save(FName, ImageFormat.Png)
				Case ".gif"
					Image.Save(FName, ImageFormat.Gif)
				Case ".tif"
					Image.Save(FName, ImageFormat.Tiff)
				Case ".bmp"
					Image.Save(FName, ImageFormat.Bmp)
				Case Else
					Return False
			End Select
		Catch ex As Exception
			Return False
		End Try

		Return True
	End Function

	''' <summary>
	''' Writes the bytes exactly as given, without checking that they match the extension.
	''' </summary>
	Function WriteHTMLImageFile(ByVal ImageFile() As Byte, ByVal Dest As String, ByVal OverWrite As Boolean) As Boolean Implements HomeSeerAPI.IHSApplication.WriteHTMLImageFile
		Dim FName As String, Ext As String

		If Not CheckPrivateImagePathOk(Dest) Then Return False

		FName = Global_Utils.FixPath(gExePath & "\html\images\" & Dest)
        Try
            If Not IO.Directory.Exists(IO.Path.GetDirectoryName(FName)) Then
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FName))
            End If
        Catch ex As Exception
            Return (False)
        End Try

		Ext = IO.Path.GetExtension(FName)

		' This comparison is case-sensitive, so ".JPG" falls to Case Else and returns False.
		Select Case Ext
			Case ".jpg", ".png", ".gif", ".tif", ".bmp"
                If File.Exists(FName) And Not OverWrite Then Return False
                Try
                    System.IO.File.WriteAllBytes(FName, ImageFile)
                Catch ex As Exception
                    Return (False)
                End Try
			Case Else
				Return False
		End Select

		Return True
	End Function

End Class
