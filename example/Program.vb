' Reads a card and prints it: Example <CT-API DLL> <ctn> <port> [INI file]
Module Program
    Sub Main(ByVal args As String())
        Dim c As Card = New CardReader.CardReader().ReadCard(args(0), CInt(args(1)), CInt(args(2)))
        Console.WriteLine(c.ToString())
        Console.WriteLine(c.toXML().OuterXml)
        If args.Length > 3 Then c.WriteIni(args(3))
    End Sub
End Module
