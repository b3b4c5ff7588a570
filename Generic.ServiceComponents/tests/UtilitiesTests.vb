Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports Xunit

Public Class UtilitiesTests
    Private Function oTable() As DataTable
        ' Two rows, (1, a) and (2, b), with every cell held as a string.
        Dim oItems As New DataTable("Items")
        oItems.Columns.Add("Id")
        oItems.Columns.Add("Name")
        oItems.Rows.Add("1", "a")
        oItems.Rows.Add("2", "b")
        Return oItems
    End Function

    <Fact>
    Public Sub UsersAndDomainsAreSplit()
        Dim sUser As String = Nothing
        Dim sDomain As String = Nothing
        Dim sExpectedUser As String = Nothing
        Dim sExpectedDomain As String = Nothing

        ' The text splits at its backslash into user and domain. A name with more than one
        ' backslash yields two empty strings.
        Utilities.SplitUserAndDomain("DOMAIN\user", sUser, sDomain)
        Assert.Equal({"user", "DOMAIN"}, {sUser, sDomain})
        Utilities.SplitUserAndDomain("a\b\c", sUser, sDomain)
        Assert.Equal({"", ""}, {sUser, sDomain})
        ' GetUserAndDomain must agree with splitting the current Windows identity's name.
        Utilities.SplitUserAndDomain(Security.Principal.WindowsIdentity.GetCurrent.Name, sExpectedUser, sExpectedDomain)
        Utilities.GetUserAndDomain(sUser, sDomain)
        Assert.Equal({sExpectedUser, sExpectedDomain}, {sUser, sDomain})
    End Sub

    <Fact>
    Public Sub DataTablesAreJoinedTrimmedAndAppended()
        Dim oItems As DataTable = oTable()

        ' Every row, including the last, ends with the row separator. sDataTableToStringData
        ' writes a tab-separated header line and rows with no trailing newline.
        Assert.Equal("1;a|2;b|", Utilities.GetSeparatedStringFromDataTable(oItems, ";", "|"))
        Assert.Equal("Id" & vbTab & "Name" & vbNewLine & "1" & vbTab & "a" & vbNewLine & "2" & vbTab & "b", Utilities.sDataTableToStringData(oItems))
        ' Appending a fresh copy gives four rows. After DeleteColumnsFromTable with "Name", only
        ' the Name column remains.
        Utilities.AppendRowsToDataTable(oItems, oTable())
        Utilities.DeleteColumnsFromTable(oItems, "Name")
        Assert.Equal("Name" & vbNewLine & "a" & vbNewLine & "b" & vbNewLine & "a" & vbNewLine & "b", Utilities.sDataTableToStringData(oItems))
    End Sub

    <Fact>
    Public Sub ProcessesAreStartedFoundAndKilled()
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "proc" & Guid.NewGuid().ToString("N"))
        Dim sSleeper As String = Path.Combine(sFolder, "gscsleeper")
        Directory.CreateDirectory(sFolder)
        ' A copy of sleep under the name "gscsleeper" makes lookups by process name find only
        ' processes started here.
        File.Copy("/bin/sleep", sSleeper)

        ' Through cmd.exe /C, the stand-in in stubs/ on the PATH
        Utilities.ExecuteCommandLineApp("cp /bin/sleep " & sSleeper & "2; chmod +x " & sSleeper, True, False)
        Assert.True(File.Exists(sSleeper & "2"))
        ' The call returns the id of the started process, which sleeps 30 seconds. That id must
        ' match the only process with this name.
        Dim iId As Integer = Utilities.ExecuteCommandLineAppWithArguments(sSleeper, False, False, "30")
        Assert.True(SpinWait.SpinUntil(Function() Utilities.IsProcessRunning("gscsleeper"), 10000))
        Assert.Equal(iId, Process.GetProcessesByName("gscsleeper").Single().Id)
        ' After KillProcess, the wait allows up to 10 seconds for the name to disappear.
        Utilities.KillProcess("gscsleeper", True)
        Assert.True(SpinWait.SpinUntil(Function() Not Utilities.IsProcessRunning("gscsleeper"), 10000))
    End Sub

    <Fact>
    Public Sub ValuesAreComparedSplitRoundedAndHashed()
        Dim oDocument As New System.Xml.XmlDocument
        Dim oRoot As System.Xml.XmlElement = oDocument.CreateElement("root")

        ' Arrays match only when lengths and every byte agree. Different lengths give False.
        Assert.True(Utilities.bCompareVectorOfBytes({1, 2, 3}, {1, 2, 3}))
        Assert.False(Utilities.bCompareVectorOfBytes({1, 2, 3}, {1, 9, 3}))
        Assert.False(Utilities.bCompareVectorOfBytes({1, 2}, {1, 2, 3}))
        ' The split uses the whole "==" separator, so a single "=" stays in the value. Text
        ' without the separator comes back as one element.
        Assert.Equal({"key", "value=x"}, Utilities.SplitByString("key==value=x", "=="))
        Assert.Equal({"plain"}, Utilities.SplitByString("plain", "=="))
        ' The result is -1, 0 or 1 as the first date is earlier than, equal to, or later than the
        ' second.
        Assert.Equal({-1, 0, 1}, {Utilities.CompareDatesInSeconds(#1/1/2020 10:00:00#, #1/1/2020 10:00:01#),
                                  Utilities.CompareDatesInSeconds(#1/1/2020#, #1/1/2020#), Utilities.CompareDatesInSeconds(#1/1/2021#, #2/1/2020#)})
        ' GeneraHash is the uppercase hex SHA-512 of the text. The "año"/"aéo" check matters
        ' because plain ASCII encoding would turn both ñ and é into "?", and the two hashes would
        ' then be equal.
        Assert.Equal(BitConverter.ToString(SHA512.Create().ComputeHash(System.Text.Encoding.ASCII.GetBytes("clave"))).Replace("-", ""), Utilities.GeneraHash("clave"))
        Assert.NotEqual(Utilities.GeneraHash("año"), Utilities.GeneraHash("aéo"))
        ' Each component is clamped to 0..255: 300 becomes 255 and -5 becomes 0. SumaColor adds to
        ' every channel with the same clamp: 250+10 gives 255, and 10-20 gives 0.
        Assert.Equal(Color.FromArgb(255, 0, 10), Utilities.ColorStringToRGB("300,-5,10"))
        Assert.Equal("1,2,3", Utilities.RGBToColorString(Color.FromArgb(1, 2, 3)))
        Assert.Equal(Color.FromArgb(255, 20, 110), Utilities.SumaColor(Color.FromArgb(250, 10, 100), 10))
        Assert.Equal(Color.FromArgb(230, 0, 80), Utilities.SumaColor(Color.FromArgb(250, 10, 100), -20))
        Assert.Equal(5, Utilities.NumeroCaracteresLargosEnTexto("Hola (Mundo)_x"))
        ' The result is lowercase letters of the requested length. A length of 0 gives "error".
        Assert.Matches("^[a-z]{8}$", Utilities.CadenaAleatoria(8))
        Assert.Equal("error", Utilities.CadenaAleatoria(0))
        Utilities.CrearElementoXML(oDocument, oRoot, "name", "value")
        Assert.Equal("<root><name>value</name></root>", oRoot.OuterXml)
        ' PrintersAvailable must mirror whether any printer is installed.
        Assert.Equal(Printing.PrinterSettings.InstalledPrinters.Count > 0, Utilities.PrintersAvailable())
    End Sub

    <Fact>
    Public Sub RoundTakesHalvesAwayFromZeroAndRefusesWhatTheFormatCannotHold()
        ' Halves round away from zero: 2.5 gives 3, where banker's rounding would give 2. 0.125 is
        ' exactly representable in binary, so it is a true half and becomes 0.13.
        Assert.Equal({3.0, 0.13, 0.12}, {Utilities.Round(2.5, 0), Utilities.Round(0.125, 2), Utilities.Round(0.124, 2)})
        Assert.Equal({-3.0, -0.13, -0.12}, {Utilities.Round(-2.5, 0), Utilities.Round(-0.125, 2), Utilities.Round(-0.1249, 2)})
        Assert.Equal("0.13", Utilities.Round(0.125, 2, "0.00"))
        ' Assert.Throws matches the exact type, so an infinite value must raise a plain Exception.
        Assert.Throws(Of Exception)(Sub() Utilities.Round(Double.PositiveInfinity, 2, "0.00"))
    End Sub

    <Fact>
    Public Sub NumericFormatIsCheckedOnlyWhereCurrencyIsEuro()
        ' The culture is saved and restored in Finally so the other facts keep theirs. es-ES must
        ' pass the check and en-US must fail it.
        Dim oCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
            Assert.True(Utilities.CompruebaFormatoNumerico())
            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            Assert.False(Utilities.CompruebaFormatoNumerico())
        Finally
            Thread.CurrentThread.CurrentCulture = oCulture
        End Try
        ' A sign and a comma decimal separator are accepted. "12," is refused because a separator
        ' must be followed by digits.
        Assert.True(New RegExpValidation().Validate("-12,50", RegExpValidation.TypeValidation.FloatingPointNumber))
        Assert.False(New RegExpValidation().Validate("12,", RegExpValidation.TypeValidation.FloatingPointNumber))
    End Sub

    <Fact>
    Public Sub PdfBytesGoThroughATemporaryFile()
        Dim oBytes() As Byte = System.Text.Encoding.ASCII.GetBytes("%PDF-1.4 bytes")

        ' The bytes go into a ".pdf" file under the resolved CompressionPath. Reading it back
        ' returns the same bytes, and a missing path returns Nothing.
        Dim sPath As String = Utilities.GetPdfFromBytes(oBytes)

        Assert.StartsWith(IOUtils.GetAbsoluteDirectoryFromRelativePathInConfig("CompressionPath"), sPath)
        Assert.EndsWith(".pdf", sPath)
        Assert.Equal(oBytes, Utilities.GetBytesFromPdf(sPath))
        Assert.Null(Utilities.GetBytesFromPdf(sPath & ".none"))
    End Sub
End Class
