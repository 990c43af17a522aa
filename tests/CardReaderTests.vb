' A read shows the dialog, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reads the sample cards of stubs/cards through the terminal stand-in of stubs/, which the test
''' command puts on LD_LIBRARY_PATH. CTAPI_CARD names the card's folder, CTAPI_MOBILE=1 makes the
''' terminal mobile.
''' </summary>
Public Class CardReaderTests
    ''' <summary>
    ''' The sample cards are found four folders above the directory the test assembly runs from, so
    ''' a changed build output layout breaks every test that reads a card.
    ''' </summary>
    Private Shared ReadOnly Karten As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/cards"))

    ''' <summary>
    ''' Reads while a second thread clicks the dialog's button once it reads klick, so that a read
    ''' that ends in an error returns instead of waiting for Ok.
    ''' </summary>
    Private Shared Function Lies(ByVal dll As String, ByVal karte As String, Optional ByVal port As Integer = 1, Optional ByVal mobil As String = "0",
                                 Optional ByVal klick As String = "Ok", Optional ByVal leser As Global.CardReader.CardReader = Nothing) As Global.CardReader.Card
        ' Both variables are process-wide and set on every call, so one test's mobile setting
        ' cannot carry over into the next read.
        Environment.SetEnvironmentVariable("CTAPI_CARD", karte)
        Environment.SetEnvironmentVariable("CTAPI_MOBILE", mobil)
        ' The reading thread sets fertig in the Finally below, and the clicking thread checks it,
        ' so the loop ends at most about 100 ms after the read returns.
        Dim fertig As Boolean = False
        Dim t As New Threading.Thread(
            Sub()
                Do Until fertig
                    Threading.Thread.Sleep(100)
                    Try
                        ' Before any dialog exists, OpenForms(0) throws and the empty Catch
                        ' retries on the next tick; the same Catch covers a form closing between
                        ' the lookup and Invoke.
                        Dim f As Form = Application.OpenForms(0)
                        ' Invoke runs the lookup and the click on the form's own thread, because
                        ' controls may only be touched there.
                        f.Invoke(Sub()
                                     Dim b As Button = f.Controls.Find("btnCancel", True)(0)
                                     ' The caption decides when to click: a button that still
                                     ' shows another caption is left alone and checked again after
                                     ' the next 100 ms.
                                     If b.Text = klick Then b.PerformClick()
                                 End Sub)
                    Catch
                    End Try
                Loop
            End Sub)
        ' The thread is a background thread, so one still looping cannot keep the test process
        ' alive.
        t.IsBackground = True
        t.Start()
        Try
            ' The terminal number is fixed at 1 and only the port varies. A caller that passes its
            ' own CardReader can reuse it or inspect it after the read.
            Return If(leser, New Global.CardReader.CardReader()).ReadCard(dll, 1, port)
        Finally
            fertig = True
        End Try
    End Function

    ''' <summary>
    ''' Copies a sample card into a new random temp folder so that deleting files during a read only
    ''' touches the copy; an empty name yields an empty folder.
    ''' </summary>
    Private Shared Function Kopie(ByVal karte As String) As String
        Dim ziel As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(ziel)
        If karte > "" Then
            For Each datei As String In IO.Directory.GetFiles(IO.Path.Combine(Karten, karte))
                IO.File.Copy(datei, IO.Path.Combine(ziel, IO.Path.GetFileName(datei)))
            Next
        End If
        Return ziel
    End Function

    <Fact>
    Public Sub LeererDllNameLiestNichtsUndZeigtKeinenDialog()
        Dim c = New Global.CardReader.CardReader().ReadCard("", 1, 1)
        Assert.Equal(Global.CardReader.Card.CardType.None, c.KartenTyp)
        Assert.Equal(0, Application.OpenForms.Count)
    End Sub

    <Fact>
    Public Sub ToXmlHatEinElementJeEigenschaft()
        Dim c = Lies("libctapi.so", IO.Path.Combine(Karten, "kvk"))
        Dim x As Xml.XmlElement = c.toXML().DocumentElement
        Assert.Equal("Gesundheitskarte", x.Name)
        ' One element is expected for each public property of Card, so a property added to Card
        ' must also be written by toXML.
        Assert.Equal(c.GetType().GetProperties().Length, x.ChildNodes.Count)
        Assert.Equal("Mustermann, Erika", x("Name").InnerText)
        Assert.Equal("KVK", x("KartenTyp").InnerText)
    End Sub

    <Fact>
    Public Sub WriteIniSchreibtJedeEigenschaftUndErsetztWerteAnIhrerStelle()
        Dim pfad As String = IO.Path.GetTempFileName()
        ' The lowercase section and key check that matching ignores case, and the later section
        ' checks that the lines after it stay in place.
        IO.File.WriteAllLines(pfad, {"[versichertenkarte]", "vorname=Alt", "", "[Praxis]", "Name=Dr. Weber"})
        ' The KVK write adds every key, so the EGK write that follows replaces each value in place
        ' and leaves one line per property.
        Lies("libctapi.so", IO.Path.Combine(Karten, "kvk")).WriteIni(pfad)
        Dim c = Lies("libctapi.so", IO.Path.Combine(Karten, "egk"))
        c.WriteIni(pfad)
        ' Code page 1252 is used to read the umlauts back, matching the ANSI encoding that
        ' INIDatei writes with on such a system.
        Dim zeilen As String() = IO.File.ReadAllLines(pfad, Text.Encoding.GetEncoding(1252))
        Assert.Equal("[versichertenkarte]", zeilen(0))
        Assert.Equal("Vorname=Jürgen", zeilen(1))
        Assert.Equal({"", "[Praxis]", "Name=Dr. Weber"}, zeilen.Skip(zeilen.Length - 3))
        For Each p In c.GetType().GetProperties()
            Assert.Single(zeilen, p.Name & "=" & p.GetValue(c).ToString())
        Next
        ' The count is one line per property plus four: the section header, the blank line,
        ' "[Praxis]" and "Name=Dr. Weber".
        Assert.Equal(c.GetType().GetProperties().Length + 4, zeilen.Length)
    End Sub

    <Fact>
    Public Sub KvkUeberCtApiDll()
        Dim leser As New Global.CardReader.CardReader()
        Dim c = Lies("libctapi.so", IO.Path.Combine(Karten, "kvk"), leser:=leser)
        Assert.Equal(Global.CardReader.Card.CardType.KVK, c.KartenTyp)
        Assert.Equal("Dr.", c.Titel)
        Assert.Equal("von", c.Namenszusatz)
        Assert.Equal("12.08.1964", c.GebDatum)
        Assert.Equal("Hauptstraße 1", c.Strasse)
        Assert.Equal("München", c.Ort)
        Assert.Equal("123456789012", c.VersNummer)
        Assert.Equal("10001", c.Status)
        Assert.Equal("12/29", c.Gueltigkeit)

        ' A second read with the same CardReader gives a new Card and leaves the first as it was.
        Dim egk = Lies("libctapi.so", IO.Path.Combine(Karten, "egk"), leser:=leser)
        ' Checking c after the second read shows that reading again did not alter the first Card.
        Assert.Equal(Global.CardReader.Card.CardType.KVK, c.KartenTyp)
        Assert.Equal("", egk.VersKennnummer)
    End Sub

    <Fact>
    Public Sub EgkUeberCt8751()
        Dim c = Lies("ct8751.dll", IO.Path.Combine(Karten, "egk"))
        Assert.Equal(Global.CardReader.Card.CardType.EGK, c.KartenTyp)
        Assert.Equal("Jürgen", c.Vorname)
        Assert.Equal("Müller", c.Nachname)
        Assert.Equal("Prof.", c.Titel)
        Assert.Equal("05.03.1970", c.GebDatum)
        Assert.Equal("männlich", c.Geschlecht)
        Assert.Equal("Friedrichstraße 12", c.Strasse)
        Assert.Equal("10117", c.PLZ)
        Assert.Equal("Berlin", c.Ort)
        Assert.Equal("D", c.Land)
        Assert.Equal("X110411675", c.VersNummer)
        Assert.Equal("Techniker Krankenkasse", c.Kasse)
        Assert.Equal("109500969", c.IK)
        Assert.Equal("01.01.2020", c.Versicherungsbeginn)
        Assert.Equal("31.12.2029", c.Versicherungsende)
        Assert.Equal("12/2029", c.Gueltigkeit)
    End Sub

    <Fact>
    Public Sub MobilesTerminalLoeschtNachDemLesenStationaeresNicht()
        ' Each read gets its own copy because the mobile read is expected to delete the KVK file.
        Dim mobil As String = Kopie("kvk"), stationaer As String = Kopie("kvk")
        Dim leser As New Global.CardReader.CardReader()
        Assert.Equal(Global.CardReader.Card.CardType.KVK, Lies("libctapi.so", mobil, mobil:="1", leser:=leser).KartenTyp)
        ' Modus ends at 0 after the mobile read and at 1 after the stationary one below.
        Assert.Equal(0, leser.Modus)
        Assert.False(IO.File.Exists(IO.Path.Combine(mobil, "KVK")))

        leser = New Global.CardReader.CardReader()
        Assert.Equal(Global.CardReader.Card.CardType.KVK, Lies("libctapi.so", stationaer, leser:=leser).KartenTyp)
        Assert.Equal(1, leser.Modus)
        Assert.True(IO.File.Exists(IO.Path.Combine(stationaer, "KVK")))
    End Sub

    <Fact>
    Public Sub Port0ZeigtDenFehlerBisOkGeklicktIst()
        ' Port 0 is passed positionally, and the read only returns once Lies clicks Ok on the
        ' error dialog.
        Dim c = Lies("libctapi.so", IO.Path.Combine(Karten, "kvk"), 0)
        Assert.Equal(Global.CardReader.Card.READ_ERROR, c.Code)
        Assert.Equal(Global.CardReader.Card.CardType.None, c.KartenTyp)
    End Sub

    <Fact>
    Public Sub UnbekannteKarteGibtInitError()
        ' An empty card folder gives INIT_ERROR together with this message.
        Dim c = Lies("libctapi.so", Kopie(""))
        Assert.Equal(Global.CardReader.Card.INIT_ERROR, c.Code)
        Assert.Equal("Karte konnte nicht erkannt werden.", c.Fehler)
    End Sub

    <Fact>
    Public Sub OhneKarteBeendetAbbrechenDasLesen()
        ' Clicking the button while it reads Abbrechen cancels the read with code 0 and not with
        ' an error code.
        Dim c = Lies("libctapi.so", IO.Path.Combine(Karten, "keine"), klick:="Abbrechen")
        Assert.Equal(Global.CardReader.Card.CardType.None, c.KartenTyp)
        Assert.Equal(0, c.Code)
        ' The cancelled read has closed the terminal, so the next read can open it.
        Assert.Equal(Global.CardReader.Card.CardType.KVK, Lies("libctapi.so", IO.Path.Combine(Karten, "kvk")).KartenTyp)
    End Sub

    <Fact>
    Public Sub Ct8751WriteIniSchreibtDenFehler()
        Dim terminal As New Global.CardReader.CardTerminal_ct8751()
        ' InitReader is expected to throw here, and WriteIni afterwards still writes the
        ' terminal's state to the file.
        Assert.ThrowsAny(Of Exception)(Sub() terminal.InitReader())
        ' GetTempFileName creates an empty file, so the whole expected content is the added
        ' section header and its single entry.
        Dim pfad As String = IO.Path.GetTempFileName()
        terminal.WriteIni(pfad)
        Assert.Equal({"[Versichertenkarte]", "2=2"}, IO.File.ReadAllLines(pfad))
    End Sub
End Class
