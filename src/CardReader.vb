''' <summary>
''' Card holds the fields read from a chip card plus a result code and message, and can dump every
''' public property through reflection as text, XML or an INI section. CardReader.ReadCard picks a
''' terminal object by the given library name, starts a worker thread and then blocks on a modal
''' status dialog. The worker runs init, reset, card request, file selection, reading, data removal,
''' card removal and a second reset, each step only after the previous one succeeded. The caller and
''' the worker share _card, _terminal and _statusForm; the worker fills _card, reports progress
''' through the dialog and closes the reader on every path. Failures leave KartenTyp at None, and
''' thrown failures also leave a non-zero Code and a Fehler text.
''' </summary>
Public Class Card
    ''' <summary>
    ''' Values stored in Code by CardReader: INIT_ERROR for an unrecognised card or a failed file
    ''' selection, READ_ERROR for failed reads and for any thrown failure that had not set a code of
    ''' its own.
    ''' </summary>
    Public Const INIT_ERROR As Integer = 9
    Public Const READ_ERROR As Integer = 10
    Public Const RESET_ERROR As Integer = 11
    Public Const CLOSE_ERROR As Integer = 12

    ''' <summary>
    ''' Zero means no step has recorded an error; ReadCardAsynch relies on that to decide whether to
    ''' overwrite Code and Fehler with the generic read error.
    ''' </summary>
    Private _Code As Integer = 0
    Private _Fehler As String = ""
    Private _Vorname As String = ""
    Private _Nachname As String = ""
    Private _Namenszusatz As String = ""
    Private _Titel As String = ""
    Private _GebDatum As String = ""
    Private _Geschlecht As String = ""
    Private _Strasse As String = ""
    Private _PLZ As String = ""
    Private _Ort As String = ""
    Private _Land As String = ""
    Private _Status As String = ""
    Private _StatusErgaenzung As String = ""
    Private _VersNummer As String = ""
    Private _Gueltigkeit As String = ""
    Private _VersicherungsBeginn As String = ""
    Private _VersicherungsEnde As String = ""
    Private _VersKennnummer As String = ""
    Private _IK As String = ""
    Private _Kasse As String = ""
    Private _KartenTyp As CardType = CardType.None
    Private _modus As Integer = -1
    Private _Pruefsumme As String = ""

    Enum CardType
        None = 0
        KVK = 1
        EGK = 2
    End Enum
    ''' <summary>
    ''' Friend, so only code in the same assembly creates cards; CardReader starts every read with a
    ''' fresh instance, so no field carries over from an earlier card.
    ''' </summary>
    Friend Sub New()
    End Sub
    Public Property Code() As Integer
        Get
            Return _Code
        End Get
        Set(value As Integer)
            _Code = value
        End Set
    End Property
    Public Property Fehler() As String
        Get
            Return _Fehler
        End Get
        Set(value As String)
            _Fehler = value
        End Set
    End Property
    Public Property Vorname() As String
        Get
            Return _Vorname
        End Get
        Set(ByVal Value As String)
            _Vorname = Value
        End Set
    End Property
    Public Property Nachname() As String
        Get
            Return _Nachname
        End Get
        Set(ByVal Value As String)
            _Nachname = Value
        End Set
    End Property

    ''' <summary>
    ''' Surname first, with a comma and the first name appended only when Vorname is non-empty:
    ''' Nachname "X" with Vorname "Y" gives "X, Y", and with an empty Vorname just "X".
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Dim ret As String = Nachname
            If Vorname > "" Then ret &= ", " & Vorname
            Return ret
        End Get
    End Property
    Public Property Namenszusatz() As String
        Get
            Return _Namenszusatz
        End Get
        Set(ByVal Value As String)
            _Namenszusatz = Value
        End Set
    End Property
    Public Property Titel() As String
        Get
            Return _Titel
        End Get
        Set(ByVal Value As String)
            _Titel = Value
        End Set
    End Property
    Public Property GebDatum() As String
        Get
            Return _GebDatum
        End Get
        Set(ByVal Value As String)
            _GebDatum = Value
        End Set
    End Property
    Public Property Geschlecht() As String
        Get
            Return _Geschlecht
        End Get
        Set(ByVal Value As String)
            _Geschlecht = Value
        End Set
    End Property
    Public Property Strasse() As String
        Get
            Return _Strasse
        End Get
        Set(ByVal Value As String)
            _Strasse = Value
        End Set
    End Property
    Public Property PLZ() As String
        Get
            Return _PLZ
        End Get
        Set(ByVal Value As String)
            _PLZ = Value
        End Set
    End Property
    Public Property Ort() As String
        Get
            Return _Ort
        End Get
        Set(ByVal Value As String)
            _Ort = Value
        End Set
    End Property
    Public Property Land() As String
        Get
            Return _Land
        End Get
        Set(ByVal Value As String)
            _Land = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns _Status with the supplement appended while the setter writes only
    ''' _Status, so after setting Status to "1" with StatusErgaenzung "4" the getter returns "14";
    ''' the dumps below therefore show the combined value under Status and the supplement again
    ''' under StatusErgaenzung.
    ''' </summary>
    Public Property Status() As String
        Get
            Return _Status & _StatusErgaenzung
        End Get
        Set(ByVal Value As String)
            _Status = Value
        End Set
    End Property
    Public Property StatusErgaenzung() As String
        Get
            Return _StatusErgaenzung
        End Get
        Set(ByVal Value As String)
            _StatusErgaenzung = Value
        End Set
    End Property
    Public Property VersNummer() As String
        Get
            Return _VersNummer
        End Get
        Set(ByVal Value As String)
            _VersNummer = Value
        End Set
    End Property
    Public Property Gueltigkeit() As String
        Get
            Return _Gueltigkeit
        End Get
        Set(ByVal Value As String)
            _Gueltigkeit = Value
        End Set
    End Property
    Public Property Versicherungsbeginn() As String
        Get
            Return _VersicherungsBeginn
        End Get
        Set(ByVal Value As String)
            _VersicherungsBeginn = Value
        End Set
    End Property
    Public Property Versicherungsende() As String
        Get
            Return _VersicherungsEnde
        End Get
        Set(ByVal Value As String)
            _VersicherungsEnde = Value
        End Set
    End Property
    Public Property VersKennnummer() As String
        Get
            Return _VersKennnummer
        End Get
        Set(ByVal Value As String)
            _VersKennnummer = Value
        End Set
    End Property
    Public Property IK() As String
        Get
            Return _IK
        End Get
        Set(ByVal Value As String)
            _IK = Value
        End Set
    End Property
    Public Property Kasse() As String
        Get
            Return _Kasse
        End Get
        Set(ByVal Value As String)
            _Kasse = Value
        End Set
    End Property
    Public Property KartenTyp() As CardType
        Get
            Return _KartenTyp
        End Get
        Set(ByVal Value As CardType)
            _KartenTyp = Value
        End Set
    End Property
    Public Property Modus() As Integer
        Get
            Return _modus
        End Get
        Set(ByVal Value As Integer)
            _modus = Value
        End Set
    End Property
    ''' <summary>
    ''' Declared Overloads rather than Overrides, so it runs only when called on a Card-typed
    ''' reference; a call through an Object reference runs Object.ToString. Each public property
    ''' becomes a Name=value line under a [Card] header, including the computed Name and Status, and
    ''' a property holding Nothing makes the ToString call throw.
    ''' </summary>
    Public Overloads Function ToString() As String
        Dim ret As String = "[Card]" & vbCrLf
        Dim p As System.Reflection.PropertyInfo
        For Each p In Me.GetType().GetProperties()
            ' The getter is invoked with no arguments; enum values such as KartenTyp print by
            ' member name, e.g. EGK.
            ret &= p.Name & "=" & p.GetGetMethod().Invoke(Me, System.Reflection.BindingFlags.GetProperty, Nothing, Nothing, Nothing).ToString() & vbCrLf
        Next
        Return ret
    End Function
    ''' <summary>
    ''' Builds a document with an XML declaration followed by one root element holding one child
    ''' element per public property, each containing the same value the ToString dump shows.
    ''' </summary>
    Public Function toXML() As System.Xml.XmlDocument
        Dim xd As New System.Xml.XmlDocument
        xd.AppendChild(xd.CreateXmlDeclaration("1.0", "UTF-8", ""))

        ' Created with an empty namespace URI; "namespace" is added as an ordinary attribute, not
        ' as an xmlns declaration.
        Dim xParent As System.Xml.XmlElement = xd.CreateElement("Gesundheitskarte", "")
        xParent.SetAttribute("namespace", "priderex")
        xParent.SetAttribute("contentId", "0")
        xParent.SetAttribute("referer", "123")
        Dim p As System.Reflection.PropertyInfo
        For Each p In Me.GetType().GetProperties()
            Dim v As String = p.GetGetMethod().Invoke(Me, System.Reflection.BindingFlags.GetProperty, Nothing, Nothing, Nothing).ToString()

            Dim xNode1 As System.Xml.XmlNode = xParent.AppendChild(xd.CreateNode(System.Xml.XmlNodeType.Element, "", p.Name, ""))
            ' The text node is first appended to the root, then AppendChild two lines below moves
            ' it into the property element, because appending a node already in the tree detaches
            ' it from its old parent; re-appending xNode1 likewise only moves it to the end, where
            ' it already is.
            Dim xNode2 As System.Xml.XmlNode = xParent.AppendChild(xd.CreateNode(System.Xml.XmlNodeType.Text, "", "", ""))
            xNode2.Value = v
            xNode1.AppendChild(xNode2)
            xParent.AppendChild(xNode1)
        Next
        ' The root is attached after the declaration, which has to stay the document's first
        ' child.
        xd.AppendChild(xParent)
        Return xd
    End Function

    ''' <summary>
    ''' Writes each public property as a key in the Versichertenkarte section of the INI file at
    ''' pfad, using the same string values as ToString.
    ''' </summary>
    Public Sub WriteIni(ByVal pfad As String)
        Dim ini As New INIDatei
        ini.Pfad = pfad
        Dim p As System.Reflection.PropertyInfo
        For Each p In Me.GetType().GetProperties()
            Dim v As String = p.GetGetMethod().Invoke(Me, System.Reflection.BindingFlags.GetProperty, Nothing, Nothing, Nothing).ToString()
            ini.WertSchreiben("Versichertenkarte", p.Name, v)
        Next
    End Sub
