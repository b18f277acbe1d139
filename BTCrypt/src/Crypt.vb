''' <summary>
''' Exposes to COM two string methods that encrypt text into a hex string and decrypt it back, both
''' routed through the private Crypt function with an action letter. Encryption turns the text into
''' UTF-16 bytes and writes a random starting value as the first hex pair. It then adds the previous
''' output value to each byte modulo 255 and XORs in the low byte of the next key character, cycling
''' through the key. Decryption reads each hex pair, XORs the same key byte and subtracts the
''' previous pair's value. Exceptions and unknown actions yield an empty string.
''' </summary>
<ComClass(Crypt.ClassId, Crypt.InterfaceId)> _
Public Class Crypt

    ''' <summary>
    ''' The two GUIDs identify the class and its interface to COM through the ComClass attribute.
    ''' </summary>
    Public Const ClassId As String = "0C274A87-CDA0-493B-A69C-9F32B3E253C7"
    Public Const InterfaceId As String = "7C60060C-826E-44D4-B21E-420096C35AB3"
    Public Const EventsId As String = ""

    Public Function CryptData(Data As String, PrivateKey As String) As String
        CryptData = Crypt("E", PrivateKey, Data)
    End Function

    Public Function DecryptData(Data As String, PrivateKey As String) As String
        DecryptData = Crypt("D", PrivateKey, Data)
    End Function

    Private Function ConvertStringToByteArray(stringToConvert As String) As Byte()
        ' UnicodeEncoding gives little-endian UTF-16, two bytes per character, so each character's
        ' low byte sits at an even index.
        Return (New System.Text.UnicodeEncoding()).GetBytes(stringToConvert)
    End Function

    '---------------------------------------------------------
    '   In: action    D = Decrypt; E = EncrypT
    '       src       Source to encrypt or decrypt (String)
    '       key       Password (String)
    '  Out: Encrypted or decrypted String
    '---------------------------------------------------------
    Private Function Crypt(Action As String, KEY As String, Src As String) As String
        Dim strTemp As String, strRes As String
        Dim intKLen As Integer, i As Integer
        Dim intTemp As Integer, intKPos As Integer
        Dim intSrcPos As Integer, intSrcAsc As Integer
        Dim bytSrc() As Byte, bytKey() As Byte
        Dim strHex As String

        Dim b As Integer

        Try
            If Src = "" Then
                ' EXIT if there is noText to process
                Crypt = ""
                Exit Function
            End If

            intKLen = Len(KEY)

            If Action = "E" Then
                ' ENCRYPT

                bytSrc = ConvertStringToByteArray(Src)
                bytKey = ConvertStringToByteArray(KEY)

                Randomize()
                ' Rnd lies in [0,1), so this value is 1 to 255; it starts the chain and is stored
                ' as the first hex pair.
                intSrcAsc = Int((Rnd() * 10000) Mod 255) + 1
                strHex = Hex(intSrcAsc)
                If Len(strHex) = 1 Then strHex = "0" & strHex

                For intSrcPos = LBound(bytSrc) To UBound(bytSrc)
                    intTemp = bytSrc(intSrcPos) + intSrcAsc

                    If intTemp = 0 Then
                        intTemp = intTemp
                    Else
                        intTemp = intTemp Mod 255
                    End If
                    'il byte 255 darebbe lo stesso valore del byte 0 (Mod 255): va sul 255, che Mod 255 non dà mai
                    If bytSrc(intSrcPos) = 255 Then intTemp = 255

                    If intKPos < intKLen Then
                        intKPos = intKPos + 1
                    Else
                        intKPos = 1
                    End If

                    ' intKPos runs from 1 to the key length and wraps, and intKPos*2-2 selects
                    ' that key character's low byte; e.g. byte 65 plus seed 16 gives 81, and 81
                    ' Xor 107 ("k") gives 3A.
                    intTemp = intTemp Xor bytKey(intKPos * 2 - 2)

                    strTemp = Hex(intTemp)
                    If Len(strTemp) = 1 Then
                        strHex = strHex & "0" & strTemp
                    Else
                        strHex = strHex & strTemp
                    End If

                    ' Each output value is added to the next byte, so decryption must walk the
                    ' pairs in the same order.
                    intSrcAsc = intTemp

                Next intSrcPos

                Crypt = strHex

            ElseIf Action = "D" Then
                ' DECRYPT
                intSrcAsc = Val("&H" & Mid(Src, 1, 2))
                bytKey = ConvertStringToByteArray(KEY)
                ' For 2+2n hex digits this sizes the array to n bytes.
                ReDim bytSrc(Len(Src) / 2 - 2)

                For intSrcPos = 3 To Len(Src) Step 2
                    intTemp = Val("&H" & Trim(Mid(Src, intSrcPos, 2)))
                    If intKPos < intKLen Then
                        intKPos = intKPos + 1
                    Else
                        intKPos = 1
                    End If

                    b = intTemp Xor bytKey(intKPos * 2 - 2)
                    If b - intSrcAsc = 0 Then
                        b = 0
                    Else
                        If b <= intSrcAsc Then
                            ' Undoes the Mod 255 wrap: byte 250 after value 10 encrypts to 5, and
                            ' 255+5-10 gives 250 back.
                            b = 255 + b - intSrcAsc
                        Else
                            b = b - intSrcAsc
                        End If
                    End If
                    If (intTemp Xor bytKey(intKPos * 2 - 2)) = 255 Then b = 255    '255 è solo il byte 255 (vedi cifratura)
                    bytSrc(i) = b
                    i = i + 1
                    intSrcAsc = intTemp
                Next intSrcPos

                strRes = New System.Text.UnicodeEncoding().GetString(bytSrc)
                Crypt = strRes
            Else
                '-- Unrecognized action!
                Crypt = ""
            End If
        Catch ex As Exception
            ' Any exception, such as indexing the key bytes when the key is empty, returns an
            ' empty string.
            Crypt = ""
        End Try
    End Function

End Class
