Imports System.Security.Cryptography    '' System.Securityを参照設定に追加していない場合に必要(「System.Securityを参照設定に追記」でインポートの自動追加可)
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

Namespace SkSecurity
''' <summary>
''' 周辺の情報で暗号する
''' </summary>
<ComClass(SkSecurity.ClassId, SkSecurity.InterfaceId, SkSecurity.EventsId)> _
Public Class SkSecurity
    ''アセンブリのGUIDを取得
    Public Const ClassId As String = "4fc06bcf-e9f0-4968-a5ee-50da5152ffcf"
    ''' <summary>
    ''' COM identifiers for the ComClass attribute on this class.
    ''' </summary>
    Public Const InterfaceId As String = "b1e1a87e-d55b-43a8-94a2-5ca8b49df706"
    Public Const EventsId As String = "f774affb-87a0-4e86-8cc0-11ced0f7bb36"

    'キー0
    ''PCの環境でORGを復号できる暗号化キー(Rijndaelのキー)
    Public Shared ReadOnly SecurityKey0() As Byte _
    = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
    &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
    &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
    &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

    ''keyを暗号化するIV(RijndaelのIV)
    Public Shared ReadOnly SecurityIV0() As Byte _
    = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}


    'キー1
    ''PCの環境でORGを復号できる暗号化キー(Rijndaelのキー)
    Public Shared ReadOnly SecurityKey1() As Byte _
    = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
    &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
    &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
    &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

    ''keyを暗号化するIV(RijndaelのIV)
    Public Shared ReadOnly SecurityIV1() As Byte _
    = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}


    ''' <summary>
    ''' [Endoding]周辺情報で暗号化する(Rijndael)
    ''' </summary>
    ''' <param name="strOrg">暗号化対象文字列</param>
    ''' <param name="strCryptoData">暗号化した文字列(データはbytCryptoDataにセットする</param>
    ''' <param name="bytkey">暗号化キー</param>
    ''' <param name="bytIV">暗号化キーの暗号化IV</param>
    Public Sub Angoka(ByRef strOrg As String, ByRef strCryptoData As String, ByRef bytCryptoData() As Byte, _
                                bytkey() As Byte, bytIV() As Byte)
        ' 暗号化：文字列をバイト型配列へ変換します。(エンコード:.NET Framework 既定の Encoding)
        Dim bytData As Byte
        ' Encoding.Default is the system ANSI code page. Fukugo decodes with the same encoding, so
        ' the round trip holds only for text that code page can represent.
        Dim bytArray() As Byte = System.Text.Encoding.Default.GetBytes(strOrg)
        ' The input stream is written in one pass below and the ciphertext is read back from ms
        ' afterwards.
        Dim ms As New MemoryStream
        ' RijndaelManagedオブジェクト生成
        Dim rijndael As New RijndaelManaged
        Try
            ' ストリームへ書き込む
            Dim cs As New System.Security.Cryptography.CryptoStream(ms, _
                                rijndael.CreateEncryptor(bytkey, bytIV), CryptoStreamMode.Write)
            cs.Write(bytArray, 0, bytArray.Length)
            ' FlushFinalBlock writes the padded last block; reading ms before it would lose that
            ' block and make the data undecryptable.
            cs.FlushFinalBlock()

            'MemoryStreamの内容をバイト型配列にする
            bytCryptoData = ms.ToArray
            ' Each ciphertext byte becomes its decimal value joined by underscores, e.g. bytes 12,
            ' 200, 7 give 12_200_7, the form that the string overload of fukugo parses.
            For Each bytData In bytCryptoData
                ' The loop extends whatever strCryptoData already holds, so callers must pass an
                ' empty string to get only this ciphertext.
                If strCryptoData = "" Then
                    strCryptoData = bytData.ToString
                Else
                    strCryptoData = strCryptoData + "_" + bytData.ToString
                End If
            Next

            ' ストリームを閉じる
            ms.Close()
            cs.Close()
        Catch err As Exception
            ' Errors are shown in a message box and not rethrown, so the caller can tell failure
            ' from success only by inspecting the outputs.
            MsgBox(err.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' [Endoding]暗号化されているデータを周辺情報で復号する(Rijndael)
    ''' </summary>
    ''' <param name="strOrg">復号した文字列</param>
    ''' <param name="bytCryptoData">復号対象のbyteデータ</param>
    ''' <param name="bytkey">暗号化キー</param>
    ''' <param name="bytIV">暗号化キーの暗号化IV</param>
    Public Sub Fukugo(ByRef strOrg As String, ByVal bytCryptoData() As Byte, _
                                 bytkey() As Byte, bytIV() As Byte)
        '//// 復号 ////////////////////////////////////////////////////////////////////////////////

        ' 暗号化結果のバイト型配列を MemoryStream へ変換します。
        Dim msResult As New MemoryStream(bytCryptoData)

        ' RijndaelManaged オブジェクト
        Dim rijndael As New RijndaelManaged
        ' Key and IV must be the exact pair used by Angoka. A mismatch or truncated data usually
        ' surfaces as a CryptographicException when the final padded block is read.
        Try
            ' CryptoStream オブジェクトを作成します。(Using: 復号エラーでも変換と共に閉じる)
            Using ictResult As ICryptoTransform = rijndael.CreateDecryptor(bytkey, bytIV), csResult As New CryptoStream(msResult,
                                ictResult, CryptoStreamMode.Read)

                ' StreamReader オブジェクトを作成します。(Angoka と同じ既定の Encoding で読む)
                Using srResult As New StreamReader(csResult, System.Text.Encoding.Default)

                    ' ReadToEnd pulls every decrypted byte through the stream and decodes it with
                    ' the same ANSI code page that Angoka used.
                    strOrg = srResult.ReadToEnd

                    ' StreamReader を閉じます。
                End Using

                ' CryptoSteram オブジェクトを閉じます。
            End Using
        Catch err As Exception
            ' Rethrown unchanged, unlike Angoka, so decryption failures reach the caller.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' [Endoding]暗号化されているデータを周辺情報で復号する(Rijndael)
    ''' </summary>
    ''' <param name="strOrg">復号した文字列</param>
    ''' <param name="strCryptoData">複合対象の文字列データ(データは「_」で分割して指定してください。 例1_1_1_3_4_5 </param>
    ''' <param name="strSplit">strCryptoDataを分割する文字列 ""の場合は「_」で扱う</param>
    ''' <param name="bytkey">暗号化キー</param>
    ''' <param name="bytIV">暗号化キーの暗号化IV</param>
    Public Sub fukugo(ByRef strOrg As String, ByVal strCryptoData As String, _
                                ByVal strSplit As String, bytkey() As Byte, bytIV() As Byte)

        'strSplit = ""の場合「_」を使用する
        If strSplit = "" Then
            ' Visual Basic names are case-insensitive, so this fukugo is an overload of Fukugo. It
            ' takes the underscore-joined text that Angoka produces, and an empty separator falls
            ' back to that underscore.
            strSplit = "_"
        End If

        'バイト型配列の上限を決定
        Dim lngUBOUND As Integer = UBound(Split(strCryptoData, strSplit))

        '前処理：バイト型配列の作成
        Dim bytCryptoData(lngUBOUND) As Byte

        '前処理：文字列からバイト型配列へ変換
        Dim strSplitData() As String = Split(strCryptoData, strSplit)
        ' Both Split calls yield the same pieces, e.g. 12_200_7 gives three pieces, an upper bound
        ' of 2 and a three-byte array.
        Dim i As Integer
        For i = 0 To lngUBOUND
            ' Each piece must be a whole number from 0 to 255. A value like 256 makes CByte
            ' overflow, and an empty piece fails CInt. Both throw before the Try below, straight
            ' to the caller.
            bytCryptoData(i) = CByte(CInt(strSplitData(i)))
        Next

        ' From here the steps match the byte-array Fukugo.
        Dim msResult As New MemoryStream(bytCryptoData)
        Dim rijndael As New RijndaelManaged
        Try
            ' CryptoStream オブジェクトを作成します。(Using: 復号エラーでも変換と共に閉じる)
            Using ictResult As ICryptoTransform = rijndael.CreateDecryptor(bytkey, bytIV), csResult As New CryptoStream(msResult, _
                                ictResult, CryptoStreamMode.Read)

                'StreamReader オブジェクトを作成します。(Angoka と同じ既定の Encoding で読む)
                Using srResult As New StreamReader(csResult, System.Text.Encoding.Default)

                    strOrg = srResult.ReadToEnd

                    ' StreamReader を閉じます。
                End Using

                ' CryptoSteram オブジェクトを閉じます。
            End Using

        Catch err As Exception
            ' Rethrown so that a wrong key or malformed ciphertext reaches the caller.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' [Endoding]周辺情報で暗号化する(Rijndael)
    ''' </summary>
    ''' <param name="intKeyKeiretu">使用するキーの系統</param>
    ''' <param name="strCardID">ICカードの文字列</param>
    ''' <param name="strUsbID">USBのID</param>
    ''' <param name="byt">暗号後のデータ</param>
    Public Sub Angoka_ICCard(ByVal intKeyKeiretu As Integer, ByVal strCardID As String, ByVal strUsbID As String, ByRef byt() As Byte)
        ' Each pass overwrites both digits, so only the last character of strCardID decides them;
        ' an empty card ID leaves both at 0.
        Dim intOne As Integer, intTen As Integer
        For i As Integer = 0 To strCardID.Length - 1
            '一の位整数の取得 
            intOne = Asc(strCardID.Substring(i, 1)) Mod 83
            '十の位整数の取得 
            intTen = Asc(strCardID.Substring(i, 1)) \ 75
        Next

        ' Reduce both to single digits. For a last character A (code 65), 65 Mod 83 is 65, giving
        ' 5, and 65 \ 75 is 0, giving 0. For Z (code 90) the digits are 7 and 1.
        intOne = intOne Mod 10
        intTen = intTen Mod 10

        ' The USB ID is wrapped between the two digits, e.g. a card ending in A and USB ID X9 give
        ' 5X90; fukugo_ICCard later checks and strips these digits.
        Dim strOrg As String = intOne & strUsbID & intTen
        ' Only receives Angoka's text output, which is not used here; the result the caller needs
        ' comes back through byt.
        Dim strCryptoData As String = ""

        Select Case intKeyKeiretu

            Case 0
                ' Series 0 encrypts with SecurityKey0 and SecurityIV0 and writes the ciphertext
                ' into byt.
                Angoka(strOrg, strCryptoData, byt, SecurityKey0, SecurityIV0)
            Case 1
                Stop
            Case 2
                Stop
            Case Else
                Stop
        End Select

    End Sub

    ''' <summary>
    ''' [Endoding]暗号化されているデータを周辺情報で復号する(Rijndael)
    ''' </summary>
    ''' <param name="intKeyKeiretu">使用するキーの系統</param>
    ''' <param name="strCardID">ICカードの文字列</param>
    ''' <param name="strUsbID">復号したUSBのID</param>
    ''' <param name="byt">暗号後のデータ</param>
    Public Sub fukugo_ICCard(ByVal intKeyKeiretu As Integer, ByVal strCardID As String, ByRef strUsbID As String, ByVal byt() As Byte)
        ' Decryption runs first; an exception from Fukugo propagates out of this method before any
        ' check.
        Dim strOrg As String = ""
        Select Case intKeyKeiretu
            Case 0
                ' Uses the same key pair as Angoka_ICCard's series 0, which is required to recover
                ' the text.
                Fukugo(strOrg, byt, SecurityKey0, SecurityIV0)
            Case 1
                Stop
            Case 2
                Stop
            Case Else
                Stop
        End Select

        ' Recomputes the two digits exactly as Angoka_ICCard does, so the card must end in a
        ' character that gives the same digits as at encryption time.
        Dim intOne As Integer, intTen As Integer
        For i As Integer = 0 To strCardID.Length - 1
            '一の位整数の取得 
            intOne = Asc(strCardID.Substring(i, 1)) Mod 83
            '十の位整数の取得 
            intTen = Asc(strCardID.Substring(i, 1)) \ 75
        Next

        intOne = intOne Mod 10
        intTen = intTen Mod 10

        ' The first and last characters must equal the recomputed digits. Text produced by
        ' Angoka_ICCard always has at least two characters, so both substrings are in range.
        If strOrg.Substring(0, 1) = intOne.ToString.Trim And strOrg.Substring(strOrg.Length - 1, 1) = intTen.ToString.Trim Then
            ' Drops the two digits, e.g. 5X90 gives X9.
            strUsbID = strOrg.Substring(1, strOrg.Length - 2)
        Else
            ' On a mismatch the user is told and strUsbID is set empty, which callers can test
            ' for.
            MsgBox("ICカード情報が不正です。担当者に連絡してください。")
            strUsbID = ""
        End If

    End Sub

