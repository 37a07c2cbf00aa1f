Imports System.Runtime.InteropServices

''' <summary>
''' Allgemeine Informationen, sowie Lizenizierung
''' </summary>
<Guid("E692347E-2C41-4AD1-AD3A-781EC7D8AFD3"), _
  ClassInterface(ClassInterfaceType.AutoDual), _
  ProgId("WMMain.c_wmUser")> _
Public Class c_wmUser

#Region "Member"
    ''' <summary>Dateiname von wmUser soll nicht veränderbar sein</summary>
    Const WMUSER_DEFAULT_FILENAME = "user.dat"

    ''' <summary>String, der bedeutet, dass keine Lizenz vergeben ist.</summary>
    Const WMUSER_EMPTYLICENCE = "-"

    ''' <summary>Notwendig bei der Erzeugung einer neuen leeren Datei</summary>
    Const DEFAULT_HEADER1 = "AlveNo Holz·Bau·Software                      Bemessung Holzbau"
    Const DEFAULT_HEADER2 = "support@timber-design.example                    www.timber-design.example"

    'Wenn die Daten beim Lesen als unkorrekt erkannt werden, sollten die Kopfzeilen diesen Umstand erkennen lassen
    ''' <summary>Um den Fehler beim Einlesen der Kopfzeilen festzustellen</summary>
    ''' <remarks>Wenn die Daten beim Lesen als unkorrekt erkannt werden, sollten die Kopfzeilen diesen Umstand erkennen lassen</remarks>
    Const DEFAULT_HEADER1_CORRUPT = DEFAULT_HEADER1
    ''' <summary>Um den Fehler beim Einlesen der Kopfzeilen festzustellen</summary>
    ''' <remarks>Wenn die Daten beim Lesen als unkorrekt erkannt werden, sollten die Kopfzeilen diesen Umstand erkennen lassen</remarks>
    Const DEFAULT_HEADER2_CORRUPT = "support@timber-design.example       - Kopfzeile beschädigt -        www.timber-design.example"

    ''' <summary>Diese Lizenz muss immer gültig sein</summary>
    Const DEFAULT_LICENCE = "AlveNo"


    ''' <summary>wo der Dateiname nach Benutzereinstellungen abzulegen ist (gilt für alle Anwendungen)</summary>
    Const DEFAULT_USERINI_FILENAME = "ben_user.ini"


    ''' <summary>Dateiname der Datei</summary>
    Dim p_fileName As String

    ''' <summary>Verzeichnis, in dem die Datei abgelegt ist</summary>
    Dim p_folderName As String

    ''' <summary>Kopfzeilen (die ersten beiden Zeilen)</summary>
    Dim p_headers() As String

    ''' <summary>LizenzDaten (in der dritten Zeile)</summary>
    Dim p_licence As String

    ''' <summary>eingelesene Daten</summary>
    Dim p_data() As String

    ''' <summary>Status, ob die Datei fehlerhaft ist, oder die Daten korrektur eingelesen wurden</summary>
    Dim p_status As Long
#End Region

#Region "Eigenschaften"
#Region "Dateiname"

    ''' <summary>Dateiname der Datei ändern</summary>
    Public Property filename() As String
        Get
            filename = IO.Path.Combine(p_folderName, p_fileName)
        End Get
        Set(ByVal Value As String)
            p_fileName = IO.Path.GetFileName(Value)
            p_folderName = IO.Path.GetDirectoryName(Value)

            p_status = readuserdat()
        End Set
    End Property
#End Region

#Region "filename_WithFolderNames"

    ''' <summary>Dateiname samt Pfad, ersetzt dabei alles bis auf das letzte Verzeichnis, das davor steht mit den aus Paths.user abzulesenden Namen</summary>
    ''' <value>Verzeichnisse bis auf das zuletzt, das durch WM-Namen ersetzt werden, als String</value>
    Public ReadOnly Property filename_WithFolderNames() As String
        Get
            filename_WithFolderNames = Basics.Paths.replacePathByDisplayNames(filename)
        End Get
    End Property

#End Region

#Region "ReplaceByKnownFolderNames"

    ''' <summary>Wenige verzeichnisnamen durch bekannte namen der Paths-Eigenschaften ersetzen</summary>
    ''' <param name="foldername">Verzeichnis</param>
    ''' <returns>Verzeichnisse, bekannter Verzeichnisse wurden durch Kürzel ersetzt.</returns>
    Public Function ReplaceByKnownFolderNames(ByVal foldername) As String
        '----------------------------------------------------------------//
        ReplaceByKnownFolderNames = Basics.Paths.replacePathByDisplayNames(foldername)
    End Function

