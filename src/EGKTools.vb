' Turns a CT_data response that holds a gzip-compressed XML file into fields on a Card. Fill
' checks the status word in the last two bytes and has getXMLDocument drop leading and trailing
' bytes and decompress the rest into an XmlDocument. It then chooses which fields to fill by the
' name of the root element, reading them with getElement and converting dates with getEGKDate. Two
' root names are recognised, one for personal data and one for insurance data; any other root
' leaves the card unchanged.
Imports ICSharpCode.SharpZipLib.GZip

Imports System.Xml
Class EGKTools

    Public Shared Sub Fill(ByVal karte As Card, ByVal data As Byte())
        Dim sw As Integer = -1
        ' The response needs at least two bytes. Any status other than 0x9000 throws with the
        ' decimal value, e.g. 0x6A 0x82 gives 106*256+130 = 27266.
        sw = data(data.Length - 2) * 256 + data(data.Length - 1)
        If sw = &H9000 Then
            Dim file As XmlDocument = getXMLDocument(data)
            ' Element names carry the root's prefix, so comparisons and lookups add the prefix and
            ' a colon when one exists; an empty prefix adds nothing.
            Dim prefix As String = file.SelectSingleNode("/*").Prefix
            If prefix > "" Then prefix = prefix & ":"

            ' Matches the root name case-insensitively, including its prefix, e.g.
            ' p:UC_PersoenlicheVersichertendatenXML.
            Select Case file.DocumentElement.Name.ToLower
                Case (prefix & "uc_persoenlicheversichertendatenxml").ToLower
                    ' An exception while filling personal fields is shown in a message box and not
                    ' rethrown, so fields set before it keep their values.
                    Try
                        karte.Vorname = getElement(file, "Vorname")
                        karte.Namenszusatz = getElement(file, "Namenszusatz")
                        karte.Nachname = getElement(file, "Nachname")
                        karte.Geschlecht = getElement(file, "Geschlecht")
                        karte.Titel = getElement(file, "Titel")
                        karte.GebDatum = getEGKDate(getElement(file, "Geburtsdatum"))
                        karte.Strasse = getElement(file, "Strasse") & " " & getElement(file, "Hausnummer")
                        karte.PLZ = getElement(file, "Postleitzahl")
                        karte.Ort = getElement(file, "Ort")
                        karte.Land = getElement(file, "Wohnsitzlaendercode")
                        karte.KartenTyp = Card.CardType.EGK
                        karte.VersNummer = getElement(file, "Versicherten_ID")

                        ' The raw Geschlecht value stays unless it is 1, 2, M or W, which are
                        ' mapped to the German words.
                        If getElement(file, "Geschlecht") = "2" Then
                            karte.Geschlecht = "weiblich"
                        End If
                        If getElement(file, "Geschlecht") = "1" Then
                            karte.Geschlecht = "männlich"
                        End If
                        If getElement(file, "Geschlecht") = "W" Then
                            karte.Geschlecht = "weiblich"
                        End If
                        If getElement(file, "Geschlecht") = "M" Then
                            karte.Geschlecht = "männlich"
                        End If
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                Case (prefix & "uc_allgemeineversicherungsdatenxml").ToLower
                    ' getEGKDate turns a missing or malformed Beginn or Ende into an empty string.
                    karte.Versicherungsbeginn = getEGKDate(getElement(file, "Beginn"))
                    karte.Versicherungsende = getEGKDate(getElement(file, "Ende"))
                    karte.Kasse = getElement(file, "Name")
                    karte.IK = getElement(file, "Kostentraegerkennung")
                    karte.Status = ""
                    karte.StatusErgaenzung = ""
                    ' Takes the month and year from a dd.mm.yyyy string, so dd.mm.yyyy yields
                    ' mm/yyyy.
                    If IsDate(karte.Versicherungsende) Then
                        karte.Gueltigkeit = karte.Versicherungsende.Substring(3, 2) & "/" & karte.Versicherungsende.Substring(6, 4)
                    Else
                        karte.Gueltigkeit = ""
                    End If
                    karte.KartenTyp = Card.CardType.EGK
            End Select
        Else
            Throw New Exception("Fehler beim Einlesen der Kartendaten: " & sw.ToString)
        End If
    End Sub

    Private Shared Function getXMLDocument(ByVal data As Byte()) As XmlDocument
        Dim sb As System.Text.StringBuilder
        Dim doc As XmlDocument
        Dim ms As New System.IO.MemoryStream()

        'Eigentliche Daten kopieren
        For i As Integer = 2 To (data.Length - 5) Step 1
            ms.WriteByte(data(i))
        Next

        'GZIP zum Lesen vorbereiten
        ms.Position = 0
        Dim gzipis As New GZipInputStream(ms)
        sb = New System.Text.StringBuilder()

        'kompletten Stream durchgehen und zu String zusammenfügen

        ' Each decompressed byte becomes one character, up to the end of the stream.
        Dim zeichen As Integer = gzipis.ReadByte()
        While zeichen >= 0
            sb.Append(Chr(zeichen))
            zeichen = gzipis.ReadByte()
        End While
        gzipis.Close()

        doc = New XmlDocument
        ' With no resolver, loading fetches no external resources that the XML refers to.
        doc.XmlResolver = Nothing
        doc.LoadXml(sb.ToString)

        Return doc
    End Function

    Private Shared Function getElement(ByVal doc As XmlDocument, ByVal key As String) As String
        Dim nodes As XmlNodeList

        Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
        nsmgr.AddNamespace(doc.DocumentElement.Prefix, doc.DocumentElement.NamespaceURI)
        Dim prefix As String = doc.SelectSingleNode("/*").Prefix
        If prefix > "" Then prefix = prefix & ":"
        ' GetElementsByTagName matches the qualified name anywhere in the tree. Only the first
        ' match counts, and a missing element gives an empty string.
        nodes = doc.GetElementsByTagName(prefix & key)
        If nodes.Count = 0 Then
            Return String.Empty
        Else
            Return nodes(0).InnerText
        End If
    End Function
    ''' <summary>
    ''' Rearranges an 8-character yyyymmdd value into dd.mm.yyyy. The result is returned only when
    ''' IsDate accepts it; otherwise the method returns an empty string.
    ''' </summary>
    Private Shared Function getEGKDate(ByVal datum As String) As String
        Dim strdatum As String = Nothing
        If Len(datum) = 8 Then
            strdatum = Mid(datum, 7, 2) & "." & Mid(datum, 5, 2) & "." & Mid(datum, 1, 4)
        End If
        If IsDate(strdatum) Then
            Return strdatum
        Else
            Return String.Empty
        End If
    End Function
End Class
