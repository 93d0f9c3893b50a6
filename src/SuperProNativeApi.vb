' Declares managed entry points into a native library so Visual Basic code can call it directly.
' The class holds no state and adds no logic; each member is a signature that the runtime binds
' when it is first called. Almost every function takes the same caller-owned packet byte array as
' its first argument, so that buffer carries state from one call to the next. A byte array is
' pinned and passed as a pointer to its first element, so the native side reads and writes it in
' place. Each call returns an Int16 status, and any extra results come back through ByRef
' parameters, which become pointers to the caller's variables.
Imports System
Imports System.Runtime.InteropServices

''' <summary>
''' All members are Shared, so callers use them through the class name and no instance is ever
''' needed.
''' </summary>
Public Class SuperProNativeApi

    'Old API
    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproFormatPacket(ByVal packet As Byte(), ByRef apiPacketSize As Int32) As Int16
    End Function

    ''' <summary>
    ''' SetLastError lets callers read the native error with Marshal.GetLastWin32Error right after a
    ''' call. ExactSpelling makes the runtime look up only this exact entry name, with no A or W
    ''' suffix added. Every DllImport below repeats both settings.
    ''' </summary>
    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproInitialize(ByVal packet As Byte()) As Int16
    End Function

    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproGetFullStatus(ByVal packet As Byte()) As Int16
    End Function

    ''' <summary>
    ''' The four ByRef Byte parameters are one-byte out slots. The native code fills them, and the
    ''' caller reads them only after the call returns.
    ''' </summary>
    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproGetVersion(ByVal packet As Byte(), ByRef majVersion As Byte, ByRef minVersion As Byte, ByRef revision As Byte, ByRef osDrvrType As Byte) As Int16
    End Function

    ''' <summary>
    ''' The three ByRef Int32 outputs each receive a 32-bit value written by the native side. The
    ''' packet stays the only input.
    ''' </summary>
    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproGetKeyType(ByVal packet As Byte(), ByRef keyFamily As Int32, ByRef keyFormFactor As Int32, ByRef memorySize As Int32) As Int16
    End Function

    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproFindFirstUnit(ByVal packet As Byte(), ByVal developerID As Int32) As Int16
    End Function

    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproFindNextUnit(ByVal packet As Byte()) As Int16
    End Function

    ''' <summary>
    ''' Here the address is Int32, while Write, Overwrite and Activate take an Int16 address.
    ''' Callers must narrow the value themselves when they pass the same cell to those calls.
    ''' </summary>
    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproRead(ByVal packet As Byte(), ByVal address As Int32, ByRef data As Int32) As Int16
    End Function

    ''' <summary>
    ''' This is the same shape as Read, plus a ByRef accessCode byte returned alongside the data.
    ''' </summary>
    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproExtendedRead(ByVal packet As Byte(), ByVal address As Int32, ByRef data As Int32, ByRef accessCode As Byte) As Int16
    End Function

    ''' <summary>
    ''' Every argument after the packet is passed by value, so nothing but the packet and the status
    ''' comes back. The Int16 address limits the cell to the range -32768 to 32767.
    ''' </summary>
    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproWrite(ByVal packet As Byte(), ByVal writePassword As Int32, ByVal address As Int16, ByVal data As Int32, ByVal accessCode As Byte) As Int16
    End Function

    ''' <summary>
    ''' This takes two more Int32 passwords than Write, passed in the order shown. The trailing
    ''' datum and access code match Write's last two parameters.
    ''' </summary>
    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproOverwrite(ByVal packet As Byte(), ByVal writePassword As Int32, ByVal OverwritePassword1 As Int32, ByVal OverwritePassword2 As Int32, ByVal address As Int16, ByVal datum As Int32, ByVal accessCode As Byte) As Int16
    End Function

    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproDecrement(ByVal packet As Byte(), ByVal writePassword As Int32, ByVal address As Int32) As Int16
    End Function

    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproActivate(ByVal packet As Byte(), ByVal writePassword As Int32, ByVal applicationPassword1 As Int32, ByVal applicationPassword2 As Int32, ByVal address As Int16) As Int16
    End Function

    ''' <summary>
    ''' A Declare with no Ansi, Unicode or Auto modifier defaults to ANSI marshaling. The byte
    ''' arrays are passed as pointers. The length is handed over unchecked against either array's
    ''' size, and as an Int16 it cannot exceed 32767.
    ''' </summary>
    Public Declare Function RNBOsproQuery Lib "sx32w.dll" (ByVal packet As Byte(), ByVal address As Int16, ByVal queryString As Byte(), ByVal response As Byte(), ByRef response32 As Int32, ByVal length As Int16) As Int16

    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproGetHardLimit(ByVal packet As Byte(), ByRef hardlimit As Int32) As Int16
    End Function

    ''' <summary>
    ''' bufferSize travels separately from the serverName array, so the caller must keep the two
    ''' consistent. The name is written into the array as bytes, not as a String.
    ''' </summary>
    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproGetContactServer(ByVal packet As Byte(), ByVal serverName As Byte(), ByVal bufferSize As Int32) As Int16
    End Function

    ''' <summary>
    ''' The String is copied to a null-terminated ANSI buffer for the call, so the native side
    ''' cannot change the caller's string.
    ''' </summary>
    Public Declare Function RNBOsproSetContactServer Lib "sx32w.dll" (ByVal packet As Byte(), ByVal serverName As String) As Int16

    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproGetSubLicense(ByVal packet As Byte(), ByVal cellAddress As Int16) As Int16
    End Function

    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproSetProtocol(ByVal packet As Byte(), ByVal protocolFlag As Int16) As Int16
    End Function

    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproSetHeartBeat(ByVal packet As Byte(), ByVal heartbeat As Int32) As Int16
    End Function

    ''' <summary>
    ''' numOfLic is an out value written by the native side, returned together with the status.
    ''' </summary>
    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproReleaseLicense(ByVal packet As Byte(), ByVal cellAddress As Int16, ByRef numOfLic As Int32) As Int16
    End Function

    ''' <summary>
    ''' This is one of only two functions with no packet argument. Results land in serverBuffer, and
    ''' the count comes back through numOfServers.
    ''' </summary>
    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproEnumServer(ByVal enumflag As Int32, ByVal developerID As Int32, ByVal serverBuffer As Byte(), ByRef numOfServers As Int16) As Int16
    End Function

    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproSetSharedLicense(ByVal packet As Byte(), ByVal shareMainLic As Int16, ByVal shareSubLic As Int16) As Int16
    End Function

    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproGetKeyInfo(ByVal packet As Byte(), ByVal developerID As Int32, ByVal keyIndex As Int16, ByVal keyBuffer As Byte()) As Int16
    End Function

    ''' <summary>
    ''' With no arguments, this call cannot target any one packet.
    ''' </summary>
    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproCleanup() As Int16
    End Function

    'New API for Terminal Services
    <DllImport("sx32w.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Shared Function RNBOsproCheckTerminalService(ByVal packet As Byte(), ByVal termserv As Int16) As Int16
    End Function


End Class
