''' <summary>
''' Writes values into an INI file as Windows' WritePrivateProfileString does: the file and the
''' section are created when missing, a key that its section already has gets the new value, and
''' the rest of the file is kept.
''' </summary>
Public Class INIDatei
    Private _Pfad As String = ""
    ' Windows' profile functions read and write the ANSI code page.
    Private Shared ReadOnly ansi As Text.Encoding = Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage)

    Public Property Pfad() As String
        Get
            Return _Pfad
        End Get
        Set(ByVal Value As String)
            _Pfad = Value
        End Set
    End Property

    Public Sub WertSchreiben(ByVal sektion As String, ByVal schluessel As String, ByVal wert As String)
        Dim zeilen As New List(Of String)
        If IO.File.Exists(Pfad) Then zeilen.AddRange(IO.File.ReadAllLines(Pfad, ansi))

        ' einfuegen is the line after the last entry of the section, -1 while it is not found.
        Dim einfuegen As Integer = -1
        For i As Integer = 0 To zeilen.Count - 1
            Dim zeile As String = zeilen(i).Trim()
            If zeile.StartsWith("[") AndAlso zeile.Contains("]") Then
                If einfuegen >= 0 Then Exit For
                If String.Compare(zeile.Substring(1, zeile.IndexOf("]") - 1).Trim(), sektion, True) = 0 Then einfuegen = i + 1
            ElseIf einfuegen >= 0 AndAlso zeile > "" Then
                If zeile.Contains("=") AndAlso String.Compare(zeile.Substring(0, zeile.IndexOf("=")).Trim(), schluessel, True) = 0 Then
                    zeilen(i) = schluessel & "=" & wert
                    IO.File.WriteAllLines(Pfad, zeilen, ansi)
                    Return
                End If
                einfuegen = i + 1
            End If
        Next

        If einfuegen < 0 Then
            zeilen.Add("[" & sektion & "]")
            einfuegen = zeilen.Count
        End If
        zeilen.Insert(einfuegen, schluessel & "=" & wert)
        IO.File.WriteAllLines(Pfad, zeilen, ansi)
    End Sub
End Class
