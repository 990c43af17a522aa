''' <summary>
''' Talks to a card terminal through CT_init, CT_data and CT_close, declared directly against
''' CT8751.dll, and takes its commands from the same CommandCollection as CardTerminal. InitReader
''' and CloseReader record failures in the Fehler field as INIT_ERROR or CLOSE_ERROR; InitReader
''' then throws, while CloseReader never does. Request makes a single CT_data call into a
''' 1025-element buffer and returns the reported bytes, or an empty array on a nonzero status.
''' WriteIni passes the current Fehler value to an INIDatei opened at the given path.
''' </summary>
Public Class CardTerminal_ct8751

#Region "Dll Importe für CTAPI"
    ''' <summary>
    ''' Codes that InitReader and CloseReader store in Fehler.
    ''' </summary>
    Public Const INIT_ERROR As Integer = 2
    Public Const RESET_ERROR As Integer = 13
    Public Const CLOSE_ERROR As Integer = 14
    Private Declare Function CT_init Lib "CT8751.dll" (ByVal ctn As Int32, ByVal port As Int32) As Byte
    ''' <summary>
    ''' cmd and resp are declared ByRef Byte, so passing cmd(0) and tmp(0) gives the DLL the address
    ''' of each array's first element. lenr goes in as the buffer limit and comes back as the
    ''' response length.
    ''' </summary>
    Private Declare Function CT_data Lib "CT8751.dll" (ByVal ctn As Int32, ByRef dad As Int32, _
                                                       ByRef sad As Int32, ByVal lenc As Int32, _
                                                       ByRef cmd As Byte, ByRef lenr As Int32, _
                                                       ByRef resp As Byte) As Byte
    Private Declare Function CT_close Lib "CT8751.dll" (ByVal ctn As Int32) As Byte
#End Region

    Private _Fehler As Int32 = 0
    ''' <summary>
    ''' Exposes the Int32 error code as Object; a value assigned here is converted to Int32 on
    ''' assignment.
    ''' </summary>
    Public Property Fehler() As Object
        Get
            Return _Fehler
        End Get
        Set(ByVal Value As Object)
            _Fehler = Value
        End Set
    End Property

    Private _ctn As Integer = 0
    Private _port As Integer = 0
    Private _Modus As CardTerminal.enMode = CardTerminal.enMode.Stationaer

    Public Property Modus() As CardTerminal.enMode
        Get
            Return Me._Modus
        End Get
        Set(ByVal Value As CardTerminal.enMode)
            Me._Modus = Value
        End Set
    End Property
    Public Property Port() As Integer
        Get
            Return _port
        End Get
        Set(ByVal Value As Integer)
            Me._port = Value
        End Set
    End Property

    Public Property Ctn() As Integer
        Get
            Return Me._ctn
        End Get
        Set(ByVal Value As Integer)
            Me._ctn = Value
        End Set
    End Property

    Public Sub WriteIni(ByVal pfad As String)
        Dim Ini As New INIDatei
        Ini.Pfad = pfad
        Ini.WertSchreiben("Versichertenkarte", CStr(Me.Fehler), Me.Fehler.ToString())
    End Sub

    ''' <summary>
    ''' Fehler is set before each throw, so a caller that catches the exception can still read the
    ''' cause. Any nonzero CT_init status counts as a failure.
    ''' </summary>
    Public Sub InitReader()
        If Me.Port = 0 Then
            Me._Fehler = INIT_ERROR
            Throw New Exception("Es ist ein Fehler beim Initialisieren des Kartenlesers aufgetreten: Kein " & _
                                "Port angegeben.")
        Else
            If CT_init(Me._ctn, Me.Port) <> 0 Then
                Me._Fehler = INIT_ERROR
                Throw New Exception("Es ist ein Fehler beim Initialisieren des Kartenlesers aufgetreten.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' A nonzero status or any exception from the call sets Fehler to CLOSE_ERROR. This includes a
    ''' failure to load CT8751.dll.
    ''' </summary>
    Public Sub CloseReader()
        Try
            If CT_close(Me._ctn) <> 0 Then Me._Fehler = CLOSE_ERROR
        Catch ex As Exception
            Me._Fehler = CLOSE_ERROR
        End Try
    End Sub
    Public Function Request(ByVal cmd As CommandCollection.CommandListEnumeration) As Byte()
        Return Me.Request(CommandCollection.Command(cmd), CommandCollection.DefaultTarget(cmd))
    End Function

    Public Function Request(ByVal cmd As Byte(), ByVal dest As CommandCollection.CommandDestination) As Byte()
        Dim ret As Integer
        ' New Byte(1024) holds 1025 elements, while lenr offers the DLL only 1024 of them.
        Dim tmp As Byte() = New Byte(1024) {}
        Dim i As Integer
        Dim lenr As Integer = 1024
        Dim Antwort As Byte()
        For i = 0 To 1024
            tmp(i) = 0
        Next i

        ret = CT_data(_ctn, dest, 2, cmd.Length, cmd(0), lenr, tmp(0))
        If ret <> 0 Then
            tmp = New Byte() {}
        Else
            ' Copies only the first lenr bytes; for example, lenr 12 returns tmp(0) through
            ' tmp(11).
            ReDim Antwort(lenr - 1)
            For i = 0 To (lenr - 1)
                Antwort(i) = tmp(i)
            Next i
            tmp = Antwort
        End If

        Return tmp

    End Function
End Class
