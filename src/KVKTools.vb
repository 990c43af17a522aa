''' <summary>
''' Parses the response bytes from a health insurance card into the fields of a Card object. Fill
''' checks the two-byte status word at the end of the data, then scans the bytes before it for known
''' tag bytes. For each tag it finds, it calls getItem to read a length-prefixed value. Date tags
''' are then turned into formatted text through getKVKDate. The card is marked as the KVK type only
''' when the status is accepted; any other status raises an exception that carries the numeric
''' status.
''' </summary>
Friend Class KVKTools
    Public Shared Sub Fill(ByVal card As Card, ByVal data() As Byte)

        Dim iStatus As Integer = -1

        ' The last two bytes form a big-endian status word, so bytes 90 00 give &H9000.
        iStatus = (data(data.Length - 2) * 256) + (data(data.Length - 1))

        If iStatus = &H9000 Or iStatus = &H6282 Then
            Dim iPos As Integer = 0

            ' The scan stops before the two trailing status bytes. getItem advances iPos by
            ' reference, so after a match the loop resumes past the value that was read. The tag
            ' checks after it in the same pass test the new position.
            For iPos = 0 To data.Length - 3
                ' A tag counts only when the byte after it is below &H80, which limits items to
                ' single-byte lengths of 0 to 127.
                If data(iPos) = &H80 And data(iPos + 1) < &H80 Then
                    card.Kasse = getItem(data, iPos)
                End If
                If data(iPos) = &H81 And data(iPos + 1) < &H80 Then
                    card.IK = getItem(data, iPos)
                End If
                If data(iPos) = &H8F And data(iPos + 1) < &H80 Then
                    card.VersKennnummer = getItem(data, iPos)
                End If
                If data(iPos) = &H82 And data(iPos + 1) < &H80 Then
                    card.VersNummer = getItem(data, iPos)
                End If
                If data(iPos) = &H83 And data(iPos + 1) < &H80 Then
                    card.Status = getItem(data, iPos)
                End If
                If data(iPos) = &H90 And data(iPos + 1) < &H80 Then
                    card.StatusErgaenzung = getItem(data, iPos)
                End If
                If data(iPos) = &H84 And data(iPos + 1) < &H80 Then
                    card.Titel = getItem(data, iPos)
                End If
                If data(iPos) = &H85 And data(iPos + 1) < &H80 Then
                    card.Vorname = getItem(data, iPos)
                End If
                If data(iPos) = &H86 And data(iPos + 1) < &H80 Then
                    card.Namenszusatz = getItem(data, iPos)
                End If
                If data(iPos) = &H87 And data(iPos + 1) < &H80 Then
                    card.Nachname = getItem(data, iPos)
                End If
                If data(iPos) = &H88 And data(iPos + 1) < &H80 Then
                    card.GebDatum = Format(getKVKDate(getItem(data, iPos)), "dd.MM.yyyy")
                End If
                If data(iPos) = &H89 And data(iPos + 1) < &H80 Then
                    card.Strasse = getItem(data, iPos)
                End If
                If data(iPos) = &H8A And data(iPos + 1) < &H80 Then
                    card.Land = getItem(data, iPos)
                End If
                If data(iPos) = &H8B And data(iPos + 1) < &H80 Then
                    card.PLZ = getItem(data, iPos)
                End If
                If data(iPos) = &H8C And data(iPos + 1) < &H80 Then
                    card.Ort = getItem(data, iPos)
                End If
                If data(iPos) = &H8D And data(iPos + 1) < &H80 Then
                    Dim dt As Date = getKVKDate(getItem(data, iPos))
                    ' getKVKDate returns Nothing for empty or unparseable input, so the validity
                    ' field is left unchanged in that case.
                    If dt <> Nothing Then
                        card.Gueltigkeit = dt.ToString("MM") & "/" & dt.ToString("yy")
                    End If
                End If

            Next
            card.KartenTyp = Card.CardType.KVK
        Else
            Throw New Exception("Fehler beim Einlesen der Kartendaten: " & iStatus.ToString)
        End If
    End Sub


    ''' <summary>
    ''' Reads a length byte and that many value bytes starting after iPos. On return iPos points one
    ''' past the value. For example, with tag bytes at 10 and length 3, iPos ends at 15.
    ''' </summary>
    Private Shared Function getItem(ByVal data() As Byte, ByRef iPos As Integer) As String
        iPos += 1
        Dim iLen As Integer = CInt(data(iPos))
        iPos += 1

        Dim strResult As String = ""
        For i As Integer = 0 To iLen - 1
            ' Seven bracket and symbol characters are rewritten to other byte values before
            ' conversion. This modifies the caller's array in place.
            If Chr(data(iPos)) = "[" Then data(iPos) = &HC4
            If Chr(data(iPos)) = "\" Then data(iPos) = &HD6
            If Chr(data(iPos)) = "]" Then data(iPos) = &HDC
            If Chr(data(iPos)) = "{" Then data(iPos) = &HE4
            If Chr(data(iPos)) = "|" Then data(iPos) = &HF6
            If Chr(data(iPos)) = "}" Then data(iPos) = &HFC
            If Chr(data(iPos)) = "~" Then data(iPos) = &HDF
            strResult &= Chr(data(iPos))
            iPos += 1
        Next
        getItem = strResult
    End Function
    ''' <summary>
    ''' Accepts an eight-character ddMMyyyy value or a four-character MMyy value. Any other length
    ''' gives Nothing.
    ''' </summary>
    Private Shared Function getKVKDate(ByVal datum As String) As Date
        Dim strDate As String = ""
        Select Case datum
            Case String.Empty
                getKVKDate = Nothing
            Case Else
                If Len(datum) = 8 Then
                    strDate = Mid(datum, 1, 2) & "." & Mid(datum, 3, 2) & "." & Mid(datum, 5, 4)
                ElseIf Len(datum) = 4 Then
                    ' A four-digit value has no day, so parsing starts at day 01 of that month.
                    strDate = "01." & Mid(datum, 1, 2) & "." & Mid(datum, 3, 2)
                    If IsDate(strDate) Then
                        ' Steps forward one day while the next day is still in the same month,
                        ' which ends on the month's last day. Under a day-first culture, 0523
                        ' walks to 31 May.
                        Do While Month(CDate(strDate)) = Month(DateAdd(DateInterval.Day, 1, CDate(strDate)))
                            strDate = DateAdd(DateInterval.Day, 1, CDate(strDate)).ToString
                        Loop
                    End If
                End If
                If IsDate(strDate) Then getKVKDate = CDate(strDate) Else getKVKDate = Nothing
        End Select
    End Function
End Class
