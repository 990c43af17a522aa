''' <summary>
''' Holds the fixed byte sequences for the terminal and card commands. It maps each
''' CommandListEnumeration value to its bytes and to the destination it is sent to. The
''' Request(CommandListEnumeration) overloads of CardTerminal and CardTerminal_ct8751 call Command
''' and DefaultTarget together. Both lookups throw for any value outside their listed cases.
''' </summary>
Public Class CommandCollection
    ''' <summary>
    ''' These arrays are shared and handed out by reference. CardTerminal.Request sets bytes 2 and 3
    ''' in a copy, so every use of a command sends the bytes given here.
    ''' </summary>
    Private Shared cmdReset As Byte() = New Byte() {&H20, 17, 0, 0, 0}
    Private Shared cmdInsert As Byte() = New Byte() {&H20, 18, 1, 0, 1, 1}
    Private Shared cmdRemove As Byte() = New Byte() {&H20, 21, 1, 0, 1, 1}
    Private Shared cmdSelectKVK As Byte() = New Byte() {&H0, &HA4, 4, 0, 6, &HD2, &H76, 0, 0, 1, 1}
    Private Shared cmdSelectEGK As Byte() = New Byte() {&H0, &HA4, 4, 12, 6, &HD2, &H76, 0, 0, 1, 2}
    Private Shared cmdReadKVK As Byte() = New Byte() {0, &HB0, 0, 0, 0}
    Private Shared cmdReadEGK1 As Byte() = New Byte() {0, &HB0, &H81, 0, 0, 0, 0}
    Private Shared cmdReadEGK2 As Byte() = New Byte() {0, &HB0, &H82, 0, 0, 0, 0}
    Private Shared cmdRemoveData As Byte() = New Byte() {&H0, &HE, &H0, &H0}

    ''' <summary>
    ''' Friend, so only code in the same assembly can create an instance; every member used here is
    ''' Shared.
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Each value has a case in both Command and DefaultTarget. A new value needs both cases, or
    ''' the lookups throw.
    ''' </summary>
    Public Enum CommandListEnumeration
        ResetCT
        InsertCard
        RemoveCard
        SelectKVK
        SelectEGK
        ReadKVK
        ReadEGK1
        ReadEGK2
        RemoveData
    End Enum

    ''' <summary>
    ''' Passed as the dad argument of CT_data. From declaration order, ICC is 0 and CT is 1.
    ''' </summary>
    Public Enum CommandDestination
        ICC
        CT
    End Enum

    ''' <summary>
    ''' Returns the shared array itself. CardTerminal_ct8751.Request passes it straight to the DLL.
    ''' </summary>
    Public Shared ReadOnly Property Command(ByVal cmd As CommandListEnumeration) As Byte()
        Get
            ' The case order differs from the enumeration order; only the value decides the match.
            Select Case cmd
                Case CommandListEnumeration.InsertCard
                    Return cmdInsert
                Case CommandListEnumeration.ReadEGK1
                    Return cmdReadEGK1
                Case CommandListEnumeration.ReadEGK2
                    Return cmdReadEGK2
                Case CommandListEnumeration.ReadKVK
                    Return cmdReadKVK
                Case CommandListEnumeration.RemoveCard
                    Return cmdRemove
                Case CommandListEnumeration.ResetCT
                    Return cmdReset
                Case CommandListEnumeration.SelectEGK
                    Return cmdSelectEGK
                Case CommandListEnumeration.SelectKVK
                    Return cmdSelectKVK
                Case CommandListEnumeration.RemoveData
                    Return cmdRemoveData
                Case Else
                    Throw New Exception("Nicht implementiert: DefaultTarget." & cmd.ToString)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' ResetCT, InsertCard and RemoveCard go to the terminal (CT); every other listed command goes
    ''' to the card (ICC).
    ''' </summary>
    Public Shared ReadOnly Property DefaultTarget(ByVal cmd As CommandListEnumeration) As CommandDestination
        Get
            Select Case cmd
                Case CommandListEnumeration.InsertCard
                    Return CommandDestination.CT
                Case CommandListEnumeration.ReadEGK1
                    Return CommandDestination.ICC
                Case CommandListEnumeration.ReadEGK2
                    Return CommandDestination.ICC
                Case CommandListEnumeration.ReadKVK
                    Return CommandDestination.ICC
                Case CommandListEnumeration.RemoveCard
                    Return CommandDestination.CT
                Case CommandListEnumeration.ResetCT
                    Return CommandDestination.CT
                Case CommandListEnumeration.SelectEGK
                    Return CommandDestination.ICC
                Case CommandListEnumeration.SelectKVK
                    Return CommandDestination.ICC
                Case CommandListEnumeration.RemoveData
                    Return CommandDestination.ICC
                Case Else
                    Throw New Exception("Nicht implementiert: DefaultTarget." & cmd.ToString)
            End Select
        End Get
    End Property

End Class
