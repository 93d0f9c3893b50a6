Imports System.Runtime.InteropServices

''' <summary>
''' Declared again in LockStarApi.SKAPI.vb as Partial Module LockStarApi, and both declarations form
''' one module.
''' Declare without Ansi or Unicode marshals String parameters as ANSI.
''' </summary>
Module LockStarApi
    ' SKAPIInitialize
    '  LockStarApi初期化関数
    '  LockStarAPIを初期化する。成功時は'SCOK'を返す。
    '
    ' SKAPIClose関数
    '   LockStarApi終了関数
    '       LockStarAPIを終了する。
    '
    ' SKAPIGetUserData関数
    '   データ取得関数
    '       ユーザーデータを取得する。64バイトの読み込みが可能。'SCOK'の場合、正常に終了している。
    '       readPwd:読み取りパスワードを指定する。
    '       buffer:読み込みバッファのポインタ
    '
    ' SKAPISetUserData関数
    '   データ更新関数
    '       ユーザーデータを更新する。64バットの書き込みが可能。'SCOK'の場合、正常に更新された。
    '       writePwd:書き込みパスワード
    '       buffer:書き込みバッファのポインタ
    '
    ' SKAPIEnumDevices関数
    '   デバイス検索関数
    '   　検索を開始する。
    '
    ' SKAPIChangeAdminPassword関数
    '   パスワード変更
    '   　使用させてもらえないと思うので下記にエラーコードだけ記す。
    '　　　 'SCNOTAVAILABLE' 操作が禁止されている
    '　　　 'SCNOTMATCH' 以前のパスワードが間違っている
    '       'SCERRORMODFIEDPASSWORD' パスワードが正しくない
    '       'SCERRORPASSWORD_LEN' パスワードの長さエラー
    '
    ' SKAPIGetControlData関数
    '  コントロールデータの取得
    '   コントロールデータを末尾から12バイト取得する
    '       'UUUU' 未初期化(0x55)
    ' SKAPISetControlData関数
    '  コントロールデータの更新
    '   コントロールデータを末尾から12バイト更新する
    '       'UUUU' 未初期化(0x55)

    Public Declare Function PKAPISHA1HashbyHard Lib "LTPKAPI.DLL" (ByRef pidDevice As System.Guid, ByVal readPwd As Integer, ByRef PlainText As Byte, _
                                                                                     ByVal ulLength As Integer, ByRef pudDigest As Byte) As Short
    ''' <summary>
    ''' Each ByRef Byte parameter takes the first element of an array, e.g. arr(0), and native code
    ''' reads ulLength bytes from there. A SHA-1 digest is 20 bytes, so the array behind pudDigest
    ''' needs at least 20.
    ''' </summary>
    Public Declare Function PKAPISHA1HashbySoft Lib "LTPKAPI.DLL" (ByRef pidDevice As System.Guid, ByVal readPwd As Integer, ByRef PlainText As Byte, _
                                                                             ByVal ulLength As Integer, ByRef pucKey As Byte, ByVal ulKeyLength As Integer, ByRef pudDigest As Byte) As Short

    ' SKAPIInitialize:初期化:shortを返す
    ' SKAPIClose　　　：クローズ:voidを返す
    ' SKAPIGetUserData：ユーザデータを取得. shortを返す。
    ' SKAPISetUserData: ユーザデータを設定. shortを返す。
    ' SKAPIInitEncryptKey:暗号化初期化。shortを返す。
    ' SKAPIEncrypt:暗号化.shortを返す。
    ' SKAPIDecrypt:復号化.shortを返す。

End Module