End Class

Public Class CardReader
    ''' <summary>
    ''' These fields are shared between the caller thread and the worker thread started by ReadCard;
    ''' ctapi is kept so ResetReader can test the library name later.
    ''' </summary>
    Private _card As Card = New Card(), _modus As Integer = -1, ctapi As String = ""
    Private _statusForm As frmProcess = New frmProcess()
    ''' <summary>
    ''' Typed Object, so every member call on the terminal is late-bound and works for either
    ''' terminal class as long as it exposes the members used here.
    ''' </summary>
    Private _terminal As Object

    Public Sub New()
    End Sub
    '---------------------------------------------------------------------------
    ' Methode: ReadCard
    ' Beschreibung: Initialisiert und liest den Kartenleser
    ' Gibt das Ergebnis im Card-Objekt zurück.
    '---------------------------------------------------------------------------
    Public Function ReadCard(ByVal ctapi As String, ByVal ctn As Integer, ByVal port As Integer) As Card
        ' An empty library name skips reading entirely and returns a fresh card with KartenTyp
        ' None and Code 0.
        Me.ctapi = ctapi
        _card = New Card()
        If Me.ctapi > "" Then
            ' Kartenleser-Klassen instanzieren
            If ctapi = "ct8751.dll" Then
                _terminal = New CardTerminal_ct8751()
            Else
                _terminal = New CardTerminal(ctapi)
            End If
            ' Terminal initialisieren
            _terminal.Ctn = ctn
            _terminal.Port = port
            ' Nachrichtenformular starten
            Dim t As New System.Threading.Thread(AddressOf Me.ReadCardAsynch)
            t.Start()
            _statusForm = New frmProcess()
            ' ShowDialog blocks this thread until the dialog closes; on success the worker closes
            ' it through CloseForm once every step has run.
            _statusForm.ShowDialog()
        End If

        ' Kartenobjekt zurückgeben
        Return _card
    End Function

    ''' <summary>
    ''' Steps run strictly in order and each runs only while err is still False; most steps throw on
    ''' failure, but RequestCard, RemoveData and RemoveCard can return False, which skips the rest
    ''' without setting Code or Fehler.
    ''' </summary>
    Private Sub ReadCardAsynch()
        Dim err As Boolean = False
        Try
            ' The worker starts before ShowDialog is called, so it waits until the dialog is
            ' assigned, visible and has its window handle before posting status messages to it.
            While _statusForm Is Nothing OrElse Not _statusForm.Visible OrElse Not _statusForm.IsHandleCreated
                System.Threading.Thread.Sleep(100)
            End While
            ' Reader initialisieren
            If Not err Then
                err = Not InitReader()
            End If
            ' Reader zurücksetzen
            If Not err Then
                err = Not ResetReader()
            End If
            ' Karte anfragen
            If Not err Then
                err = Not RequestCard()
            End If
            ' Datei anfordern
            If Not err Then
                err = Not SelectFile()
            End If
            ' Kartendaten lesen
            If Not err Then
                err = Not ReadCard()
            End If
            ' Daten löschen
            If Not err Then
                err = Not RemoveData()
            End If
            ' Karte entnehmen
            If Not err Then
                err = Not RemoveCard()
            End If
            ' Reader resetten
            If Not err Then
                err = Not ResetReader()
            End If

            ' Flag auf Fehler = "nicht erkannt" setzen
            If err Then _card.KartenTyp = Card.CardType.None
        Catch ex As Exception
            ' Return here still runs the Finally block, so the reader is closed on this path too;
            ' CloseForm is skipped, and the dialog is left showing the error instead.
            _card.KartenTyp = Card.CardType.None
            ' A step that failed with its own code keeps it.
            If _card.Code = 0 Then
                _card.Fehler = "Fehler beim Lesen der Daten"
                _card.Code = Card.READ_ERROR
            End If
            _statusForm.ShowError(ex.Message)
            Return
        Finally
            ' Reader schließen
            CloseReader()
        End Try

        ' Reached only when no exception escaped the steps, including runs that stopped because a
        ' step returned False.
        _statusForm.CloseForm()
        _statusForm = Nothing
    End Sub
    ''' <summary>
    ''' Set by ResetReader from the reset response; stays -1 until a reset has succeeded.
    ''' </summary>
    Public ReadOnly Property Modus() As Integer
        Get
            Return _modus
        End Get
    End Property
    Private Function InitReader() As Boolean
        ' Übergebenen CTN aufrufen

        _statusForm.ShowMessage("Initialisiere Kartenleser.")

        Dim initFail As Integer = 0
        Dim ret As Integer
        ' Retries while the terminal returns 246, sleeping 200 ms between tries; initFail reaches
        ' 6 after the sixth such result, so at most six calls are made before giving up.
        Do
            ret = _terminal.InitReader()

            If ret = 246 Then
                System.Threading.Thread.Sleep(200)
                initFail = initFail + 1
            End If
        Loop Until Not ret = 246 Or initFail > 5

        ' Any final result other than 0 throws without setting Code, so the catch in
        ' ReadCardAsynch records READ_ERROR.
        If ret = 0 Then
            Return True
        Else
            Throw New Exception("Fehler beim Initialisieren des Kartenlesers.")
        End If

    End Function
    ''' <summary>
    ''' Sends the terminal reset and derives the terminal mode from the first status byte; it runs
    ''' twice per read, and the second run sets the mode again.
    ''' </summary>
    Private Function ResetReader() As Boolean
        _statusForm.ShowMessage("Setze Kartenleser zurück.")

        ' Port 1 an CT schalten
        Dim response() As Byte = _terminal.Request(CommandCollection.CommandListEnumeration.ResetCT)
        Dim success As Boolean = False

        ' RICHTIGE Antwort sieht so aus:
        ' <Response>  <SW1 SW2>
        ' 80             10 06 05 00 00 00 00 01 21 18 FF 12 00 FB 16   64 00
        ' 80             10 06 05 00 00 00 00 01 21 18 FF 12 00 FB 16   91 00

        ' FALSCHE Antwort sieht so aus:
        ' <Response>  <SW1 SW2>
        ' 3F FF BF CE 2F 12 14 0D C7 10 06 05 00 00 00 00 01 21 18 FF 12 00 FB 16   64 00
        ' Hier muss er nochmal neu gestartet werden


        If response.Length > 0 And ctapi > "" AndAlso ((response(0) = 149 Or response(0) = 144) And response(1) = 0) Then

            ' 149 (0x95) followed by 0 selects Mobil, and 144 (0x90) followed by 0 selects
            ' Stationaer. The mode is stored on the terminal, where RequestCard, RemoveData and
            ' RemoveCard read it, and in _modus for the public Modus property.
            If response(0) = 149 Then
                _terminal.Modus = CardTerminal.enMode.Mobil
                _modus = CardTerminal.enMode.Mobil
            Else
                _terminal.Modus = CardTerminal.enMode.Stationaer
                _modus = CardTerminal.enMode.Stationaer
            End If
            success = True
        Else
            ' The terminal-specific error is recorded only for that library; Card.Code is left at
            ' 0, so the catch records READ_ERROR.
            If ctapi = "ct8751.dll" Then
                _terminal.Fehler = CardTerminal_ct8751.RESET_ERROR
            End If
            Throw New Exception("Es ist ein Fehler beim Zurücksetzen des Kartenlesers aufgetreten.")
        End If

        Return success
    End Function
    ''' <summary>
    ''' Polls the insert-card request until a decisive status word arrives or the dialog reports
    ''' cancellation, with no pause between requests.
    ''' </summary>
    Private Function RequestCard() As Boolean
        _statusForm.ShowMessage("Bitte führen Sie die Versichertenkarte ein.")

        Dim result As Integer = -1

        Do

            Dim data() As Byte = _terminal.Request(CommandCollection.CommandListEnumeration.InsertCard)
            If data.Length > 1 Then
                ' The two status bytes are combined as SW1*256+SW2, e.g. 144 and 1 give 36865, the
                ' value treated as an EGK card.
                result = data(0) * 256 + data(1)

                If (result = 36864) Then ' SW1 SW2 = 9000 -> RICHTIG
                    _card.KartenTyp = Card.CardType.KVK
                    Return True
                ElseIf (result = 36865) Then ' SW1 SW2 = 9001 -> RICHTIG
                    _card.KartenTyp = Card.CardType.EGK
                    Return True
                ElseIf (result = 25600) Then ' SW1 SW2 = 6400 -> FEHLER
                    _card.Fehler = "Karte konnte nicht erkannt werden."
                    _card.Code = Card.INIT_ERROR
                    Throw New Exception("Karte konnte nicht erkannt werden.")
                ElseIf (result = 25088 And _terminal.Modus = CardTerminal.enMode.Mobil) Then ' SW1 SW2 = 6200 -> Cancel
                    Return False
                End If
            End If

        Loop Until _statusForm.Canceled

        ' Reached when the dialog was cancelled; Loop Until tests after the request, so at least
        ' one request is sent.
        Return False
    End Function
    ''' <summary>
    ''' Any card type other than KVK uses the EGK select command; only a 144, 0 answer counts as
    ''' success, and everything else throws with INIT_ERROR.
    ''' </summary>
    Private Function SelectFile() As Boolean
        _statusForm.ShowMessage("Datei wird ausgewählt.")

        Dim response() As Byte
        If _card.KartenTyp = Card.CardType.KVK Then
            response = _terminal.Request(CommandCollection.CommandListEnumeration.SelectKVK)
        Else
            response = _terminal.Request(CommandCollection.CommandListEnumeration.SelectEGK)
        End If

        If response.Length > 0 Then
            If response(0) = 144 And response(1) = 0 Then
                Return True
            End If
        End If
        _card.Fehler = "Es ist ein Fehler bei der Dateiauswahl aufgetreten."
        _card.Code = Card.INIT_ERROR
        Throw New Exception("Es ist ein Fehler bei der Dateiauswahl aufgetreten.")
    End Function

    ''' <summary>
    ''' The worker calls this parameterless private overload, which is distinct from the public
    ''' ReadCard by signature. Any exception from the requests or the parsers is replaced by one
    ''' generic exception with READ_ERROR, so the original message does not reach the dialog.
    ''' </summary>
    Private Function ReadCard() As Boolean
        _statusForm.ShowMessage("Kartendaten werden gelesen.")

        Try
            ' Persönliche Versichertendaten, bei der KVK die ganze Datei
            Dim dataPD() As Byte
            ' Allgemeine Versicherungsdaten
            Dim dataVD() As Byte
            Select Case _card.KartenTyp
                Case Card.CardType.KVK
                    dataPD = _terminal.Request(CommandCollection.CommandListEnumeration.ReadKVK)
                    KVKTools.Fill(_card, dataPD)
                Case Card.CardType.EGK
                    dataPD = _terminal.Request(CommandCollection.CommandListEnumeration.ReadEGK1)
                    dataVD = _terminal.Request(CommandCollection.CommandListEnumeration.ReadEGK2)
                    EGKTools.Fill(_card, dataPD)
                    ' Both EGK responses go through the same parser into the same card, personal
                    ' data first and insurance data second.
                    EGKTools.Fill(_card, dataVD)
            End Select
        Catch ex As Exception
            _card.Fehler = "Fehler beim Einlesen der Kartendaten."
            _card.Code = Card.READ_ERROR
            Throw New Exception("Fehler beim Einlesen der Kartendaten.")
        End Try

        Return True
    End Function
    ''' <summary>
    ''' A mobile terminal returns True after the first request whatever it answers. A stationary one
    ''' keeps polling until 36864 or 36865 or cancellation, and result keeps its previous value when
    ''' a reply is shorter than two bytes.
    ''' </summary>
    Private Function RemoveCard() As Boolean
        _statusForm.ShowMessage("Bitte entnehmen Sie die Versichertenkarte.")

        Dim result As Integer = -1
        Do
            Dim data() As Byte = _terminal.Request(CommandCollection.CommandListEnumeration.RemoveCard)
            If data.Length > 1 Then
                result = data(0) * 256 + data(1)
            End If

            If result = 36864 Or result = 36865 Or _terminal.Modus = CardTerminal.enMode.Mobil Then ' SW1 SW2 = 9000 -> RICHTIG
                Return True
            End If

        Loop Until _statusForm.Canceled

        Return False
    End Function
    ''' <summary>
    ''' Stationary terminals need no data removal and return True without a request. In mobile mode
    ''' anything but 36864, including a reply under two bytes where result stays 0, returns False;
    ''' the worker then skips card removal and the final reset and marks the card type None.
    ''' </summary>
    Public Function RemoveData() As Boolean
        If _terminal.Modus = CardTerminal.enMode.Stationaer Then Return True

        Dim result As Integer
        Dim data() As Byte = _terminal.Request(CommandCollection.CommandListEnumeration.RemoveData)
        If data.Length > 1 Then
            result = data(0) * 256 + data(1)
        End If
        If result = 36864 Then ' SW1 SW2 = 9000 -> RICHTIG
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Runs from the Finally block on every path, even after a failed init, and its result is not
    ''' used there. Dropping the terminal means each ReadCard call works on a newly created one.
    ''' </summary>
    Private Function CloseReader() As Boolean
        _statusForm.ShowMessage("Vorgang wird abgeschlossen.")

        Dim ret As Integer
        ret = _terminal.CloseReader()
        _terminal = Nothing
        If (ret = 0) Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