#End Region


#End Region

#Region "defaultHeaders"
    ''' <summary>Allgemeine Kopfzeile</summary>
    ''' <value>Kopfzeilen, als String.
    '''   <para>Diese werden für leere Dateien als Default verwendet.</para>
    ''' </value>
    Public ReadOnly Property defaultHeaders As String()
        Get

            Dim returnValue(1) As String


            returnValue(0) = DEFAULT_HEADER1
            returnValue(1) = DEFAULT_HEADER2

            Return returnValue
        End Get
    End Property
#End Region

#Region "headers"

    ''' <summary>Kopfzeile, wie sie in der Datei steht.</summary>
    ''' <value>Kopfzeilen [0]=Haupttext, [1]=Kontaktdaten.</value>
    Public ReadOnly Property headers() As String()
        Get
            headers = p_headers
        End Get
    End Property
#End Region

#Region "licence"
    ''' <summary>Die Lizenz, wie sie in der Datei steht.</summary>
    ''' <remarks>Wird die Lizenz durch einen anderen User verändert so muss "readWmuserDat" ausgeführt werden, bzw. eine andere Datei geöffnet werden.</remarks>
    Public ReadOnly Property licence() As String
        Get
            licence = p_licence
        End Get
    End Property
#End Region

#Region "Status"

    ''' <summary>Status mit welchem die Datei gelesen wurde.
    ''' <code>
    '''   Status = 0 'Alles ok
    '''   Status = 1 'Datei nicht vorhanden
    '''   Status = 2 'Datei kein wmUser-Datei
    '''   Status = 3 'Datei ist beschädigt (Kopszeilenprüfsummenfehler)
    ''' </code>
    ''' </summary>
    Public ReadOnly Property Status() As Long
        Get
            Status = p_status
        End Get
    End Property

