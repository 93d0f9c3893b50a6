' Declares the native entry points of LTPKAPI.DLL, the callback type used for device enumeration,
' and a result enum whose members take the implicit values 0 to 3. Every entry point except
' SKAPIClose returns a Short status.
Imports System.Runtime.InteropServices

''' <summary>
''' LockStarApi戻り値
''' </summary>
Public Enum LockStarPkIfResult
    ''' <summary>
    ''' 成功
    ''' </summary>
    Success
    ''' <summary>
    ''' DLL 化前の初期化失敗
    ''' </summary>
    InitializeFailed
    ''' <summary>
    ''' 失敗
    ''' </summary>
    Failed
    ''' <summary>
    ''' 不正な引数
    ''' </summary>
    InvalidArgument

End Enum

Partial Module LockStarApi

#Region "API"

    Public Declare Function SKAPIInitialize Lib "LTPKAPI.DLL" () As Short
    Public Declare Sub SKAPIClose Lib "LTPKAPI.DLL" ()
    ''' <summary>
    ''' buffer is a single Byte passed by reference, so the native side receives its address; the
    ''' caller must pass the first element of an array large enough for the data.
    ''' </summary>
    Public Declare Function SKAPIGetUserData Lib "LTPKAPI.DLL" (ByRef DevelopID As Guid, ByVal readPwd As Int32, ByRef buffer As Byte) As Short
    Public Declare Function SKAPISetUserData Lib "LTPKAPI.DLL" (ByRef DevelopID As Guid, ByVal writePwd As Int32, ByRef buffer As Byte) As Short
    Public Declare Function SKAPIInitEncryptKey Lib "LTPKAPI.DLL" (ByVal nAlgorithm As Int32, ByRef DevelopID As Guid, ByVal key As String) As Short
    Public Declare Function SKAPIEncrypt Lib "LTPKAPI.DLL" (ByRef buffer As Byte) As Short
    Public Declare Function SKAPIDecrypt Lib "LTPKAPI.DLL" (ByRef buffer As Byte) As Short
    ''' <summary>
    ''' The delegate is marshaled to a native function pointer, so the caller must keep it
    ''' referenced until enumeration returns, or it may be collected.
    ''' </summary>
    Public Declare Function SKAPIEnumDevices Lib "LTPKAPI.DLL" (ByVal lpEnumDeviceProc As EnumDeviceProc, ByVal lParam As Int32) As Short
    Public Declare Function SKAPIChangeAdminPassword Lib "LTPKAPI.DLL" (ByRef pidDevice As Guid, ByVal pbyOld As String, ByVal pbyNew As String) As Short
    Public Declare Function SKAPIGetControlData Lib "LTPKAPI.DLL" (ByRef pidDevice As Guid, ByVal pbyPasswd As String, ByRef pcd As SKCONTROLDATA) As Short
    Public Declare Function SKAPISetControlData Lib "LTPKAPI.DLL" (ByRef pidDevice As Guid, ByVal pbyPasswd As String, ByRef pcd As SKCONTROLDATA) As Short


#End Region

#Region "定義"
    Public Delegate Function EnumDeviceProc(ByRef DevelopID As Guid, ByVal lParam As Int32) As Short
#End Region

End Module