End Class

''' <summary>
''' Stateless AES helpers. Both the key and the IV come from the key string on every call, so the
''' same text and key always give the same Base64 output, and DecryptString needs only that key
''' string.
''' </summary>
Public Class SecurityAngo

    ''' <summary>
    ''' 指定された文字列をAESアルゴリズムにより暗号化する
    ''' </summary>
    ''' <param name="str">暗号化する文字列</param>
    ''' <param name="key">暗号化に使用するキー文字列（任意の長さ）</param>
    ''' <returns>暗号化された文字列</returns>
    Public Shared Function EncryptString(ByVal str As String, ByVal key As String) As String
        ' 文字列をバイト型配列に変換する
        Dim strBytes As Byte() = Encoding.UTF8.GetBytes(str)
        ' AesManaged defaults to a 32-byte key and a 16-byte IV with CBC and PKCS7, so the key
        ' bytes are fitted to two different lengths below.
        Dim aes As New AesManaged()
        Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(key)

        ' キーとなるバイト型配列をAesManaged.KeySizeまたはBlockSize
        '（どちらも長さは同じ）に変形している
        aes.Key = ResizeBytesArray(keyBytes, aes.Key.Length)
        ' The IV comes from the same key bytes fitted to 16. For example, a 20-byte key is
        ' zero-padded for the 32-byte key, but for the IV its bytes 16 to 19 are XORed into
        ' positions 0 to 3.
        aes.IV = ResizeBytesArray(keyBytes, aes.IV.Length)

        ' 暗号化する
        Dim bytesEncrypt As Byte()
        Using msEncrypt As New MemoryStream()
            ' 暗号化オブジェクト作成
            Dim ict As ICryptoTransform = aes.CreateEncryptor()

            ' CryptoStream作成
            Using encStream As New CryptoStream(msEncrypt, _
             ict, CryptoStreamMode.Write)
                ' 暗号化する
                encStream.Write(strBytes, 0, strBytes.Length)
                ' FlushFinalBlock writes the padding block before ToArray reads the stream; a
                ' 5-byte UTF-8 string becomes 16 bytes and then 24 Base64 characters.
                encStream.FlushFinalBlock()

                ' 暗号化されたバイト型配列を取得する
                bytesEncrypt = msEncrypt.ToArray()
            End Using
        End Using

        ' 暗号化されたバイト型配列を文字列に変換して返す
        Return Convert.ToBase64String(bytesEncrypt)
    End Function

    ''' <summary>
    ''' 暗号化された文字列を、AESアルゴリズムにより複合化する
    ''' </summary>
    ''' <param name="str">AESアルゴリズムにより暗号化された文字列</param>
    ''' <param name="key">str内の暗号化に用いたキー文字列と同じもの</param>
    ''' <returns>複合化された文字列</returns>
    Public Shared Function DecryptString(ByVal str As String, ByVal key As String) As String
        ' The input must be Base64 from EncryptString with the same key string. Bad Base64 throws
        ' FormatException and a wrong key usually a CryptographicException; neither is caught
        ' here.
        Dim decrypted As String = String.Empty
        Dim aes As New AesManaged()
        Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(key)

        ' キーを、AesManaged.KeySizeまたはBlockSizeの長さにする
        aes.Key = ResizeBytesArray(keyBytes, aes.Key.Length)
        ' Key and IV must be derived exactly as in EncryptString, or the blocks will not decrypt.
        aes.IV = ResizeBytesArray(keyBytes, aes.IV.Length)

        'Base64で文字列をバイト型配列に戻す
        Dim bytesEncrypt As Byte() = Convert.FromBase64String(str)

        Using msDecrypt As New MemoryStream(bytesEncrypt)
            ' 複合化オブジェクト作成
            Dim ict As ICryptoTransform = aes.CreateDecryptor()

            ' CryptoStream作成
            Using decStream As New CryptoStream(msDecrypt, _
             ict, CryptoStreamMode.Read)

                ' UTF-8 decoding mirrors the GetBytes call in EncryptString.
                Using srDecrypt As New StreamReader(decStream, _
                 Encoding.UTF8)
                    ' 複合化する
                    decrypted = srDecrypt.ReadToEnd()
                End Using
            End Using
        End Using
        Return decrypted
    End Function

    ''' <summary>
    ''' Fits a byte array to newSize. Shorter input is copied and zero-padded at the end; longer
    ''' input is XOR-folded cyclically. For bytes 1,2,3,4,5,6 and newSize 4, the result is 1 Xor 5,
    ''' 2 Xor 6, 3, 4, which is 4,4,3,4.
    ''' </summary>
    Private Shared Function ResizeBytesArray(ByVal bytes As Byte(), ByVal newSize As Integer) As Byte()
        Dim newBytes(newSize - 1) As Byte

        ' Input of equal length also takes this branch and is copied unchanged.
        If bytes.Length <= newSize Then
            '指定された長さの方が大きい時
            'newBytesの後ろの方に0が入る
            For i As Integer = 0 To bytes.Length - 1
                newBytes(i) = bytes(i)
            Next
        Else
            '指定された長さの方が小さい時
            '長さが同じになるまで、XORをとる
            Dim j As Integer = 0
            For i As Integer = 0 To bytes.Length - 1
                newBytes(j) = newBytes(j) Xor bytes(i)
                j += 1
                ' Wraps j back to 0 so the excess bytes keep folding onto the start.
                If j >= newBytes.Length Then
                    j = 0
                End If
            Next
        End If

        Return newBytes
    End Function