#End Region

    ''' <summary>Öffnet die Datei mit den Benutzereinstellungen und gibt den Dateinamen und Pfad zurück.</summary>
    Private Function wm_getUserfilename()
        Const DEFAULT_USERINI_SECTION = "settings"
        Const DEFAULT_KEY = "file"

        Dim folderName As String = Basics.Paths.AlveNoDirectory

        Dim wmIni As New c_wmINI
        wmIni.iniFileName = IO.Path.Combine(folderName, DEFAULT_USERINI_FILENAME)

        wm_getUserfilename = wmIni.getINI(DEFAULT_USERINI_SECTION, DEFAULT_KEY, "", True, False)

        If (IO.File.Exists(wm_getUserfilename) = False) Then
            wm_getUserfilename = folderName & "\default.wmuser"
        End If
    End Function


#Region "Schreiben"

    ''' <summary>Schreiben der Datei</summary>
    ''' <remarks>Die Daten aus "Header" (readOnly) und "Licence" (readWrite) werden in die benutzereigene Datei (=file) geschrieben.</remarks>
    Private Function writeUserDat(ByVal header1 As String, ByVal header2 As String, ByVal licence As String) As Boolean

        '------------------------------------------------//
        Dim f As Long


        Try
            'Datei öffnen
            f = FreeFile()
            FileOpen(f, filename, OpenMode.Random, OpenAccess.Write, OpenShare.LockWrite, -1)

            'Kopfzeilen =====================================================//
            'header1
            FilePutObject(f, header1, 1)

            FilePutObject(f, checksum_new(header1), 2)

            'header2
            FilePutObject(f, header2, 3)
            FilePutObject(f, checksum_new(header2), 4)

            'Lizenz =====================================================//
            FilePutObject(f, licence, 5)
            FilePutObject(f, checksum_new(licence), 6)

            'Datei schließen
            FileClose(f)

            Return True

        Catch ex As Exception
            Return False

        End Try

    End Function
#End Region

#Region "Lesen"

    ''' <summary>Lesen der Datei</summary>
    ''' <remarks>
    '''   <para>Die Daten aus "Header" (readOnly) und "Licence"(readWrite) werden in die benutzereigene Datei (=file) geschrieben.</para>
    '''   <para>Status = 0 'Alles ok</para>
    '''   <para>Status = 1 'Datei nicht vorhanden</para>
    '''   <para>Status = 2 'Datei kein wmUser-Datei</para>
    '''   <para>Status = 3 'Datei ist beschädigt (Kopszeilenprüfsummenfehler)</para>
    '''</remarks>
    Private Function readuserdat() As Long

        '================================================ //
        Dim f As Integer
        Dim fileOpened As Boolean
        Dim dummy As String


        Dim strData(2) As String
        Dim sglChecksumAdd(2) As Single 'gespeicherte alte Prüfsumme
        Dim sglChecksum(2) As Single 'berechnete alte Prüfsumme
        Dim intChecksum_Saved(2) As Integer 'checkum new
        Dim intChecksum_Read(2) As Integer 'checkum new

        Dim ok As Boolean

        Dim i As Integer

        Try

            readuserdat = 0

            'Defaultdaten
            ReDim p_headers(1)

            p_headers(0) = DEFAULT_HEADER1
            p_headers(1) = DEFAULT_HEADER2

            p_licence = DEFAULT_LICENCE

            'Datei auf Existenz prüfen
            If IO.File.Exists(filename) = False Then
                readuserdat = 1 'Datei nicht vorhanden
                Throw New IO.FileNotFoundException
            End If


            'Datei lesen
            f = FreeFile()
            fileOpened = False
            FileOpen(f, filename, OpenMode.Random, OpenAccess.Read, OpenShare.Shared, -1)
            fileOpened = True

            dummy = String.Empty
            FileGet(f, strData(0), 1, False)
            FileGet(f, sglChecksumAdd(0), 2)
            FileGet(f, intChecksum_Read(0), 2)

            'Nur testen ob es sich um eine wm-User-Datei handelt.
            FileGet(f, strData(1), 3, False)
            FileGet(f, sglChecksumAdd(1), 4)
            FileGet(f, intChecksum_Read(1), 4)

            'Nur testen ob es sich um eine wm-User-Datei handelt.
            FileGet(f, strData(2), 5, False)
            FileGet(f, sglChecksumAdd(2), 6)
            FileGet(f, intChecksum_Read(2), 6)

            FileClose(f)
            fileOpened = False

            'Fehler beim lesen der Datei erkennen ============= 
            If (strData(0) = "") Or (strData(2) = "") Then
                readuserdat = 2 'es ist keine wm_User-Datei
                Throw New IO.InvalidDataException
            End If

            'PrüfsummenChecksum vergleichen
            ok = True
            For i = 0 To 2 Step 1

                '1. Vergleich alte Pruefsumme
                sglChecksum(i) = checksum_old(strData(i))

                If sglChecksum(i) <> sglChecksumAdd(i) Then

                    '2. Vergleich 28.06.2007, Berechnung noch so
                    ok = False
                    intChecksum_Saved(i) = checksum_new(strData(i)) 'entsprechend voder16.07.2008
                    If intChecksum_Saved(i) = intChecksum_Read(i) Then
                        ok = True
                    End If

                    If ok = False Then Exit For
                End If
            Next i

            If ok = False Then
                'Datei wurde verändert
                readuserdat = 3 'Die Datei wurde geändert (ist nicht korrekt!)
                Throw New IO.InvalidDataException
            End If

            'Datei wurden fehlerfrei geöffnet ============= 
            p_headers(0) = strData(0)
            p_headers(1) = strData(1)
            p_licence = strData(2)

        Catch ex As Exception
            'Defaultdaten
            ReDim p_headers(1)

            p_headers(0) = DEFAULT_HEADER1
            p_headers(1) = DEFAULT_HEADER2_CORRUPT

            p_licence = WMUSER_EMPTYLICENCE

            Exit Function

        End Try

        'Datei abschließen ============= 
        If fileOpened Then
            FileClose(f)
            fileOpened = False
        End If

        readuserdat = -1

    End Function

#End Region

#Region "Checksum Vergleich"

    ''' <summary>Checksum berechnen (alter schwacher Algorithmus)</summary>
    ''' <remarks>
    '''  Dieser alte Algorithmus dient nur noch zur Kompatibilität mit alten wmuserdateien.
    '''</remarks>
    Private Function checksum_old(ByVal str As String) As Single
        'sum(Quadrat(Ascii)), Wurzel daraus

        'allgemeine variablen
        Dim i As Integer
        Dim s As Single


        Try

            'Prüfsumme berechnen ================================== //
            For i = 1 To Len(str)
                s = Math.Sqrt(s ^ 2 + Asc(Mid(str, i, 1)) ^ 2)
            Next i

            checksum_old = s

        Catch ex As Exception
            checksum_old = -1.0!

        End Try

    End Function


    ''' <summary>Checksum berechnen (neuer besserer Algorithmus)</summary>
    Private Function checksum_new(ByVal str As String) As Integer
        'allgemeine variablen
        Dim CHECK_BASIS As Integer
        Dim i As Integer
        Dim checksum_dummy As Integer
        Dim checksum As Integer

        'allgemeine prozeduren
        Try

            'Prüfsumme berechnen ================================== //

            CHECK_BASIS = 1000

            If str <> "" Then

                checksum = Asc(Mid(str, 1, 1)) Mod CHECK_BASIS

                For i = 2 To Len(str)
                    checksum_dummy = Asc(Mid(str, i, 1)) Mod CHECK_BASIS
                    checksum = ((checksum * 128) + checksum_dummy) Mod CHECK_BASIS
                Next i

            End If

            'neuen wert zurückgeben
            checksum_new = checksum

        Catch ex As Exception
            checksum_new = -1

        End Try

    End Function

