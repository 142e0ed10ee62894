' One class, so that the tests run one after another: they share USERPROFILE and its Desktop.
Public Class CheckLizenzTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, named with a GUID in its "N"
    ''' form (no dashes), so licence files written by one test never meet another; Dispose deletes
    ''' it with everything in it.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "talbeZa-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Several tests assert that this folder is empty after a check, so it is created in the
    ''' constructor before the first check can run.
    ''' </summary>
    Private ReadOnly Desktop As String = Path.Combine(Folder, "home", "Desktop")
    Private Boxes As New List(Of String)   ' titles of the message boxes the last Check showed

    Public Sub New()
        Directory.CreateDirectory(Desktop)
        ' USERPROFILE belongs to the whole process, so pointing it into the test folder affects
        ' every test in the run; keeping all tests in one class makes them run one after another.
        Environment.SetEnvironmentVariable("USERPROFILE", Path.Combine(Folder, "home"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the licence files that the checks wrote.
        Directory.Delete(Folder, True)
    End Sub

    ' Runs the check as a program would and closes each message box it shows.
    Private Function Check(ProductKey As Integer, DBInstallDate As Date, Optional ShowMsg As Boolean = False,
                           Optional LizFilePath As String = Nothing, Optional WithFileName As Boolean = False) As clsLizenz
        ' A fresh list on each call means assertions on Boxes see only the titles from this check.
        Boxes = New List(Of String)
        Dim Result As CheckLizenz
        ' The check is built inside the Using block with a timer that ticks every 200 ms, and each
        ' tick records the title of every open form and closes it, so boxes shown by the
        ' constructor get closed.
        Using Closer As New Timer With {.Interval = 200}
            AddHandler Closer.Tick, Sub()
                                        ' ToList takes a snapshot first, because closing a form
                                        ' changes Application.OpenForms while the loop is still
                                        ' running over it.
                                        For Each Box In Application.OpenForms.Cast(Of Form)().ToList()
                                            Boxes.Add(Box.Text)
                                            Box.Close()
                                        Next
                                    End Sub
            Closer.Start()
            ' Without an explicit path the test folder is passed, so the licence file is read and
            ' written there.
            Result = New CheckLizenz(If(LizFilePath, Folder), ProductKey, ShowMsg, DBInstallDate, WithFileName)
        End Using
        ' This can be Nothing, as the wrong-key test expects.
        Return Result.LizenzInfos
    End Function

    ' Writes a licence file as the maker's tool would: the lines, encrypted with the product's password.
    Private Sub WriteLicence(FileName As String, Password As String, ParamArray Lines As String())
        Dim Plain = Path.Combine(Folder, "plain.txt")
        ' The lines are joined with vbNewLine, written in the default encoding, encrypted with the
        ' 128-bit key and then the plain copy is removed.
        File.WriteAllText(Plain, String.Join(vbNewLine, Lines), Text.Encoding.Default)
        Call New Encoder With {.HighEncryption = True}.EncryptFile(Password, Plain, Path.Combine(Folder, FileName))
        File.Delete(Plain)
    End Sub

    <Fact>
    Public Sub PlanerFirstStartWritesEncryptedDateAndRunsTrial()
        ' A DB date 5 days back gives trial product 1 with 5 InstallDays, and the file written
        ' must not hold that date as plain text.
        Dim Info = Check(0, Today.AddDays(-5))
        Dim Content = File.ReadAllText(Path.Combine(Folder, "pvp30.liz"))
        Assert.DoesNotContain(Format(Today.AddDays(-5), "dd.MM.yyyy"), Content)
        Assert.True(Info.Demo)
        Assert.False(Info.LizenzFileExist)
        Assert.Equal(1, Info.Product)
        Assert.Equal("Pro-Version (Einzelplatz)", Info.ProductTitel)
        Assert.Equal(5, Info.InstallDays)

        ' At 40 days the test expects product 0, the Basic title, while InstallDays still counts
        ' all 40 days.
        Info = Check(0, Today.AddDays(-40))
        Assert.Equal(40, Info.InstallDays)
        Assert.Equal(0, Info.Product)
        Assert.Equal("Basic-Version (Einzelplatz)", Info.ProductTitel)
    End Sub

    <Fact>
    Public Sub PlanerLicenceFileWithWrongKeyStaysDemo()
        ' The Planer file is one Base64 line from EncryptA with '#'-separated fields: licence
        ' number, install number, key, owner, postal code and town; it is read but Demo stays
        ' True.
        Dim Line = "4711#42#1-2-3-4-5-6#Testbetrieb#12345#Musterstadt"
        File.WriteAllText(Path.Combine(Folder, "pvp30.liz"), New Encoder With {.HighEncryption = True}.EncryptA("<LIZENZ_PASSWORT_PLANER>", Line))
        Dim Info = Check(0, Today)
        Assert.True(Info.LizenzFileExist)
        Assert.Equal(4711, Info.LizenzNumber)
        Assert.Equal(42, Info.InstallNumber)
        Assert.Equal("1-2-3-4-5-6", Info.ProductKey)
        Assert.Equal({"Testbetrieb", "12345", "Musterstadt"}, {Info.Inhaber, Info.PLZ, Info.Ort})
        Assert.True(Info.Demo)
        Assert.Equal("Pro-Version (Einzelplatz) DEMO", Info.ProductTitel)
    End Sub

    <Theory>
    <InlineData(1, "pvgk37.liz", "<LIZENZ_PASSWORT_GASTRO37>")>
    <InlineData(4, "pvgk38.liz", "<LIZENZ_PASSWORT_GASTRO38>")>
    Public Sub GastroLicenceFileReadsFieldsAndModules(ProductKey As Integer, FileName As String, Password As String)
        ' Gastro files hold INI-style sections: [PDA] MaxAnzahl=3 gives three PDA licences, and
        ' [A&L] Freischaltung=1 sets ArtikelLager.
        WriteLicence(FileName, Password, "[Lizenz]", "Inhaber=Testbetrieb", "Strasse=Hauptstr. 1", "Ort=Musterstadt",
                     "Name=Gastro", "PLZ=12345", "LizenzNr=4711", "InstallNr=42", "Key=1-2-3-4-5-6",
                     "[PDA]", "MaxAnzahl=3", "[A&L]", "Freischaltung=1")
        Dim Info = Check(ProductKey, Today)
        Assert.True(Info.LizenzFileExist)
        Assert.Equal({"Testbetrieb", "Hauptstr. 1", "Musterstadt"}, {Info.Inhaber, Info.Strasse, Info.Ort})
        Assert.Equal(4711, Info.LizenzNumber)
        Assert.Equal(42, Info.InstallNumber)
        Assert.Equal("1-2-3-4-5-6", Info.ProductKey)
        Assert.Equal(3, Info.AnzahlPDALizenzen)
        Assert.True(Info.ArtikelLager)
        Assert.True(Info.Demo)
        Assert.Equal("NET DEMO", Info.ProductTitel)
        Assert.Empty(Directory.GetFiles(Desktop))
    End Sub

    <Fact>
    Public Sub HotelFirstStartWritesFileThroughDesktopAndNextStartIsTrial()
        ' The first hotel check writes pvhotel11.liz 3 days back, and the second check with
        ' today's date still reports 3 days, so the count comes from the file.
        Check(2, Today.AddDays(-3))
        Assert.True(File.Exists(Path.Combine(Folder, "pvhotel11.liz")))
        Assert.Empty(Directory.GetFiles(Desktop))

        Dim Info = Check(2, Today)
        Assert.True(Info.Demo)
        Assert.Equal(1, Info.Product)
        Assert.Equal("PRO", Info.ProductTitel)
        Assert.Equal(3, Info.InstallDays)
        Assert.Empty(Directory.GetFiles(Desktop))
    End Sub

    <Fact>
    Public Sub Hotel20LicenceFileReadsOwnerControlDateAndPension()
        WriteLicence("pvph20.liz", "<LIZENZ_PASSWORT_HOTEL>", "[Lizenz]", "Inhaber=Pension Test", "Strasse=Hauptstr. 1",
                     "Ort=Musterstadt", "Name=Hotel_2.0_Pension", "PLZ=12345", "LizenzNr=4711", "InstallNr=42",
                     "Key=1-2-3-4-5-6", "Frei=", "Kontrolle=31.12.2027")
        Dim Info = Check(3, Today)
        Assert.Equal({"Pension Test", "Hauptstr. 1", "Musterstadt"}, {Info.Inhaber, Info.Strasse, Info.Ort})
        Assert.Equal(4711, Info.LizenzNumber)
        Assert.Equal(New Date(2027, 12, 31), Info.LizenzControlDate)
        Assert.Equal(7828224, Info.Product)
        Assert.Equal("PENSION", Info.ProductTitel)
        Assert.True(Info.Demo)
    End Sub

    <Fact>
    Public Sub WithFileNameWritesAndReadsTheNamedFile()
        Dim Named = Path.Combine(Folder, "eigene.liz")
        ' With WithFileName set, LizFilePath names the file itself and not a folder, so pvp30.liz
        ' is never created.
        Check(0, Today.AddDays(-7), LizFilePath:=Named, WithFileName:=True)
        Assert.True(File.Exists(Named))
        Assert.False(File.Exists(Path.Combine(Folder, "pvp30.liz")))

        Assert.Equal(7, Check(0, Today, LizFilePath:=Named, WithFileName:=True).InstallDays)
    End Sub

    <Fact>
    Public Sub WrongProductKeyShowsErrorAndLeavesNoInfos()
        ' Key 7 is none of the keys tested here (0 to 4), so the test expects Nothing and an error
        ' box whose title contains talbeZa.
        Assert.Null(Check(7, Today))
        Assert.Contains(Boxes, Function(Title) Title.Contains("talbeZa"))
    End Sub

    <Fact>
    Public Sub ForeignLicenceFileStaysDemoWithoutLicenceData()
        ' One file is unencrypted text and the other holds 16 arbitrary bytes; for each, the test
        ' expects exactly one box, and the file counts as absent.
        File.WriteAllText(Path.Combine(Folder, "pvp30.liz"), "4711#42#1-2-3-4-5-6#Testbetrieb#12345#Musterstadt")
        File.WriteAllBytes(Path.Combine(Folder, "pvhotel11.liz"), {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16})
        For Each ProductKey In {0, 2}
            Dim Info = Check(ProductKey, Today.AddDays(-5), ShowMsg:=True)
            Assert.Single(Boxes)
            Assert.True(Info.Demo)
            Assert.False(Info.LizenzFileExist)
            Assert.Equal(0, Info.LizenzNumber)
            Assert.Equal("", Info.Inhaber)
            Assert.Equal(0, Info.Product)
        Next
        Assert.Empty(Directory.GetFiles(Desktop))
    End Sub

    <Fact>
    Public Sub TrialCountsFromTheFileWhenItsDateIsOlder()
        ' The file keeps the date from 20 days back, so a later DB date from 3 days back still
        ' yields 20 days.
        Check(0, Today.AddDays(-20))
        Assert.Equal(20, Check(0, Today.AddDays(-3)).InstallDays)
    End Sub

    <Fact>
    Public Sub FutureInstallDateGrantsNoTrialProduct()
        ' A DB date 3 days ahead gives negative InstallDays, no product, an empty title and no
        ' box.
        Dim Info = Check(0, Today.AddDays(3))
        Assert.True(Info.InstallDays < 0)
        Assert.Equal(0, Info.Product)
        Assert.Equal("", Info.ProductTitel)
        Assert.Empty(Boxes)
    End Sub

    <Fact>
    Public Sub TrialDay25ShowsWarningAndKeepsTrial()
        ' Day 25 is still inside the trial, but exactly one warning box is expected.
        Dim Info = Check(0, Today.AddDays(-25))
        Assert.Single(Boxes)
        Assert.Equal(1, Info.Product)
        Assert.Equal("Pro-Version (Einzelplatz)", Info.ProductTitel)
    End Sub

End Class
