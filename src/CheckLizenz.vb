Imports Encoding = System.Text.Encoding
Imports System.IO
Imports TMGDevelopment.Security.CryptoText

''' <summary>
''' Reads a product-specific encrypted license file, or on first run creates one that holds the
''' install date, and exposes the parsed result through LizenzInfos. All work starts in the
''' constructor: it sets per-product parameters, then calls LoadRegistrierung, which uses
''' GetProduktLizenzNumber, GKModule and ControlDate to fill mL.
''' </summary>
Public Class CheckLizenz

    ''' <summary>
    ''' Filled by LoadRegistrierung. When the constructor rejects its arguments it sets this to
    ''' Nothing, so callers of LizenzInfos must be ready for a Nothing result.
    ''' </summary>
    Private mL As New clsLizenz
    Public ReadOnly Property LizenzInfos() As clsLizenz
        Get
            Return mL
        End Get
    End Property

    Private szTxtEncrypt As String
    Private szTxtDecrypt As String
    Private mEncoder As Encoder
    Private Const cMess0 = "Lanterix-Programm-Registrierung"
    Private mess1 As String = "Die von Ihnen eingegebene Lizenz ist ungültig."
    Private mess2 As String = "Das Programm läuft ab sofort als Free-Version auf diesem Rechner weiter."
    Private Const cMess3 = "Der Testzeitraum für dieses Produkt ist abgelaufen!"
    Private Const cMess4 = "Probleme beim Entschlüsseln der Lizenz-Datei. " & vbNewLine & "Die Lizenz-Datei ist nicht korrekt.Bitte setzen Sie sich mit Ihrem System-Administrator in Verbindung. "
    ''' <summary>
    ''' Each number array pairs by index with a title array: position i of a number list names the
    ''' product whose title sits at position i of the matching title list.
    ''' </summary>
    Private LizNrPlaner() As String = {"6717221", "6717222", "6717223"}
    Private ProdTitelPlaner() As String = {"Basic-Version (Einzelplatz)", "Pro-Version (Einzelplatz)", "NET-Version (Netzwerk)"}
    Private LizNrHotel11() As String = {"7828223", "7828221", "7828222"}
    Private LizNrHotel20() As String = {"7828223", "7828221", "7828222", "7828224"}
    Private ProdTitelHotel11() As String = {"BASIC", "PRO", "NET"}
    Private ProdTitelHotel20() As String = {"BASIC", "PRO", "NET", "PENSION"}
    Private LizNrGastro37() As String = {"6618711", "6618712", "6618713"}
    Private ProdTitelGastro37() As String = {"BASIC", "PRO", "NET"}
    Private LizNrGastro38() As String = {"6628011", "6628012", "6628013"}
    Private ProdTitelGastro38() As String = {"BASIC", "PRO", "NET"}
    ''' <summary>
    ''' Field initializers run top to bottom, so the arrays these lines refer to must stay declared
    ''' above them, or the entries would be Nothing. LoadRegistrierung indexes both outer arrays
    ''' directly by product key: 0 Planer, 1 Gastro37, 2 Hotel11, 3 Hotel20, 4 Gastro38. The two
    ''' outer arrays must therefore keep the same order.
    ''' </summary>
    Private PVLizNummern() = {LizNrPlaner, LizNrGastro37, LizNrHotel11, LizNrHotel20, LizNrGastro38}
    Private PVProductTitel() = {ProdTitelPlaner, ProdTitelGastro37, ProdTitelHotel11, ProdTitelHotel20, ProdTitelGastro38}

    ''' <summary>
    ''' After the constructor this holds the full path of the license file, either a folder plus
    ''' mLizFileName or a file path the caller supplied.
    ''' </summary>
    Private _LizFilePath As String = ""

    Private _ProduktID As String = ""
    Private _bAnzeigen As Boolean = False
    ''' <summary>
    ''' Always overwritten by the constructor before any other use.
    ''' </summary>
    Private _ProductKey As Integer = 9
    Private _DBInstallDate As Date = Nothing

    Private mEnc_Pw As String
    Private mLizFileName As String
    ''' <summary>
    ''' Minimum number of separated entries the decrypted text needs for a full license parse. Fewer
    ''' entries send LoadRegistrierung down the install-date branch instead.
    ''' </summary>
    Private mLizInfoLength As Integer
    ''' <summary>
    ''' Both values are indexes into the product's title array. mTestVersion is used while the trial
    ''' runs and mDemoVersion once the trial has expired.
    ''' </summary>
    Private mTestVersion As Integer
    Private mDemoVersion As Integer
    ''' <summary>
    ''' Added to the first product-key segment in GetProduktLizenzNumber to produce the product
    ''' number that is compared against aLizNr.
    ''' </summary>
    Private mLizFactor As Integer
    Private mLizenzNr(3) As String
    Private mProductTitel(3) As String
    ''' <summary>
    ''' Separator passed to Split on the decrypted text: "#" for key 0 and vbNewLine for all other
    ''' keys.
    ''' </summary>
    Private mTrenner As String = "#"

    ''' <summary>
    ''' Both are set in LoadRegistrierung before ControlDate reads aProdTitel, so ControlDate must
    ''' not be called before they are assigned.
    ''' </summary>
    Private aLizNr As Array = Nothing
    Private aProdTitel As Array = Nothing

    ''' <summary>
    ''' Validates the arguments, sets the product parameters and the file path, then loads the
    ''' license. Any exception is shown in a message box and not rethrown, which leaves mL partly
    ''' filled.
    ''' </summary>
    Sub New(Optional LizFilePath As String = "", Optional ProductKey As Integer = 0, Optional ShowMsg As Boolean = False, Optional DBInstallDate As Date = Nothing,
            Optional WithFileName As Boolean = False)
        '
        ' 0 für PLANER-Version 3.0, 3.1
        ' 1 für Artikel und Lager
        ' 2 für Hotel 1.1
        ' 3 für Hotel 2.0
        ' 4 für Gastro 3.8

        Dim i As Integer = 0               'Index für Suche nach Lizenz-Nr
        Dim arrLizNr As Array = Nothing    'Array mit den Lizenz-Nrn
        Dim arrProdTitel As Array = Nothing    'Array mit den Produkt-Nrn
        Dim cMessKeyWert = "Ihr übergebener ProductKey ist falsch." & vbNewLine & vbNewLine _
                        & "Derzeit zulässige Angaben sind" & vbNewLine _
                        & "0 = Planer 3.0, 3.1" & vbNewLine _
                        & "1 = Artikel & Lager" & vbNewLine _
                        & "2 =  Hotel 1.1" & vbNewLine _
                        & "3 = Hotel 2.0" & vbNewLine
        Dim cMessDate = "Ihr übergebenes Datum ist fehlerhaft, es ist entweder leer oder kein Datumswert."
        Dim s As String = ""

        Try

            _ProductKey = ProductKey
            _DBInstallDate = DBInstallDate

            ' An omitted Date parameter arrives as Nothing, which is DateTime.MinValue. It is
            ' replaced by today's date, so InstallDays starts at 0.
            If _DBInstallDate = Nothing Then
                _DBInstallDate = Now().Date
            End If

            ' Only keys 0 to 4 are accepted. Any other key leaves s non-empty, and the check below
            ' then aborts the constructor.
            Select Case ProductKey
                Case 0, 1, 2, 3, 4
                    'OK
                Case Else
                    s = cMessKeyWert
            End Select

            If IsDBNull(_DBInstallDate) Or Not IsDate(_DBInstallDate) Then
                s = cMessDate
            End If

            ' On invalid input the constructor shows a message, clears mL and returns before
            ' touching any file.
            If Len(s) > 0 Then
                MsgBox(s, vbCritical, "  Fehler beim Aufruf der externen Klasse  talbeZa  ")
                mL = Nothing
                Exit Sub
            End If

            _bAnzeigen = ShowMsg
            _LizFilePath = LizFilePath
            ' Ensures the folder path ends with a backslash. An empty path becomes "\", so the
            ' file is looked up at the root of the current drive.
            If Right(_LizFilePath, 1) <> "\" Then
                _LizFilePath = _LizFilePath & "\"
            End If

            ' Each key sets the multiplier, separator, password, file name, minimum entry count
            ' and trial/demo indexes that LoadRegistrierung relies on.
            Select Case ProductKey

                Case 0
                    mLizFactor = 12221
                    mTrenner = "#"
                    _ProduktID = "671722*"
                    mEnc_Pw = "<LIZENZ_PASSWORT_PLANER>"
                    mLizFileName = "pvp30.liz"
                    mLizInfoLength = 6
                    mTestVersion = 1
                    mDemoVersion = 0
                    ' Copies the first three entries of the chosen tables into mLizenzNr and
                    ' mProductTitel. LoadRegistrierung later selects its own tables by
                    ' _ProductKey, independent of this copy.
                    arrLizNr = CType(PVLizNummern(0), Array)
                    arrProdTitel = CType(PVProductTitel(0), Array)
                    For i = 0 To arrLizNr.Length - 1
                        mLizenzNr(i) = arrLizNr(i)
                        mProductTitel(i) = arrProdTitel(i)
                    Next

                Case 1
                    mLizFactor = 11057
                    mTrenner = vbNewLine
                    _ProduktID = "661871*"
                    mEnc_Pw = "<LIZENZ_PASSWORT_GASTRO37>"
                    mLizFileName = "pvgk37.liz"
                    mLizInfoLength = 9
                    mTestVersion = 2
                    mDemoVersion = 0
                    arrLizNr = CType(PVLizNummern(0), Array)
                    arrProdTitel = CType(PVProductTitel(0), Array)
                    For i = 0 To arrLizNr.Length - 1
                        mLizenzNr(i) = arrLizNr(i)
                        mProductTitel(i) = arrProdTitel(i)
                    Next

                Case 2
                    ' The string literal is converted implicitly to Integer on assignment.
                    mLizFactor = "12321"
                    mTrenner = vbNewLine
                    _ProduktID = "782822*"
                    mEnc_Pw = "<LIZENZ_PASSWORT_HOTEL>"
                    mLizFileName = "pvhotel11.liz"
                    mLizInfoLength = 10
                    mTestVersion = 1
                    mDemoVersion = 0
                    arrLizNr = CType(PVLizNummern(2), Array)
                    arrProdTitel = CType(PVProductTitel(2), Array)
                    For i = 0 To arrLizNr.Length - 1
                        mLizenzNr(i) = arrLizNr(i)
                        mProductTitel(i) = arrProdTitel(i)
                    Next

                Case 3
                    mLizFactor = "98521"
                    mTrenner = vbNewLine
                    _ProduktID = "782832*"
                    mEnc_Pw = "<LIZENZ_PASSWORT_HOTEL>"
                    mLizFileName = "pvph20.liz"
                    mLizInfoLength = 12
                    mTestVersion = 1
                    mDemoVersion = 0
                    arrLizNr = CType(PVLizNummern(2), Array)
                    arrProdTitel = CType(PVProductTitel(2), Array)
                    For i = 0 To arrLizNr.Length - 1
                        mLizenzNr(i) = arrLizNr(i)
                        mProductTitel(i) = arrProdTitel(i)
                    Next

                Case 4
                    mLizFactor = 12058
                    mTrenner = vbNewLine
                    _ProduktID = "662801*"
                    mEnc_Pw = "<LIZENZ_PASSWORT_GASTRO38>"
                    mLizFileName = "pvgk38.liz"
                    mLizInfoLength = 9
                    mTestVersion = 2
                    mDemoVersion = 0
                    arrLizNr = CType(PVLizNummern(0), Array)
                    arrProdTitel = CType(PVProductTitel(0), Array)
                    For i = 0 To arrLizNr.Length - 1
                        mLizenzNr(i) = arrLizNr(i)
                        mProductTitel(i) = arrProdTitel(i)
                    Next

                Case Else
                    MsgBox("Diese Parameterangabe für den Produkt-Key ist leider falsch." & vbNewLine & vbNewLine _
                        & "Derzeit zulässige Angaben sind" & vbNewLine _
                        & "0 = Planer 3.0, 3.1" & vbNewLine _
                        & "1 = Artikel & Lager" & vbNewLine _
                        & "2 =  Hotel 1.1" & vbNewLine _
                        & "3 = Hotel 2.0" & vbNewLine)

            End Select

            ' Example: "D:\App" with key 0 becomes "D:\App\pvp30.liz". With WithFileName True, the
            ' backslash appended above is removed again, so the argument is treated as the file
            ' path itself.
            If Not (WithFileName) Then
                _LizFilePath = _LizFilePath & mLizFileName
            Else
                If Right(_LizFilePath, 1) = "\" Then
                    _LizFilePath = Mid(_LizFilePath, 1, Len(_LizFilePath) - 1)
                End If
            End If

            LoadRegistrierung()

        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Either creates a new license file holding the install date or decrypts the existing one. It
    ''' splits the text by mTrenner and fills mL from the entries. Any exception marks mL as Demo.
    ''' </summary>
    Private Sub LoadRegistrierung()

        Dim LANGER_NAME As String = ""
        Dim lLizenz As Long = 0

        Try
            ' Encryption and decryption must use the same algorithm and password. Files written
            ' here with one setting cannot be read back under another.
            mEncoder = New Encoder()
            mEncoder.HighEncryption = True
            mEncoder.Algorithm = AlgorithmEnum.RC2_P1 ' use Encoder RC2 Algorithm Phase I

            ' Dir returns an empty string when no file matches the path, which means this is a
            ' first run.
            If Dir(_LizFilePath) = "" Then

                ' ProduktKey = 0 : Planer
                '            = 1 : Artikel und Lager
                '            = 2 : Hotel 1.1
                '            = 3 : Hotel 2.0
                '            = 4 : Gastro 3.8

                If _ProductKey = 0 Then

                    ' Anwendung von DB-Installations-Datum ausgehend
                    With mL
                        ' With no license file the program runs as a demo. Its trial state is
                        ' derived only from the DB install date.
                        .LizenzFileExist = False
                        .Demo = True
                        .Product = mDemoVersion
                        ' DateDiff with "d" counts the day boundaries between the install date and
                        ' now. With the default install date of today this gives 0.
                        .InstallDays = DateDiff("d", _DBInstallDate, Now) ' hier wäre ggf. das DB-Erstell-Datum z. B. Now() zu übergeben
                        ' aProdTitel has to be assigned here because ControlDate reads it to set
                        ' ProductTitel.
                        aProdTitel = CType(PVProductTitel(_ProductKey), Array)
                        ControlDate()
                    End With

                    ' The install date is written as one encrypted line. On the next run it
                    ' decrypts to a single entry, which is below mLizInfoLength and so goes
                    ' through the install-date branch.
                    szTxtEncrypt = Format(_DBInstallDate.Date, "dd.MM.yyyy")

                    Dim writer As New StreamWriter(_LizFilePath, False, Encoding.Default)
                    writer.WriteLine(mEncoder.EncryptA(mEnc_Pw, szTxtEncrypt))
                    writer.Close()

                ElseIf _ProductKey = 2 Or _ProductKey = 3 Then
                    ' Hotel 1.1 oder 2.0

                    Dim szUserPath As String = Environ("USERPROFILE")

                    ' The Hotel keys write the plain date to a temporary desktop file first.
                    ' EncryptFile then encrypts that file into the license path, and the temporary
                    ' file is deleted.
                    Dim szHotelTmpFile As String = szUserPath & "\Desktop\pvhoteltmp.txt"
                    Dim writer As New StreamWriter(szHotelTmpFile, False, Encoding.Default)
                    writer.Write(Format(_DBInstallDate.Date, "dd.MM.yyyy"))
                    writer.Close()

                    ' Keys 1 and 4 match neither branch, so no file is written and mL is not
                    ' changed here.
                    mEncoder.EncryptFile(mEnc_Pw, szHotelTmpFile, _LizFilePath)
                    Kill(szHotelTmpFile)

                End If

            Else

                Select Case _ProductKey

                    Case 2, 3

                        Dim Reader As StreamReader
                        Dim ZeileTxt As String = ""
                        Dim FileIsDecrypt As Boolean = False
                        Try
                            Dim szUserPath As String = Environ("USERPROFILE")

                            If _ProductKey = 2 Then
                                szTxtDecrypt = szUserPath & "\Desktop\pvhotel11.txt"
                            ElseIf _ProductKey = 3 Then
                                szTxtDecrypt = szUserPath & "\Desktop\pvhotel20.txt"
                            End If

                            ' The license is decrypted into a desktop text file, read back line by
                            ' line, and that file is deleted afterwards.
                            FileIsDecrypt = mEncoder.DecryptFile(mEnc_Pw, _LizFilePath, szTxtDecrypt)

                            Reader = New StreamReader(szTxtDecrypt, Encoding.Default)

                            Do While Reader.Peek >= 0
                                ' Every line is re-terminated with vbNewLine, so splitting on
                                ' vbNewLine later yields a trailing empty entry. A one-line date
                                ' file therefore gives two entries.
                                ZeileTxt = ZeileTxt & Reader.ReadLine() & vbNewLine
                            Loop

                            Reader.Close()
                            Kill(szTxtDecrypt)

                            ' From here on szTxtDecrypt holds the decrypted text instead of the
                            ' temporary path.
                            szTxtDecrypt = ZeileTxt

                        Catch ex As Exception
                            ' If decryption fails, szTxtDecrypt still holds the temporary path. It
                            ' splits to one entry that is not a date, so mL stays in demo.
                            MsgBox("Probleme beim Entschlüsseln der Lizenz-Datei. " & vbNewLine & "Die Lizenz-Datei ist nicht korrekt.Bitte setzen Sie sich mit Ihrem System-Administrator in Verbindung. " & vbNewLine & vbNewLine & "Das Programm läuft vorerst als Demo-Version weiter.")
                        End Try

                    Case 0    '  PLANER 3.0, 3.1
                        ' nicht aufteilbare Lizenzdatei

                        Dim reader As New StreamReader(_LizFilePath, Encoding.Default)
                        ' Only the first line is read, because the Planer file is one encrypted
                        ' line with "#"-separated fields.
                        szTxtEncrypt = reader.ReadLine
                        reader.Close()

                        Try
                            ' If decryption throws, szTxtDecrypt keeps its earlier value, Nothing
                            ' on first use. Split then returns one empty entry, which is not a
                            ' date, so mL stays in demo.
                            szTxtDecrypt = mEncoder.DecryptA(mEnc_Pw, szTxtEncrypt)
                        Catch ex As Exception
                            If _bAnzeigen Then
                                MsgBox(cMess4)
                            End If
                        End Try

                    Case 1, 4

                        Dim ZeileTxt As String = ""
                        Dim FileIsDecrypt As Boolean = False
                        Dim sTmpFile As String = ""
                        szTxtDecrypt = ""

                        Dim szUserPath As String = Environ("USERPROFILE")

                        ' Keys 1 and 4 share the same temporary file name. Here a decryption
                        ' failure is not caught locally and ends in the outer handler.
                        sTmpFile = szUserPath & "\Desktop\pvgk37.txt"

                        FileIsDecrypt = mEncoder.DecryptFile(mEnc_Pw, _LizFilePath, sTmpFile)

                        Dim reader As New StreamReader(sTmpFile, Encoding.Default)
                        Do While reader.Peek >= 0
                            ZeileTxt = ZeileTxt & reader.ReadLine() & vbNewLine
                        Loop
                        reader.Close()
                        Kill(sTmpFile)

                        szTxtDecrypt = ZeileTxt

                End Select


                ' The tables are chosen by _ProductKey, so key 3 gets the four-entry Hotel 2.0
                ' lists and key 4 gets the Gastro 3.8 lists.
                aLizNr = CType(PVLizNummern(_ProductKey), Array)
                aProdTitel = CType(PVProductTitel(_ProductKey), Array)
                Dim arrLizenz() As String       'Array mit all den Einträgen
                arrLizenz = Split(szTxtDecrypt, mTrenner)
                Dim Produkt As String

                With mL

                    ' Starts from "no file, demo". Only a recognised product number or name clears
                    ' Demo later.
                    .LizenzFileExist = False
                    .Demo = True
                    Dim iCountLizenz As Integer = arrLizenz.Length 'Anzahl der Einträge in der Lizenzdatei

                    ' Enough entries means a full license. Fewer entries means the file holds only
                    ' an install date.
                    If iCountLizenz >= mLizInfoLength Then

                        Select Case _ProductKey

                            Case 0    '  PLANER 3.0, 3.1

                                .LizenzFileExist = True
                                ' CType to Long throws on non-numeric text. The outer handler then
                                ' sets Demo, while LizenzFileExist keeps the True set just above.
                                .LizenzNumber = CType(arrLizenz(0), Long)
                                .InstallNumber = CType(arrLizenz(1), Long)
                                .ProductKey = arrLizenz(2)
                                .Inhaber = arrLizenz(3)
                                .PLZ = arrLizenz(4)
                                .Ort = arrLizenz(5)
                                .Demo = False
                                .Product = 0
                                .ProductTitel = "????"

                                ' The product number is derived from the ProductKey field and
                                ' mLizFactor. It is "DEMO" when the key cannot be parsed, and that
                                ' value matches none of the cases below.
                                Produkt = GetProduktLizenzNumber(.LizenzNumber, .ProductKey)  ' Produkt-Lizenz-Nr
                                Select Case Produkt

                                    ' The nested Select maps the matching number to the title at
                                    ' the same index.
                                    Case aLizNr(0).ToString, aLizNr(1).ToString, aLizNr(2).ToString

                                        .Product = CType(Produkt, Long)

                                        Select Case Produkt

                                            Case aLizNr(0).ToString
                                                .ProductTitel = aProdTitel(0)
                                            Case aLizNr(1).ToString
                                                .ProductTitel = aProdTitel(1)
                                            Case aLizNr(2).ToString
                                                .ProductTitel = aProdTitel(2)

                                        End Select

                                    Case Else
                                        .Product = 0
                                        .Demo = True
                                        ' Example for key 0: mTestVersion is 1, so the title
                                        ' becomes "Pro-Version (Einzelplatz) DEMO".
                                        .ProductTitel = (aProdTitel(mTestVersion) & " DEMO")

                                End Select

                            ' Gastro files hold "Key=Value" lines at fixed positions. Entries 1–4
                            ' and 6–8 are read here, and any section markers are handled by
                            ' GKModule.
                            Case 1, 4

                                ' Positionswerte aus Lizenz -Datei
                                Dim LizArr() As String

                                ' Split cuts at every "=", so only the text between the first and
                                ' second "=" is taken. A value that itself contains "=" is
                                ' shortened.
                                LizArr = Split(arrLizenz(6), "=")
                                If LizArr.Length > 1 Then
                                    If IsNumeric(LizArr(1)) Then
                                        .LizenzNumber = CType(LizArr(1), Long)
                                    End If
                                End If

                                LizArr = Split(arrLizenz(7), "=")
                                If LizArr.Length > 1 Then
                                    If IsNumeric(LizArr(1)) Then
                                        .InstallNumber = CType(LizArr(1), Long)
                                    End If
                                End If

                                LizArr = Split(arrLizenz(8), "=")
                                If LizArr.Length > 1 Then
                                    .ProductKey = LizArr(1)
                                End If

                                LizArr = Split(arrLizenz(1), "=")
                                If LizArr.Length > 1 Then
                                    .Inhaber = LizArr(1)
                                End If
                                LizArr = Split(arrLizenz(3), "=")
                                If LizArr.Length > 1 Then
                                    .Ort = LizArr(1)
                                End If
                                LizArr = Split(arrLizenz(2), "=")
                                If LizArr.Length > 1 Then
                                    .Strasse = LizArr(1)
                                End If

                                LizArr = Split(arrLizenz(4), "=")
                                If LizArr.Length > 1 Then
                                    LANGER_NAME = LizArr(1)
                                End If

                                ' Scans all entries for module sections independently of the fixed
                                ' positions read above.
                                GKModule(arrLizenz)

                                .LizenzFileExist = True


                                Produkt = GetProduktLizenzNumber(.LizenzNumber, .ProductKey)  ' Produkt-Lizenz-Nr

                                Select Case Produkt

                                    Case aLizNr(0).ToString, aLizNr(1).ToString, aLizNr(2).ToString

                                        .Demo = False
                                        .Product = CType(Produkt, Long)

                                        Select Case Produkt

                                            Case aLizNr(0).ToString
                                                .ProductTitel = aProdTitel(0)
                                            Case aLizNr(1).ToString
                                                .ProductTitel = aProdTitel(1)
                                            Case aLizNr(2).ToString
                                                .ProductTitel = aProdTitel(2)
                                        End Select

                                    Case Else
                                        .Product = 0
                                        .Demo = True
                                        .ProductTitel = (aProdTitel(mTestVersion) & " DEMO")

                                End Select

                            ' Hotel 1.1 reads the same fixed positions as Gastro, but the product
                            ' comes from the long name in entry 4, not from
                            ' GetProduktLizenzNumber.
                            Case 2

                                .LizenzFileExist = True

                                Dim iAnzZeilen As Integer = arrLizenz.Length

                                If iAnzZeilen > 2 Then

                                    Dim LizArr() As String

                                    LizArr = Split(arrLizenz(6), "=")
                                    If LizArr.Length > 1 Then
                                        If IsNumeric(LizArr(1)) Then
                                            .LizenzNumber = CType(LizArr(1), Long)
                                        End If
                                    End If

                                    LizArr = Split(arrLizenz(7), "=")
                                    If LizArr.Length > 1 Then
                                        If IsNumeric(LizArr(1)) Then
                                            .InstallNumber = CType(LizArr(1), Long)
                                        End If
                                    End If

                                    LizArr = Split(arrLizenz(8), "=")
                                    If LizArr.Length > 1 Then
                                        .ProductKey = LizArr(1)
                                    End If

                                    LizArr = Split(arrLizenz(1), "=")
                                    If LizArr.Length > 1 Then
                                        .Inhaber = LizArr(1)
                                    End If
                                    LizArr = Split(arrLizenz(3), "=")
                                    If LizArr.Length > 1 Then
                                        .Ort = LizArr(1)
                                    End If
                                    LizArr = Split(arrLizenz(2), "=")
                                    If LizArr.Length > 1 Then
                                        .Strasse = LizArr(1)
                                    End If

                                    LizArr = Split(arrLizenz(4), "=")
                                    If LizArr.Length > 1 Then
                                        LANGER_NAME = LizArr(1)
                                    End If

                                    Select Case LANGER_NAME

                                        ' Names can select only index 1 or 2. Any other name falls
                                        ' back to mTestVersion, which is 1 for key 2.
                                        Case "Hotel_1.1_Einzelplatz", "Hotel_1.1_PRO" : lLizenz = 1
                                        Case "Hotel_1.1_Netzwerk", "Hotel_1.1_NET" : lLizenz = 2
                                        Case Else : lLizenz = mTestVersion

                                    End Select

                                    ' Product and title are taken from the same index, so they
                                    ' always belong together.
                                    .Product = aLizNr(lLizenz)
                                    .ProductTitel = aProdTitel(lLizenz)

                                    Select Case .Product

                                        Case aLizNr(0).ToString, aLizNr(1).ToString, aLizNr(2).ToString

                                            .Demo = False

                                        Case Else
                                            .Demo = True

                                    End Select

                                End If

                            ' Hotel 2.0 adds a control date at entry 10. The minimum length of 12
                            ' guarantees that this index exists.
                            Case 3

                                .LizenzFileExist = True

                                Dim iAnzZeilen As Integer = arrLizenz.Length

                                If iAnzZeilen > 2 Then

                                    Dim LizArr() As String
                                    LizArr = Split(arrLizenz(6), "=")
                                    If LizArr.Length > 1 Then
                                        If IsNumeric(LizArr(1)) Then
                                            .LizenzNumber = CType(LizArr(1), Long)
                                        End If
                                    End If

                                    LizArr = Split(arrLizenz(7), "=")
                                    If LizArr.Length > 1 Then
                                        If IsNumeric(LizArr(1)) Then
                                            .InstallNumber = CType(LizArr(1), Long)
                                        End If
                                    End If

                                    LizArr = Split(arrLizenz(8), "=")
                                    If LizArr.Length > 1 Then
                                        .ProductKey = LizArr(1)
                                    End If

                                    LizArr = Split(arrLizenz(1), "=")
                                    If LizArr.Length > 1 Then
                                        .Inhaber = LizArr(1)
                                    End If
                                    LizArr = Split(arrLizenz(3), "=")
                                    If LizArr.Length > 1 Then
                                        .Ort = LizArr(1)
                                    End If
                                    LizArr = Split(arrLizenz(2), "=")
                                    If LizArr.Length > 1 Then
                                        .Strasse = LizArr(1)
                                    End If

                                    LizArr = Split(arrLizenz(4), "=")
                                    If LizArr.Length > 1 Then
                                        LANGER_NAME = LizArr(1)
                                    End If

                                    ' Neue ControlDate - Funktion:
                                    ' Wert für Steuerelement aufnehmen -> z. B. Programm läuft am ... ab
                                    ' 
                                    LizArr = Split(arrLizenz(10), "=")
                                    ' CType parses the date with the current culture. Text that is
                                    ' not a date throws into the outer handler.
                                    If LizArr.Length > 1 Then
                                        .LizenzControlDate = CType(LizArr(1), Date)
                                    End If

                                    Select Case LANGER_NAME

                                        ' Each of the four names maps to the index of its product
                                        ' in the Hotel 2.0 tables. Unknown names fall back to
                                        ' mTestVersion.
                                        Case "Hotel_2.0_Basic", "Hotel_2.0_BASIC" : lLizenz = 0
                                        Case "Hotel_2.0_Einzelplatz", "Hotel_2.0_PRO" : lLizenz = 1
                                        Case "Hotel_2.0_Netzwerk", "Hotel_2.0_NET" : lLizenz = 2
                                        Case "Hotel_2.0_Pension", "Hotel_2.0_PENSION" : lLizenz = 3
                                        Case Else : lLizenz = mTestVersion

                                    End Select

                                    .Product = aLizNr(lLizenz)
                                    .ProductTitel = aProdTitel(lLizenz)

                                    ' Product is copied into a Long before the number comparisons
                                    ' below.
                                    Dim xLizenz As Long = .Product

                                    ' auswerten
                                    Select Case xLizenz

                                        Case aLizNr(0).ToString, aLizNr(1).ToString, aLizNr(2).ToString

                                            .Demo = False

                                        Case Else
                                            .Demo = True

                                    End Select

                                End If

                        End Select

                    Else

                        ' One entry is the Planer date line. Two entries are a date line followed
                        ' by the trailing empty entry from the line-joining loops.
                        Select Case iCountLizenz
                            Case 1, 2

                                ' Testzeitraum auf .. Tage stellen

                                Dim ersterTagDBInstall, InstalledDiffDay, istTagDBInstall As Integer
                                ersterTagDBInstall = 0
                                ' Days since the install date passed by the caller, used as a
                                ' lower bound for the trial age.
                                istTagDBInstall = DateDiff("d", _DBInstallDate, Now)

                                InstalledDiffDay = 0
                                If IsDate(arrLizenz(0)) Then
                                    ' The larger of the two ages wins. Example: file date 10 days
                                    ' ago and DB date 3 days ago give InstallDays = 10, so a newer
                                    ' DB date cannot restart the trial.
                                    InstalledDiffDay = DateDiff("d", CType(arrLizenz(0), Date), Now)
                                    If InstalledDiffDay >= istTagDBInstall Then
                                        .InstallDays = InstalledDiffDay
                                    Else
                                        .InstallDays = istTagDBInstall
                                    End If
                                    ControlDate()
                                End If

                            ' Any other count that is below mLizInfoLength is a file whose layout
                            ' cannot be matched. mL keeps the demo defaults set above.
                            Case Else

                                ' Lizenzdatei kann nicht sinnvoll zugeordnet werden
                                If _bAnzeigen Then
                                    MsgBox("Ihre Lizenz-Datei hat einen unbekannten Inhalt. " & vbNewLine & vbNewLine & _
                                           "Bitte überprüfen Sie, ob Sie die gelieferte Lizenz-Datei auch an diesem PC in den Programmpfad eingespielt haben." & vbNewLine & vbNewLine & _
                                           "Das Programm läuft vorerst als Free-Version weiter.")
                                End If

                        End Select

                    End If

                End With

            End If

        Catch ex As Exception
            ' Any failure while reading or parsing ends here. The license is then treated as a
            ' demo, and the details are shown only when messages are enabled.
            If _bAnzeigen Then
                MsgBox("Es kann nicht auf die Registrierung zugegriffen werden. " & vbNewLine & vbNewLine & _
                       "Das Programm läuft derzeit als Demo-Version weiter." & vbNewLine & vbNewLine & ex.ToString)
            End If
            Debug.WriteLine(ex.ToString)
            mL.Demo = True
        End Try

    End Sub

    ''' <summary>
    ''' Reads optional module switches from a Gastro license. Each recognised section marker is
    ''' followed by one "Key=Value" entry in the next position.
    ''' </summary>
    Private Sub GKModule(arrLizenz As String())
        '
        Dim ModulWertPos As Integer = -1

        Try

            With mL

                For i = 0 To arrLizenz.Length - 1
                    Debug.Print(i & " : " & arrLizenz(i))
                    ' Markers must match exactly, including case and brackets. Entries are
                    ' compared whole.
                    Select Case arrLizenz(i)
                        Case "[PDA]"
                            ' A marker in the last position makes i + 1 step past the array. The
                            ' exception ends the scan and shows a message.
                            ModulWertPos = i + 1
                            Dim arr() As String = Split(arrLizenz(ModulWertPos), "=")
                            If arr.Length > 1 Then
                                ' The text after "=" is assigned as read, with no numeric check
                                ' here.
                                If arr(0) = "MaxAnzahl" Then .AnzahlPDALizenzen = arr(1)
                            End If
                        Case "[A&L]"
                            ModulWertPos = i + 1
                            Dim arr() As String = Split(arrLizenz(ModulWertPos), "=")
                            If arr.Length > 1 Then
                                ' Only the key name is checked. Any value after "Freischaltung="
                                ' enables the module.
                                If arr(0) = "Freischaltung" Then .ArtikelLager = True
                            End If
                    End Select
                Next

            End With

        Catch ex As Exception
            MsgBox(" ! ! ! talbeZa.GKModule " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Turns mL.InstallDays into a trial state. It expects mL.InstallDays, aProdTitel and the
    ''' mTestVersion/mDemoVersion indexes to be set beforehand.
    ''' </summary>
    Private Sub ControlDate()
        '
        Dim s As String = ""
        ' A local copy of InstallDays, read once, so that the range tests below all use the same
        ' value.
        Dim InstallDays As Integer = mL.InstallDays

        Try

            With mL

                ' Testzeitraum 30 Tage
                .Demo = True

                ' Inside the 30-day window the trial product is used. Example: 25 days gives the
                ' warning "läuft in 5 Tagen ab", because the warning appears only from day 24 to
                ' day 29.
                If InstallDays >= 0 And InstallDays < 30 Then
                    ' Aktuelle Programmversion
                    If InstallDays > 23 Then
                        MsgBox("Der Testzeitraum für dieses Produkt läuft in  " & (30 - InstallDays) & "  Tagen ab !", vbCritical, cMess0)
                    End If
                    mL.Product = mTestVersion
                    mL.ProductTitel = CType(aProdTitel(mTestVersion), String)

                Else
                    ' Fehler
                    If InstallDays < 0 Then  ' Datum liegt in der Zukunft
                        ' A negative age means the install date lies in the future. The method
                        ' returns without changing Product or ProductTitel.
                        If _bAnzeigen Then MsgBox("Das Installations-Datum dieses Programmes liegt in der Zukunft." & vbNewLine & vbNewLine & "Überprüfen Sie das eingestellte Datum am Rechner." & vbNewLine & vbNewLine & "Das Programm wird beendet.", vbCritical, cMess0)
                        Exit Sub
                    ElseIf InstallDays > 30 Then
                        ' Demo-Version
                        mL.Product = mDemoVersion
                        ' After the trial the product drops to mDemoVersion, which is 0 for all
                        ' keys, and so to the first title of the table.
                        mL.ProductTitel = CType(aProdTitel(mDemoVersion), String)
                        .Demo = True
                        If _bAnzeigen Then MsgBox(cMess3)
                        s = s & "Das Programm wurde erstmals am " & CType(_DBInstallDate, String) & " installiert. "
                        s = s & cMess3 & vbNewLine & vbNewLine & mess2
                        If _bAnzeigen Then MsgBox(s, vbCritical, cMess0)
                    End If
                End If

            End With

        Catch ex As Exception
            MsgBox(" ! ! ! talbeZa.ControlDate " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Derives a product number from a dash-separated hexadecimal key. Only the first segment and
    ''' mLizFactor determine the result, and "DEMO" is returned on any parsing failure.
    ''' </summary>
    Private Function GetProduktLizenzNumber(nInstallNr As Long, szProduktKey As String) As String

        Dim szResult As String
        Dim lNum1, lNum2, lNum3, lNum4, lNum5, lNum6 As Long
        Dim i1, i2, i3, i4, i5, i6 As String

        Try      ' szProduktKey mit Teile lNum(1), lNum(2), ..., lNum(6) auftrennen in Hex -> 
            ' The key needs at least six segments. With fewer, an index error occurs and the
            ' result is "DEMO".
            Dim lNum() As String = szProduktKey.Split("-")

            ' String - Hex in eine DEZIMAL -ZAHL umwandeln
            i1 = lNum(0)
            i2 = lNum(1)
            i3 = lNum(2)
            i4 = lNum(3)
            i5 = lNum(4)
            i6 = lNum(5)

            ' An invalid hex segment makes BaseConvert return "Error". CType then throws, and the
            ' result becomes "DEMO".
            lNum1 = CType(BaseConvert(i1, 16, 10), Long)
            lNum2 = CType(BaseConvert(i2, 16, 10), Long)
            lNum3 = CType(BaseConvert(i3, 16, 10), Long)
            lNum4 = CType(BaseConvert(i4, 16, 10), Long)
            lNum5 = CType(BaseConvert(i5, 16, 10), Long)
            lNum6 = CType(BaseConvert(i6, 16, 10), Long)

            ' Example: first segment "1F" is 31, and with key 0's factor 12221 the result is
            ' "12252".
            szResult = CType(lNum1 + mLizFactor, String)

        Catch ex As Exception
            szResult = "DEMO"
        End Try

        Return szResult

    End Function

    ''' <summary>
    ''' Converts a digit string between bases by first building its value as a Double. It returns
    ''' "Error" on empty input, an out-of-range base or any invalid digit.
    ''' </summary>
    Private Function BaseConvert(ByVal NumIn As String, ByVal BaseIn As Byte, ByVal BaseOut As Byte) As String
        ' Purpose  : Converts a number from any base to any base.
        ' Inputs   : NumIn  = Number to convert
        '            BaseIn = Base to convert from (2 to 36)
        '            BaseOut= Base to convert to (1 to 36)
        ' Outputs  : Converted number
        ' Notes    : Number may be of any size. Minus numbers not currently
        '             supported.

        Dim ResultX, t, dRest As Double
        Dim dMemory, sMemory As String
        Dim Add, i, NumLen As Integer


        Try


            BaseConvert = ""

            ' Validation happens before any parsing, so an empty string or an unsupported base
            ' never reaches the loops.
            If NumIn = "" Or _
              BaseIn < 2 Or BaseIn > 36 Or _
              BaseOut < 1 Or BaseOut > 36 Then
                BaseConvert = "Error"
                Exit Function
            End If

            ' Put all values into 1 block to speed execution
            sMemory = UCase(NumIn)
            ' NumLen counts down, so each digit is weighted by BaseIn raised to its position from
            ' the right.
            NumLen = Len(sMemory)
            For i = 1 To Len(sMemory)
                NumLen = NumLen - 1
                dMemory = Mid$(sMemory, i, 1)
                Add = 0
                ' Letters A–Z map to 10–35 and digits go through Val. Any other character returns
                ' "Error". Because of UCase above, lower-case letters are accepted as well.
                If Asc(dMemory) > 64 And Asc(dMemory) < 91 Then Add = Asc(dMemory) - 55
                If Add = 0 Then
                    If Asc(dMemory) < 48 Or Asc(dMemory) > 57 Then
                        BaseConvert = "Error"
                        Exit Function
                    Else
                        Add = Val(dMemory)
                    End If
                End If
                ' A digit at or above the input base is rejected. For example, "G" in base 16 has
                ' value 16 and fails here.
                If Add < 0 Or Add > BaseIn - 1 Then
                    BaseConvert = "Error"
                    Exit Function
                End If
                ' ResultX is a Double, so the result is exact only while the value stays at or
                ' below 2^53.
                ResultX = ResultX + Add * (BaseIn ^ NumLen)
            Next i

            ' Convert to desired base
            Do
                ' Work out if this is a valid character in this base
                t = BaseOut
                ' dRest is the remainder modulo the output base. Example: "1F" from 16 to 10 gives
                ' 31, then remainder 1 and remainder 3, which read as "31".
                dRest = ResultX - Int(ResultX / t) * t
                ResultX = (ResultX - dRest) / BaseOut
                If dRest >= 10 Then
                    dMemory = Chr(CInt(dRest + 55))
                Else
                    ' Str puts a leading space before non-negative numbers, and Right$ strips that
                    ' space.
                    dMemory = Right$(Str(dRest), Len(Str(dRest)) - 1)
                End If
                ' Build output string
                BaseConvert = dMemory & BaseConvert
                'Loop while there's still something to convert
            Loop While ResultX > 0

        Catch ex As Exception
            ' A conversion failure asks whether to show the details and then returns "Error" like
            ' the other failure paths.
            If MsgBox("AusnahmeFehler BaseConvert", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                MsgBox(ex.ToString)
            End If
            BaseConvert = "Error"
        End Try

    End Function
End Class