#End Region

    Public ReadOnly Property logoPosition() As Integer()
        Get
            Return New Integer() {0, 1}
        End Get
    End Property

#Region "Default-folders windows 7+8"

    Public ReadOnly Property Folders_CommonDocuments As String
        Get
            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
        End Get
    End Property


    Public Property Folders_UserDocuments As String
        Get
            Return Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End Get
        Set(value As String)
        End Set
    End Property
#End Region

    ''' <summary>Angeben, ob User eigene Kopfzeilen definieren darf</summary>
    ''' <value>Kennzeichen, ob die Definition zulässig ist</value>
    Public ReadOnly Property allowUserDefinedHeaders(Optional ByVal appId = Nothing) As Boolean
        Get
            '----------------------------------------------------------------//


            Return False

        End Get
    End Property

#Region "benutzerverzeichnis eine datei hinzufügen"

    ''' <summary>benutzerverzeichnis eine datei hinzufügen</summary>
    ''' <returns>Fehlerfreies installieren der Datei</returns>
    Public Function installUserFile(ByVal sourceFileName As String) As Boolean

        '================================================//
        Dim wmFolder As String
        Dim destFileName As String


        wmFolder = Basics.Paths.AlveNoDirectory
        destFileName = System.IO.Path.GetFileName(sourceFileName)
        destFileName = IO.Path.Combine(wmFolder, destFileName)

        If LCase(sourceFileName) <> LCase(destFileName) Then

            System.IO.File.Copy(sourceFileName, destFileName, True)
        End If


        '' 2. Benutzerdatei ändern =================================== //
        Const DEFAULT_USERINI_SECTION = "settings"
        Const DEFAULT_KEY = "file"

        Dim wmIniObj As New c_wmINI With {.userIniFileName = IO.Path.Combine(wmFolder, DEFAULT_USERINI_FILENAME)}

        wmIniObj.writeINI(DEFAULT_USERINI_SECTION, DEFAULT_KEY, destFileName)

        '' 4. Funktion beendet =================================== //
        Return True

    End Function


#End Region

#Region "New"
    ''' <summary>Konstruktor verwendet den default-Projektdatei.</summary>
    Public Sub New()

        filename = wm_getUserfilename()

        ReDim p_headers(1)
        p_licence = WMUSER_EMPTYLICENCE

        p_status = readuserdat()
    End Sub

    ''' <summary>Konstruktor verwendet den angegebenen Dateinamen.</summary>
    Public Sub New(ByVal otherFileName As String)
        filename = otherFileName

        'Kopfzeilen der Datei
        ReDim p_headers(1)
        p_licence = WMUSER_EMPTYLICENCE

        p_status = readuserdat()
    End Sub
#End Region

End Class