End Class

''' <summary>
''' TripleDES wrapper whose key is derived once in the constructor; instances built from the same
''' key string encrypt and decrypt each other's output.
''' </summary>
Public NotInheritable Class SkSimple3Des
    Private TripleDes As TripleDESCryptoServiceProvider

    ''' <summary>
    ''' SHA-1 gives 20 bytes from the UTF-16 key text, and ReDim Preserve cuts or zero-pads that to
    ''' length. A 24-byte TripleDES key is thus the hash plus four zero bytes, and an 8-byte IV is
    ''' the first eight hash bytes.
    ''' </summary>
    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        Dim sha1 As New SHA1CryptoServiceProvider

        ' Hash the key 
        Dim keyBytes() As Byte = _
            System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = sha1.ComputeHash(keyBytes)

        ' Truncate or pad the hash 
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

    Sub New(ByVal key As String)
        ' Initialize the crypto provider.
        TripleDes = New System.Security.Cryptography.TripleDESCryptoServiceProvider
        ' KeySize is in bits and \ 8 converts it to bytes, e.g. the default 192 gives 24.
        TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
        ' The IV is derived from a constant rather than the key, so it is the same for every
        ' instance.
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
    End Sub

    Public Function EncryptData(ByVal plaintext As String) As String
        ' Text is encoded as UTF-16 at two bytes per character, so abc becomes 6 bytes, is padded
        ' to one 8-byte block and is returned as 12 Base64 characters.
        Dim plaintextBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(plaintext)
        Dim ms As New System.IO.MemoryStream
        Dim encStream As New CryptoStream(ms, TripleDes.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
        encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
        encStream.FlushFinalBlock()
        Return Convert.ToBase64String(ms.ToArray)
    End Function

    Public Function DecryptData(ByVal encryptedtext As String) As String
        Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)
        Dim ms As New System.IO.MemoryStream
        ' Decryption also uses Write mode: ciphertext is pushed in and plaintext collects in ms.
        ' FlushFinalBlock removes the padding, and a wrong key usually throws there.
        Dim decStream As New CryptoStream(ms, TripleDes.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
        decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
        decStream.FlushFinalBlock()
        ' Decoded as UTF-16 to mirror EncryptData.
        Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
    End Function
End Class
End Namespace
