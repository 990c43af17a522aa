' Drives a card terminal through a DLL that is loaded at run time and exports CT_init, CT_data and
' CT_close. The constructor loads the library from the given path and stores its module handle.
' Each private CT_ wrapper looks up its export by name through that handle, wraps the pointer in a
' matching delegate and calls it with DynamicInvoke. InitReader, CloseReader and Request all use
' the instance's Ctn, and InitReader also uses Port, so Port must be set before InitReader.
' Request sends a command, sends it again with an updated length while the reply ends in 0x61
' 0x00, and returns all response bytes joined together.
Imports System.Runtime.InteropServices
Partial Public Class CardTerminal
    ''' <summary>
    ''' Handle returned by LoadLibrary in the constructor; every wrapper resolves its export through
    ''' it, so the library must have loaded before any reader call.
    ''' </summary>
    Private ModuleHandle As Integer

    Private Declare Auto Function LoadLibrary Lib "kernel32" Alias "LoadLibrary" (ByVal LibFilePath As String) As Int32
    Private Declare Function GetProcAddress Lib "kernel32" Alias "GetProcAddress" (ByVal ModuleHandle As Integer, ByVal ProcName As String) As IntPtr
    Private Declare Function FreeLibrary Lib "kernel32" Alias "FreeLibrary" (ByVal ModuleHandle As Integer) As Integer
    Private Declare Sub copymemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal hpvDest As Integer, ByVal hpvSource As Integer, ByVal cbCopy As Integer)

    ''' <summary>
    ''' Signatures used by GetDelegateForFunctionPointer. In Data, cmd and resp are raw pointers, so
    ''' CT_data passes pinned buffer addresses, while dad, sad and lenr go by reference.
    ''' </summary>
    Private Delegate Function Init(ByVal ctn As Integer, ByVal port As Integer) As Byte
    Private Delegate Function Data(ByVal ctn As Integer, ByRef dad As Integer, ByRef sad As Integer, ByVal lenc As Integer, ByVal cmd As IntPtr, ByRef lenr As Integer, ByVal resp As IntPtr) As Byte
    Private Delegate Function Close(ByVal ctn As Integer) As Byte

    ''' <summary>
    ''' Resolves the export on every call and returns its status byte; the Object that DynamicInvoke
    ''' returns is converted to Byte on return.
    ''' </summary>
    Private Function CT_init(ByVal ctn As Integer, ByVal port As Integer) As Byte
        Dim proc As IntPtr
        Dim ret As Object
        proc = GetProcAddress(ModuleHandle, "CT_init")
        ret = Marshal.GetDelegateForFunctionPointer(proc, GetType(Init)).DynamicInvoke(New Object() {ctn, port})
        Return ret
    End Function
    Private Function CT_close(ByVal ctn As Integer) As Byte
        Dim proc As IntPtr
        Dim ret As Object
        proc = GetProcAddress(ModuleHandle, "CT_close")
        ret = Marshal.GetDelegateForFunctionPointer(proc, GetType(Close)).DynamicInvoke(New Object() {ctn})
        Return ret
    End Function
    ''' <summary>
    ''' The caller sizes resp and sets lenr to how many bytes resp may take. On return, lenr holds
    ''' the count the DLL reported.
    ''' </summary>
    Private Function CT_data(ByVal ctn As Integer, ByRef dad As Integer, ByRef sad As Integer, ByVal lenc As Integer, ByRef cmd As Byte(), ByRef lenr As Integer, ByRef resp As Byte()) As Byte
        Dim proc As IntPtr
        Dim ret As Object
        Dim params As Object()
        proc = GetProcAddress(ModuleHandle, "CT_data")
        ' cmd and resp stay pinned until the DLL has returned.
        Dim pinCmd As GCHandle = GCHandle.Alloc(cmd, GCHandleType.Pinned), pinResp As GCHandle = GCHandle.Alloc(resp, GCHandleType.Pinned)
        ' Order follows the Data delegate. DynamicInvoke writes by-reference results back into
        ' this array, not into the locals, so lenr is read from index 5 afterwards.
        params = New Object() {ctn, dad, sad, lenc, pinCmd.AddrOfPinnedObject, lenr, pinResp.AddrOfPinnedObject}
        ret = Marshal.GetDelegateForFunctionPointer(proc, GetType(Data)).DynamicInvoke(params)
        pinCmd.Free()
        pinResp.Free()

        lenr = CInt(params(5))

        Return CByte(ret)
    End Function
    Function VarPtr(ByVal e As Object) As IntPtr
        Dim GC As GCHandle = GCHandle.Alloc(e, GCHandleType.Pinned)
        Dim GCH As IntPtr = GC.AddrOfPinnedObject
        GC.Free()
        Return GCH
    End Function
    Enum enMode
        Mobil = 0
        Stationaer = 1
    End Enum

    Private _Modus As enMode = enMode.Stationaer
    Private _ctn As Integer = 0
    Private _port As Integer = 0

    Public Sub New(ByVal fileName As String)
        ModuleHandle = LoadLibrary(fileName)
    End Sub

    ''' <summary>
    ''' Throws before calling the DLL when Port is 0; otherwise returns the CT_init status, which
    ''' Request likewise treats as success only when it is 0.
    ''' </summary>
    Public Function InitReader() As Integer
        If Me.Port = 0 Then Throw New Exception("Es ist ein Fehler beim Initialisieren des Kartenlesers aufgetreten: Kein Port angegeben.")

        Return Me.CT_init(Me._ctn, Me.Port)
    End Function

    Public Function CloseReader() As Integer
        Dim ret As Integer
        ret = CT_close(Me._ctn)
        Return ret
    End Function

    Public Property Modus() As enMode
        Get
            Return Me._Modus
        End Get
        Set(ByVal Value As enMode)
            Me._Modus = Value
        End Set
    End Property

    Public Function Request(ByVal cmd As CommandCollection.CommandListEnumeration) As Byte()
        Return Me.Request(CommandCollection.Command(cmd), CommandCollection.DefaultTarget(cmd))
    End Function

    ''' <summary>
    ''' Sends cmd to dest with source address 2. Each pass uses a fresh 2049-element buffer with a
    ''' limit of 2048 bytes. The loop repeats only while the collected data ends in exactly 0x61
    ''' 0x00.
    ''' </summary>
    Public Function Request(ByVal cmd As Byte(), ByVal dest As CommandCollection.CommandDestination) As Byte()
        Dim data As Byte(), tmp As Byte(), res As Integer
        Dim lenr As Integer = 2048
        Dim sw As Integer = 0

        DoEvents()
        ' The offset goes into a copy, so the caller's array, for Request(CommandListEnumeration)
        ' the shared CommandCollection array, keeps its bytes.
        cmd = cmd.Clone()
        Do
            DoEvents()
            tmp = New Byte(2048) {}
            lenr = 2048
            ' On repeat passes, bytes 2 and 3 of the command carry the total length collected so
            ' far, high byte first.
            If Not data Is Nothing Then
                ' Example: 300 bytes collected gives 1 and 44.
                cmd(2) = CByte(data.Length \ 256)
                cmd(3) = CByte(data.Length Mod 256)
            End If

            res = Me.CT_data(_ctn, dest, 2, cmd.Length, cmd, lenr, tmp)
            DoEvents()
            ' A nonzero status adds no bytes. On the first pass this gives an empty array and sw
            ' 0, so the method returns no bytes.
            If res <> 0 Then
                tmp = New Byte() {}
            Else
                ' Trims the buffer to the count the DLL reported in lenr.
                Array.Resize(tmp, lenr)
            End If
            data = Me.MergeData(data, tmp)
            DoEvents()
            ' The status word is read from the last two bytes of everything collected; status
            ' bytes from earlier passes stay inside data.
            If data.Length > 0 Then sw = data(data.Length - 2) * 256 + data(data.Length - 1) Else sw = 0
        Loop While sw = &H6100    ' 0x61..
        Return data
    End Function

    ''' <summary>
    ''' Appends array2 to array1. When array1 is Nothing, a new array of array2's length is made, so
    ''' the first pass needs no special case. Example: 3 bytes then 2 bytes give 5 bytes, with the
    ''' second block at offset 3.
    ''' </summary>
    Private Function MergeData(ByVal array1 As Byte(), ByVal array2 As Byte()) As Byte()
        Dim offset As Integer
        If array1 Is Nothing Then
            array1 = New Byte(array2.Length - 1) {}
            offset = 0
        Else
            offset = array1.Length
            Array.Resize(array1, array1.Length + array2.Length)
        End If
        For i As Integer = 0 To array2.Length - 1
            array1(i + offset) = array2(i)
        Next
        Return array1
    End Function
    ''' <summary>
    ''' Value passed to CT_init; 0 means none is set and makes InitReader throw.
    ''' </summary>
    Public Property Port() As Integer
        Get
            Return _port
        End Get
        Set(ByVal Value As Integer)
            Me._port = Value
        End Set
    End Property

    ''' <summary>
    ''' Terminal number passed to every CT_ call, so init, data and close address the same terminal.
    ''' </summary>
    Public Property Ctn() As Integer
        Get
            Return Me._ctn
        End Get
        Set(ByVal Value As Integer)
            Me._ctn = Value
        End Set
    End Property
End Class
