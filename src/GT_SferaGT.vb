' Manages one automation session with the InsERT COM library and exposes it to a Windows Forms
' host. SferaStart either logs a Navireo object in directly, or configures a GT object and
' launches one product object through it; it records which path was taken in _CzyNavireo and
' _RodzajProgramu. Every later method uses those two fields to pick the matching object reference:
' window show/hide/activate, subscription days, company name, operator and warehouse, and the
' manager getters. Most failures are caught and stored in OstatniKomunikatBledu, and are
' optionally shown through blad over the form passed at start. SferaStart must succeed (Inited
' True) before the window methods or ZamknijSfera act; ZamknijSfera ends and releases the product
' object and can also close the SQL connection kept at start.
Imports System
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient

''' <summary>
''' Klasa Sfera GT
''' </summary>
Public Class GT_SferaGT
    ''' <summary>
    ''' Product kind that every Select Case dispatch below branches on. It is written only on a
    ''' successful start, so after a failed start it keeps its previous value.
    ''' </summary>
    Private _RodzajProgramu As InsERT.ProduktEnum = Nothing
    ''' <summary>
    ''' True only after SferaStart returned True. SferaAppActivate, SetActiveWindowsSfera and
    ''' ZamknijSfera do nothing while it is False. ZamknijSfera resets it only if its branch
    ''' finishes without an exception, so a failing shutdown leaves it True. The getters do not
    ''' consult it.
    ''' </summary>
    Private Inited As Boolean = False
    ''' <summary>
    ''' SQL connection taken from the start parameters on success. ZamknijSfera hands it to
    ''' ZamknijSQL when asked to close the connection.
    ''' </summary>
    Private LMySQLConn As SqlClient.SqlConnection = Nothing
    ''' <summary>
    ''' Process id of the launched object, recorded at start. The window methods read
    ''' IdentyfikatorProcesu from the live object instead of this field.
    ''' </summary>
    Private LIdProcesu As Integer = 0
    ''' <summary>
    ''' Chooses between the Navireo reference and the GT product references in every dispatch. It is
    ''' first copied from the connection structure, then set again explicitly by whichever start
    ''' path succeeds.
    ''' </summary>
    Private _CzyNavireo As Boolean = False
    ''' <summary>
    ''' Copied from SferaStart so that later getters decide whether to show their error messages
    ''' with blad.
    ''' </summary>
    Private LPokazujKomunikaty As Boolean = False
    ''' <summary>
    ''' Host form from SferaStart. Later error paths pass it to MeTopMost before showing a message.
    ''' </summary>
    Private LMeForm As Form
    ''' <summary>
    ''' Text of the most recent failure. Most methods reset it to an empty string on success, so a
    ''' caller has to read it immediately after the call it is interested in.
    ''' </summary>
    Private _OstatniKomunikatBledu As String = ""

    ''' <summary>
    ''' Database version number; -1 means unknown. AbonamentLiczbaDni reads the subscription only
    ''' when this is at least 7200.
    ''' </summary>
    Private _WersjaGT As Integer = -1

    ''' <summary>
    ''' Factory object used only on the non-Navireo path. Its Uruchom call returns the product
    ''' object stored in one of the typed fields below.
    ''' </summary>
    Private LoGT As InsERT.GT = Nothing
    ''' <summary>
    ''' Product references: SferaStart fills at most one of these, matching the requested product.
    ''' All of them are set to Nothing when the start fails.
    ''' </summary>
    Private LoMELRATRA As InsERT.Subiekt = Nothing
    Private LoRGT As InsERT.Rewizor
    Private LoGGT As InsERT.Gratyfikant = Nothing
    Private LoGeGT As InsERT.Gestor = Nothing
    Private LoNav As InsERT.Navireo = Nothing

    ''' <summary>
    ''' These setters let callers replace the references directly. A replacement does not change
    ''' Inited, _CzyNavireo or _RodzajProgramu, so dispatch still follows the values from the last
    ''' successful start.
    ''' </summary>
    Public Property oGT As InsERT.GT
        Set(ByVal Value As InsERT.GT)
            LoGT = Value
        End Set
        Get
            Return LoGT
        End Get
    End Property

    Public Property oMELRATRA As InsERT.Subiekt
        Set(ByVal Value As InsERT.Subiekt)
            LoMELRATRA = Value
        End Set
        Get
            Return LoMELRATRA
        End Get
    End Property

    Public Property oRGT As InsERT.Rewizor
        Set(ByVal Value As InsERT.Rewizor)
            LoRGT = Value
        End Set
        Get
            Return LoRGT
        End Get
    End Property

    Public Property oGGT As InsERT.Gratyfikant
        Set(ByVal Value As InsERT.Gratyfikant)
            LoGGT = Value
        End Set
        Get
            Return LoGGT
        End Get
    End Property

    Public Property oGeGT As InsERT.Gestor
        Set(ByVal Value As InsERT.Gestor)
            LoGeGT = Value
        End Set
        Get
            Return LoGeGT
        End Get
    End Property

    Public Property oNav As InsERT.Navireo
        Set(ByVal Value As InsERT.Navireo)
            LoNav = Value
        End Set
        Get
            Return LoNav
        End Get
    End Property

    ''' <summary>
    ''' Product requested at start. It selects which typed reference the methods below use when the
    ''' session is not Navireo.
    ''' </summary>
    Public ReadOnly Property RodzajProgramu As InsERT.ProduktEnum
        Get
            Return _RodzajProgramu
        End Get
    End Property

    Public ReadOnly Property CzyNavireo As Boolean
        Get
            Return _CzyNavireo
        End Get
    End Property

    ''' <summary>
    ''' Message left by the last method that failed; it is an empty string after a successful call
    ''' to most methods.
    ''' </summary>
    Public ReadOnly Property OstatniKomunikatBledu As String
        Get
            Return _OstatniKomunikatBledu
        End Get
    End Property

    ''' <summary>
    ''' Version parsed from the database at start, or -1 if it could not be read or was below 1000.
    ''' </summary>
    Public ReadOnly Property WersjaGT As Integer
        Get
            Return _WersjaGT
        End Get
    End Property

    ''' <summary>
    ''' Starts the session and returns True on success. On failure it optionally shows the error,
    ''' clears every reference and leaves Inited False. OtworzNowyProces affects only the GT path;
    ''' the Navireo path ignores it.
    ''' </summary>
    Public Function SferaStart(ByVal myConnObj As Wspolne_RALSAZA.StructBazaSQL_NonCOM,
                               ByVal SferaRodzajProgramu As InsERT.ProduktEnum,
                               ByVal MeForm As Form,
                               Optional ByVal PokazujKomunikaty As Boolean = True,
                               Optional ByVal OtworzNowyProces As Boolean = True) As Boolean
        Dim result As Boolean = True
        Dim SferaAppParam As String
        Dim GTWersjaOpis As String

        ' Used only on the mixed-authentication GT path, to encrypt the SQL password before
        ' passing it on.
        Dim Ustawienia As InsERT.Dodatki = New InsERT.Dodatki

        ' Settings are reset before anything can fail, so the version is -1 and the message flag
        ' and form are current even when the start is refused.
        LPokazujKomunikaty = PokazujKomunikaty
        _WersjaGT = -1
        LMeForm = MeForm
        ' Initial path choice. The start branches below set it again explicitly once they succeed.
        _CzyNavireo = myConnObj.Navireo

        GTWersjaOpis = ""
        ' Reads the database-level extended property named 'wer', trimmed and cast to text. The
        ' version is parsed only if the query reports success and returns non-empty text;
        ' otherwise it stays -1. This call sits outside the Try block below.
        If (sql_Select_Value(myConnObj.SqlConn, True, GTWersjaOpis, "select LTRIM (RTRIM (CAST (value as nvarchar))) as value from sys.extended_properties where class_desc = 'DATABASE' and name = 'wer'", "value", Nothing, Nothing, 1500) AndAlso Not String.IsNullOrEmpty(GTWersjaOpis)) Then
            _WersjaGT = Wspolne_RALSAZA.WersjaGT(GTWersjaOpis)
            ' Parsed values below 1000 are treated as unknown. For example, a parse result of 850
            ' becomes -1, while 7200 is kept.
            If (_WersjaGT < 1000) Then
                _WersjaGT = -1
            End If
        End If

        Try
            ' Start preconditions: server name, database name, a positive operator id and a
            ' non-empty operator name. If any is missing, nothing is created and the message at
            ' the Else branch is stored.
            If (Not String.IsNullOrEmpty(myConnObj.SqlSrv) AndAlso Not String.IsNullOrEmpty(myConnObj.SqlBaza) AndAlso myConnObj.GTUserId > 0 AndAlso Not String.IsNullOrEmpty(myConnObj.GTUserNazwiskoImie)) Then

                If (CzyNavireo) Then
                    ' odkodowanie hasła :
                    If (myConnObj.GTUserHasloOdkodowaneOK) Then
                        LoNav = New InsERT.Navireo
                        ' SQL authentication is Windows or mixed, depending on WinAuth, using the
                        ' SQL login and password. The operator is identified by numeric id plus
                        ' the decoded password, with mixed authentication passed for that part.
                        LoNav.Zaloguj(myConnObj.SqlSrv, If(myConnObj.WinAuth, InsERT.AutentykacjaEnum.gtaAutentykacjaWindows, InsERT.AutentykacjaEnum.gtaAutentykacjaMieszana), myConnObj.SqlLogin, myConnObj.SqlHaslo, myConnObj.SqlBaza, "", "", InsERT.AutentykacjaEnum.gtaAutentykacjaMieszana, myConnObj.GTUserId, myConnObj.GTUserHasloOdkodowane)

                        ' Hides the window right after login so the host form stays in front.
                        ' SetActiveWindowsSfera shows it again when needed.
                        LoNav.Okno.Widoczne = False

                        ' Navireo success settles the product kind and clears the message here;
                        ' the common success block below repeats the product assignment.
                        LIdProcesu = LoNav.IdentyfikatorProcesu

                        _RodzajProgramu = SferaRodzajProgramu

                        _OstatniKomunikatBledu = ""
                        _CzyNavireo = True
                    Else
                        result = False
                        _OstatniKomunikatBledu = "Błądu uruchamiania Sfery Naviero. Brak odkodowanego hasła"
                    End If
                Else
                    ' GT path: server, database and operator must be set on the GT object before
                    ' Uruchom launches the product.
                    LoGT = New InsERT.GT
                    LoGT.Produkt = SferaRodzajProgramu
                    LoGT.Serwer = myConnObj.SqlSrv
                    LoGT.Baza = myConnObj.SqlBaza
                    LoGT.Operator = myConnObj.GTUserNazwiskoImie
                    LoGT.OperatorHaslo = myConnObj.GTUserHaslo
                    ' With Windows authentication no SQL login is set. With mixed authentication
                    ' the login is passed as is and the password only after Szyfruj.
                    If (myConnObj.WinAuth) Then
                        LoGT.Autentykacja = InsERT.AutentykacjaEnum.gtaAutentykacjaWindows

                    Else
                        LoGT.Autentykacja = InsERT.AutentykacjaEnum.gtaAutentykacjaMieszana
                        LoGT.Uzytkownik = myConnObj.SqlLogin
                        LoGT.UzytkownikHaslo = Ustawienia.Szyfruj(myConnObj.SqlHaslo)
                    End If

                    ' The parameter is a number converted to text: &H10 Or &H2 equals 18, so "18"
                    ' is passed when a new process is requested, otherwise "4".
                    If (OtworzNowyProces) Then
                        SferaAppParam = CType(&H10 Or &H2, String)
                    Else
                        SferaAppParam = CType(&H4, String)
                    End If

                    ' Uruchom returns the product object, which is stored in the typed field for
                    ' this product. A Nothing return marks the start as failed; otherwise the
                    ' window is hidden and the process id recorded.
                    Select Case SferaRodzajProgramu
                        Case InsERT.ProduktEnum.gtaProduktSubiekt
                            LoMELRATRA = LoGT.Uruchom(0, SferaAppParam)
                            If (LoMELRATRA Is Nothing) Then
                                result = False
                            Else
                                LoMELRATRA.Okno.Widoczne = False
                                LIdProcesu = LoMELRATRA.IdentyfikatorProcesu
                            End If

                        Case InsERT.ProduktEnum.gtaProduktRewizor
                            LoRGT = LoGT.Uruchom(0, SferaAppParam)
                            If (LoRGT Is Nothing) Then
                                result = False
                            Else
                                LoRGT.Okno.Widoczne = False
                                LIdProcesu = LoRGT.IdentyfikatorProcesu
                            End If

                        Case InsERT.ProduktEnum.gtaProduktGestor
                            LoGeGT = LoGT.Uruchom(0, SferaAppParam)
                            If (LoGeGT Is Nothing) Then
                                result = False
                            Else
                                LoGeGT.Okno.Widoczne = False
                                LIdProcesu = LoGeGT.IdentyfikatorProcesu
                            End If

                        Case InsERT.ProduktEnum.gtaProduktGratyfikant
                            LoGGT = LoGT.Uruchom(0, SferaAppParam)
                            If (LoGGT Is Nothing) Then
                                result = False
                            Else
                                LoGGT.Okno.Widoczne = False
                                LIdProcesu = LoGGT.IdentyfikatorProcesu
                            End If

                    End Select

                    ' A Nothing from Uruchom yields this generic message; exceptions from Uruchom
                    ' go to the Catch block instead.
                    If (result) Then
                        _OstatniKomunikatBledu = ""
                        _CzyNavireo = False
                    Else
                        _OstatniKomunikatBledu = "Nie wybrano podmiotu mającego uruchomioną Sferę GT"
                    End If
                End If

            Else
                _OstatniKomunikatBledu = "Brak wymaganych danych do uruchomienia Sfery"
                result = False
            End If

            ' Product kind and SQL connection are stored only on success. ZamknijSfera later
            ' closes this same connection object.
            If (result) Then
                _RodzajProgramu = SferaRodzajProgramu
                LMySQLConn = myConnObj.SqlConn

            ElseIf (PokazujKomunikaty) Then
                MeTopMost(MeForm)
                blad(OstatniKomunikatBledu, Nothing, Nothing, Nothing)
                System.Windows.Forms.Application.DoEvents()
            End If

        Catch ex As Exception
            result = False
            ' The message is built by blad_opis from the prefix, the exception, the connection and
            ' the database name.
            _OstatniKomunikatBledu = blad_opis("Błąd Sfery uruchamiania Insert. Opis błędu: ", ex, myConnObj.SqlConn, myConnObj.SqlBaza, True, False)
            If (PokazujKomunikaty) Then
                MeTopMost(MeForm)
                blad(OstatniKomunikatBledu, Nothing, Nothing, Nothing)
                System.Windows.Forms.Application.DoEvents()
            End If
        End Try

        ' Every reference, including the GT factory, is cleared on failure, so later dispatch
        ' methods find Nothing rather than a half-started object.
        If Not result Then
            LoMELRATRA = Nothing
            LoRGT = Nothing
            LoGGT = Nothing
            LoGeGT = Nothing
            LoNav = Nothing
            LoGT = Nothing
        End If

        ' Inited mirrors the outcome; the function result is assigned through the function name.
        Inited = result
        SferaStart = result
    End Function

    ''' <summary>
    ''' Brings the running window to the foreground by process id, without changing its visibility.
    ''' It does nothing before a successful start or when the relevant reference is Nothing.
    ''' </summary>
    Public Sub SferaAppActivate()
        If (Inited) Then
            ' spróbuj aktywować okno Sfery
            Try
                ' On the Navireo path only LoNav is considered; otherwise the product kind picks
                ' the reference.
                If (CzyNavireo) Then
                    If (LoNav IsNot Nothing) Then
                        ' AppActivate raises an exception when no window belongs to the given
                        ' process. The empty Catch below swallows that and any other failure.
                        Microsoft.VisualBasic.AppActivate(LoNav.IdentyfikatorProcesu)
                    End If

                Else
                    Select Case RodzajProgramu
                        Case InsERT.ProduktEnum.gtaProduktSubiekt
                            If (LoMELRATRA IsNot Nothing) Then
                                Microsoft.VisualBasic.AppActivate(LoMELRATRA.IdentyfikatorProcesu)
                            End If

                        Case InsERT.ProduktEnum.gtaProduktRewizor
                            If (LoRGT IsNot Nothing) Then
                                Microsoft.VisualBasic.AppActivate(LoRGT.IdentyfikatorProcesu)
                            End If

                        Case InsERT.ProduktEnum.gtaProduktGratyfikant
                            If (LoGGT IsNot Nothing) Then
                                Microsoft.VisualBasic.AppActivate(LoGGT.IdentyfikatorProcesu)
                            End If

                        Case InsERT.ProduktEnum.gtaProduktGestor
                            If (LoGeGT IsNot Nothing) Then
                                Microsoft.VisualBasic.AppActivate(LoGeGT.IdentyfikatorProcesu)
                            End If

                    End Select

                End If

            Catch ex As Exception
                ' pal komar
            End Try

            ' Runs whether or not activation succeeded, so pending window messages are processed
            ' before control returns.
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' True shows and activates the window; False hides it and optionally raises MeForm. Nothing
    ''' happens before a successful start, and every failure is swallowed without touching
    ''' OstatniKomunikatBledu.
    ''' </summary>
    Public Sub SetActiveWindowsSfera(ByVal OknoInsertAktywne As Boolean,
                                     Optional MeForm As Form = Nothing)
        If (Inited) Then
            ' Shown path: make visible, call Aktywuj, then AppActivate, with DoEvents after each
            ' step so every change is processed before the next.
            If (OknoInsertAktywne) Then
                ' spróbuj aktywować okno Sfery
                Try
                    If (CzyNavireo) Then
                        If (LoNav IsNot Nothing) Then
                            LoNav.Okno.Widoczne = True
                            System.Windows.Forms.Application.DoEvents()

                            LoNav.Okno.Aktywuj()
                            System.Windows.Forms.Application.DoEvents()

                            Microsoft.VisualBasic.AppActivate(LoNav.IdentyfikatorProcesu)
                            System.Windows.Forms.Application.DoEvents()
                        End If

                    Else
                        Select Case RodzajProgramu
                            Case InsERT.ProduktEnum.gtaProduktSubiekt
                                If (LoMELRATRA IsNot Nothing) Then
                                    LoMELRATRA.Okno.Widoczne = True
                                    System.Windows.Forms.Application.DoEvents()

                                    LoMELRATRA.Okno.Aktywuj()
                                    System.Windows.Forms.Application.DoEvents()

                                    Microsoft.VisualBasic.AppActivate(LoMELRATRA.IdentyfikatorProcesu)
                                    System.Windows.Forms.Application.DoEvents()
                                End If

                            Case InsERT.ProduktEnum.gtaProduktRewizor
                                If (LoRGT IsNot Nothing) Then
                                    LoRGT.Okno.Widoczne = True
                                    System.Windows.Forms.Application.DoEvents()

                                    LoRGT.Okno.Aktywuj()
                                    System.Windows.Forms.Application.DoEvents()

                                    Microsoft.VisualBasic.AppActivate(LoRGT.IdentyfikatorProcesu)
                                    System.Windows.Forms.Application.DoEvents()
                                End If

                            Case InsERT.ProduktEnum.gtaProduktGratyfikant
                                If (LoGGT IsNot Nothing) Then
                                    LoGGT.Okno.Widoczne = True
                                    System.Windows.Forms.Application.DoEvents()

                                    LoGGT.Okno.Aktywuj()
                                    System.Windows.Forms.Application.DoEvents()

                                    Microsoft.VisualBasic.AppActivate(LoGGT.IdentyfikatorProcesu)
                                    System.Windows.Forms.Application.DoEvents()
                                End If

                            Case InsERT.ProduktEnum.gtaProduktGestor
                                If (LoGeGT IsNot Nothing) Then
                                    LoGeGT.Okno.Widoczne = True
                                    System.Windows.Forms.Application.DoEvents()

                                    LoGeGT.Okno.Aktywuj()
                                    System.Windows.Forms.Application.DoEvents()

                                    Microsoft.VisualBasic.AppActivate(LoGeGT.IdentyfikatorProcesu)
                                    System.Windows.Forms.Application.DoEvents()
                                End If

                        End Select

                    End If

                Catch ex As Exception
                    ' pal komar
                End Try

                System.Windows.Forms.Application.DoEvents()
            Else
                ' Hidden path: only the visibility flag of the matching object is cleared.
                Try
                    If (CzyNavireo) Then
                        If (LoNav IsNot Nothing) Then
                            LoNav.Okno.Widoczne = False
                        End If

                    Else
                        Select Case RodzajProgramu
                            Case InsERT.ProduktEnum.gtaProduktSubiekt
                                If (LoMELRATRA IsNot Nothing) Then
                                    LoMELRATRA.Okno.Widoczne = False
                                End If

                            Case InsERT.ProduktEnum.gtaProduktRewizor
                                If (LoRGT IsNot Nothing) Then
                                    LoRGT.Okno.Widoczne = False
                                End If

                            Case InsERT.ProduktEnum.gtaProduktGratyfikant
                                If (LoGGT IsNot Nothing) Then
                                    LoGGT.Okno.Widoczne = False
                                End If

                            Case InsERT.ProduktEnum.gtaProduktGestor
                                If (LoGeGT IsNot Nothing) Then
                                    LoGeGT.Okno.Widoczne = False
                                End If

                        End Select

                    End If

                Catch ex As Exception
                    ' pal komar
                End Try

                ' After hiding, the host form is raised with MeTopMost if one was given; the form
                ' stored at start is not used here.
                If (MeForm IsNot Nothing) Then
                    MeTopMost(MeForm)
                End If
            End If
        End If
    End Sub


#Region "Zamknij Sfere"

    ''' <summary>
    ''' Ends the running object, waits, releases the COM reference and clears Inited. Then,
    ''' independently of Inited, it closes the stored SQL connection unless told not to.
    ''' </summary>
    Public Sub ZamknijSfera(Optional ByVal ZamknijPolaczenieSQL As Boolean = True)
        If (Inited) Then

            ' Each branch follows the same order: Zakoncz, a fixed pause, ReleaseComObject, set to
            ' Nothing, Inited False. An exception anywhere skips the remaining steps of that
            ' branch and leaves Inited True.
            If (CzyNavireo) Then
                If (LoNav IsNot Nothing) Then
                    Try
                        If (LoNav IsNot Nothing) Then
                            LoNav.Zakoncz()
                        End If

                        ' Blocks the calling thread for 2000 ms between Zakoncz and releasing the
                        ' reference, so a UI caller freezes for two seconds.
                        Threading.Thread.Sleep(2000)

                        If (LoNav IsNot Nothing) Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(LoNav)
                            LoNav = Nothing
                        End If
                        Inited = False
                    Catch ex As Exception
                        ' pal komar
                    End Try
                End If

            Else
                ' The branch is chosen from the stored product kind, so only the reference
                ' matching the start is released. The GT factory is left as it is.
                Select Case RodzajProgramu
                    Case InsERT.ProduktEnum.gtaProduktSubiekt
                        Try
                            If (LoMELRATRA IsNot Nothing) Then
                                LoMELRATRA.Zakoncz()
                            End If

                            Threading.Thread.Sleep(2000)

                            If (LoMELRATRA IsNot Nothing) Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(LoMELRATRA)
                                LoMELRATRA = Nothing
                            End If
                            Inited = False
                        Catch ex As Exception
                            ' pal komar
                        End Try

                    Case InsERT.ProduktEnum.gtaProduktRewizor
                        Try
                            If (LoRGT IsNot Nothing) Then
                                LoRGT.Zakoncz()
                            End If

                            Threading.Thread.Sleep(2000)

                            If (LoRGT IsNot Nothing) Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(LoRGT)
                                LoRGT = Nothing
                            End If
                            Inited = False
                        Catch ex As Exception
                            ' pal komar
                        End Try

                    Case InsERT.ProduktEnum.gtaProduktGratyfikant
                        Try
                            If (LoGGT IsNot Nothing) Then
                                LoGGT.Zakoncz()
                            End If

                            Threading.Thread.Sleep(2000)

                            If (LoGGT IsNot Nothing) Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(LoGGT)
                                LoGGT = Nothing
                            End If
                            Inited = False
                        Catch ex As Exception
                            ' pal komar
                        End Try

                    Case InsERT.ProduktEnum.gtaProduktGestor
                        Try
                            If (LoGeGT IsNot Nothing) Then
                                LoGeGT.Zakoncz()
                            End If

                            Threading.Thread.Sleep(2000)

                            If (LoGeGT IsNot Nothing) Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(LoGeGT)
                                LoGeGT = Nothing
                            End If
                            Inited = False
                        Catch ex As Exception
                            ' pal komar
                        End Try

                End Select

            End If

        End If

        ' Runs even when the session was never started, as long as a connection was stored by an
        ' earlier successful start.
        If (ZamknijPolaczenieSQL AndAlso LMySQLConn IsNot Nothing) Then
            ZamknijSQL(LMySQLConn)
        End If

    End Sub

#End Region


#Region "Odczyt abonamentu GT"

    ''' <summary>
    ''' Returns subscription days from the live object. It returns 999999 when the version is
    ''' unknown or below 7200 (for example, -1 or 7100), or when the matching reference is Nothing.
    ''' A returned Int32.MinValue is turned into 999998.
    ''' </summary>
    Public Function AbonamentLiczbaDni() As Integer
        Dim Wynik As Integer = 999999

        Try
            If (_WersjaGT >= 7200) Then
                ' The Navireo branch reads LoNav without a Nothing check; if it is Nothing, the
                ' resulting exception goes to the Catch, which keeps Wynik at 999999.
                If (CzyNavireo) Then
                    Wynik = LoNav.AbonamentLiczbaDni

                Else
                    Select Case RodzajProgramu
                        Case InsERT.ProduktEnum.gtaProduktSubiekt
                            If (LoMELRATRA IsNot Nothing) Then
                                Wynik = LoMELRATRA.AbonamentLiczbaDni
                            End If

                        Case InsERT.ProduktEnum.gtaProduktRewizor
                            If (LoRGT IsNot Nothing) Then
                                Wynik = LoRGT.AbonamentLiczbaDni
                            End If

                        Case InsERT.ProduktEnum.gtaProduktGratyfikant
                            If (LoGGT IsNot Nothing) Then
                                Wynik = LoGGT.AbonamentLiczbaDni
                            End If

                        Case InsERT.ProduktEnum.gtaProduktGestor
                            If (LoGeGT IsNot Nothing) Then
                                Wynik = LoGeGT.AbonamentLiczbaDni
                            End If
                    End Select

                End If

                ' Example: if the object reports -2147483648, the caller receives 999998 rather
                ' than a negative count.
                If (Wynik = Int32.MinValue) Then
                    Wynik = 999998
                End If

            End If

            ' Cleared even when the version gate skipped the read, so an empty message does not
            ' mean the subscription was actually queried.
            _OstatniKomunikatBledu = ""

        Catch ex As Exception
            _OstatniKomunikatBledu = blad_opis("Błąd odczytania danych o abonamencie. ", ex, Nothing, Nothing, True, False)
            If (LPokazujKomunikaty) Then
                MeTopMost(LMeForm)
                blad(OstatniKomunikatBledu, Nothing, Nothing, Nothing)
                System.Windows.Forms.Application.DoEvents()
            End If

        End Try

        Return Wynik
    End Function
#End Region


#Region "Odczyt nazwa firmy"

    ''' <summary>
    ''' Returns the company name from the matching object. It returns an empty string when the
    ''' reference is Nothing or the read fails; after a failure OstatniKomunikatBledu holds the
    ''' reason.
    ''' </summary>
    Public Function PodmiotNazwa() As String
        Dim Wynik As String = ""

        Try
            If (CzyNavireo) Then
                Wynik = LoNav.PodmiotNazwa

            Else
                Select Case RodzajProgramu
                    Case InsERT.ProduktEnum.gtaProduktSubiekt
                        If (LoMELRATRA IsNot Nothing) Then
                            Wynik = LoMELRATRA.PodmiotNazwa
                        End If

                    Case InsERT.ProduktEnum.gtaProduktRewizor
                        If (LoRGT IsNot Nothing) Then
                            Wynik = LoRGT.PodmiotNazwa
                        End If

                    Case InsERT.ProduktEnum.gtaProduktGratyfikant
                        If (LoGGT IsNot Nothing) Then
                            Wynik = LoGGT.PodmiotNazwa
                        End If

                    Case InsERT.ProduktEnum.gtaProduktGestor
                        If (LoGeGT IsNot Nothing) Then
                            Wynik = LoGeGT.PodmiotNazwa
                        End If
                End Select

            End If

            _OstatniKomunikatBledu = ""

        Catch ex As Exception
            _OstatniKomunikatBledu = blad_opis("Błąd odczytania danych nazwy podmiotu. ", ex, Nothing, Nothing, True, False)
            If (LPokazujKomunikaty) Then
                MeTopMost(LMeForm)
                blad(OstatniKomunikatBledu, Nothing, Nothing, Nothing)
                System.Windows.Forms.Application.DoEvents()
            End If

        End Try

        Return Wynik
    End Function
#End Region


#Region "Odczyt aktywny magazyn"

    ''' <summary>
    ''' Returns the active warehouse id, only from Navireo or the Subiekt object. Other product
    ''' kinds return -1 with an empty message, and a failed read also returns -1.
    ''' </summary>
    Public Function MagazynId() As Integer
        Dim Wynik As Integer = -1

        Try
            If (CzyNavireo) Then
                Wynik = LoNav.MagazynId

            Else
                ' There is no Nothing check here. After a failed start the access throws, the
                ' Catch stores a message and -1 is returned.
                If RodzajProgramu = InsERT.ProduktEnum.gtaProduktSubiekt Then
                    Wynik = LoMELRATRA.MagazynId
                End If

            End If

            _OstatniKomunikatBledu = ""

        Catch ex As Exception
            _OstatniKomunikatBledu = blad_opis("Błąd odczytania danych magazynu. ", ex, Nothing, Nothing, True, False)
            If (LPokazujKomunikaty) Then
                MeTopMost(LMeForm)
                blad(OstatniKomunikatBledu, Nothing, Nothing, Nothing)
                System.Windows.Forms.Application.DoEvents()
            End If
            Wynik = -1

        End Try

        Return Wynik
    End Function
#End Region


#Region "Odczyt aktywny ID operatora"

    ''' <summary>
    ''' Returns the logged-in operator id from the matching object. It returns -1 when the reference
    ''' is Nothing, and also when the read fails.
    ''' </summary>
    Public Function OperatorId() As Integer
        Dim Wynik As Integer = -1

        Try
            If (CzyNavireo) Then
                Wynik = LoNav.OperatorId

            Else
                Select Case RodzajProgramu
                    Case InsERT.ProduktEnum.gtaProduktSubiekt
                        If (LoMELRATRA IsNot Nothing) Then
                            Wynik = LoMELRATRA.OperatorId
                        End If

                    Case InsERT.ProduktEnum.gtaProduktRewizor
                        If (LoRGT IsNot Nothing) Then
                            Wynik = LoRGT.OperatorId
                        End If

                    Case InsERT.ProduktEnum.gtaProduktGratyfikant
                        If (LoGGT IsNot Nothing) Then
                            Wynik = LoGGT.OperatorId
                        End If

                    Case InsERT.ProduktEnum.gtaProduktGestor
                        If (LoGeGT IsNot Nothing) Then
                            Wynik = LoGeGT.OperatorId
                        End If
                End Select

            End If

            _OstatniKomunikatBledu = ""

        Catch ex As Exception
            _OstatniKomunikatBledu = blad_opis("Błąd odczytania danych operatora. ", ex, Nothing, Nothing, True, False)
            If (LPokazujKomunikaty) Then
                MeTopMost(LMeForm)
                blad(OstatniKomunikatBledu, Nothing, Nothing, Nothing)
                System.Windows.Forms.Application.DoEvents()
            End If
            Wynik = -1

        End Try

        Return Wynik
    End Function
#End Region


#Region "Ustawienie aktywnego magazynu"

    ''' <summary>
    ''' Sets the active warehouse and returns True only if the value was assigned. Ids of zero or
    ''' below return False immediately and leave OstatniKomunikatBledu unchanged.
    ''' </summary>
    Public Function UstawMagazyn(ByVal IdMagazynu As Integer) As Boolean
        Dim result As Boolean = False
        If (IdMagazynu > 0) Then
            Try
                If (CzyNavireo) Then
                    LoNav.MagazynId = IdMagazynu
                    result = True
                Else
                    ' For product kinds other than Subiekt the result stays False, but the message
                    ' below is still cleared, so callers must check the return value.
                    If RodzajProgramu = InsERT.ProduktEnum.gtaProduktSubiekt Then
                        LoMELRATRA.MagazynId = IdMagazynu
                        result = True
                    End If
                End If

                _OstatniKomunikatBledu = ""

            Catch ex As Exception
                _OstatniKomunikatBledu = blad_opis("Błąd ustawienia magazynu. ", ex, Nothing, Nothing, True, False)
                If (LPokazujKomunikaty) Then
                    MeTopMost(LMeForm)
                    blad(OstatniKomunikatBledu, Nothing, Nothing, Nothing)
                    System.Windows.Forms.Application.DoEvents()
                End If
                result = False

            End Try
        End If

        Return result
    End Function
#End Region


#Region "Podstawowy obiekt Sfery GT"

    ''' <summary>
    ''' Returns the contractor manager, or Nothing. Supported paths are Navireo, Subiekt, Rewizor
    ''' and Gestor. Any other kind, including Gratyfikant, returns Nothing and leaves the "not
    ''' supported" message. The references are not checked for Nothing, so after a failed start the
    ''' access throws and the Catch path reports it.
    ''' </summary>
    Public Function KhManager() As InsERT.KontrahenciManager
        Dim result As InsERT.KontrahenciManager = Nothing
        Try
            ' The message is cleared first so that the Case Else text written later is the one
            ' left for the caller.
            _OstatniKomunikatBledu = ""
            If (CzyNavireo) Then
                result = LoNav.KontrahenciManager

            Else
                Select Case RodzajProgramu
                    Case InsERT.ProduktEnum.gtaProduktSubiekt
                        result = LoMELRATRA.KontrahenciManager

                    Case InsERT.ProduktEnum.gtaProduktRewizor
                        result = LoRGT.KontrahenciManager

                    Case InsERT.ProduktEnum.gtaProduktGestor
                        result = LoGeGT.KontrahenciManager

                    Case Else
                        _OstatniKomunikatBledu = "Obiekt nie wspierany przez program"

                End Select

            End If

        Catch ex As Exception
            _OstatniKomunikatBledu = blad_opis("Błąd ustawienia managera kontrahentów. ", ex, Nothing, Nothing, True, False)
            If (LPokazujKomunikaty) Then
                MeTopMost(LMeForm)
                blad(OstatniKomunikatBledu, Nothing, Nothing, Nothing)
                System.Windows.Forms.Application.DoEvents()
            End If
            result = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the goods manager for Navireo, Subiekt or Gestor; every other kind returns Nothing
    ''' with the "not supported" message.
    ''' </summary>
    Public Function TwManager() As InsERT.TowaryManager
        Dim result As InsERT.TowaryManager = Nothing
        Try
            _OstatniKomunikatBledu = ""
            If (CzyNavireo) Then
                result = LoNav.TowaryManager

            Else
                Select Case RodzajProgramu
                    Case InsERT.ProduktEnum.gtaProduktSubiekt
                        result = LoMELRATRA.TowaryManager

                    Case InsERT.ProduktEnum.gtaProduktGestor
                        result = LoGeGT.TowaryManager

                    Case Else
                        _OstatniKomunikatBledu = "Obiekt nie wspierany przez program"

                End Select
            End If

        Catch ex As Exception
            _OstatniKomunikatBledu = blad_opis("Błąd ustawienia managera towarów. ", ex, Nothing, Nothing, True, False)
            If (LPokazujKomunikaty) Then
                MeTopMost(LMeForm)
                blad(OstatniKomunikatBledu, Nothing, Nothing, Nothing)
                System.Windows.Forms.Application.DoEvents()
            End If
            result = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the stocktaking manager, available only for Navireo or Subiekt. Its error prefix is
    ''' the same as the document manager's.
    ''' </summary>
    Public Function InwentaryzacjaManager() As InsERT.InwentaryzacjaManager
        Dim result As InsERT.InwentaryzacjaManager = Nothing
        Try
            _OstatniKomunikatBledu = ""
            If (CzyNavireo) Then
                result = LoNav.InwentaryzacjaManager

            Else
                If RodzajProgramu = InsERT.ProduktEnum.gtaProduktSubiekt Then
                    result = LoMELRATRA.InwentaryzacjaManager
                Else
                    _OstatniKomunikatBledu = "Obiekt nie wspierany przez program"
                End If
            End If

        Catch ex As Exception
            _OstatniKomunikatBledu = blad_opis("Błąd ustawienia managera dokumentów. ", ex, Nothing, Nothing, True, False)
            If (LPokazujKomunikaty) Then
                MeTopMost(LMeForm)
                blad(OstatniKomunikatBledu, Nothing, Nothing, Nothing)
                System.Windows.Forms.Application.DoEvents()
            End If
            result = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the sales-opportunity manager, available only for Navireo or Gestor; any other kind
    ''' returns Nothing with the "not supported" message.
    ''' </summary>
    Public Function SzansaSprzedManager() As InsERT.SzanseSprzedazyManager
        Dim result As InsERT.SzanseSprzedazyManager = Nothing
        Try
            _OstatniKomunikatBledu = ""
            If (CzyNavireo) Then
                result = LoNav.SzanseSprzedazyManager

            Else
                If RodzajProgramu = InsERT.ProduktEnum.gtaProduktGestor Then
                    result = LoGeGT.SzanseSprzedazyManager
                Else
                    _OstatniKomunikatBledu = "Obiekt nie wspierany przez program"
                End If
            End If

        Catch ex As Exception
            _OstatniKomunikatBledu = blad_opis("Błąd ustawienia managera dokumentów. ", ex, Nothing, Nothing, True, False)
            If (LPokazujKomunikaty) Then
                MeTopMost(LMeForm)
                blad(OstatniKomunikatBledu, Nothing, Nothing, Nothing)
                System.Windows.Forms.Application.DoEvents()
            End If
            result = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the Subiekt document manager, available only for Navireo or Subiekt.
    ''' </summary>
    Public Function DokManager() As InsERT.SuDokumentyManager
        Dim result As InsERT.SuDokumentyManager = Nothing
        Try
            _OstatniKomunikatBledu = ""
            If (CzyNavireo) Then
                result = LoNav.SuDokumentyManager

            Else
                If RodzajProgramu = InsERT.ProduktEnum.gtaProduktSubiekt Then
                    result = LoMELRATRA.SuDokumentyManager
                Else
                    _OstatniKomunikatBledu = "Obiekt nie wspierany przez program"
                End If
            End If

        Catch ex As Exception
            _OstatniKomunikatBledu = blad_opis("Błąd ustawienia managera dokumentów. ", ex, Nothing, Nothing, True, False)
            If (LPokazujKomunikaty) Then
                MeTopMost(LMeForm)
                blad(OstatniKomunikatBledu, Nothing, Nothing, Nothing)
                System.Windows.Forms.Application.DoEvents()
            End If
            result = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the finance manager for Navireo, Subiekt or Rewizor; Gestor and Gratyfikant fall to
    ''' the "not supported" branch.
    ''' </summary>
    Public Function FinManager() As InsERT.FinManager
        Dim result As InsERT.FinManager = Nothing
        Try
            _OstatniKomunikatBledu = ""
            If (CzyNavireo) Then
                result = LoNav.FinManager

            Else
                Select Case RodzajProgramu
                    Case InsERT.ProduktEnum.gtaProduktSubiekt
                        result = LoMELRATRA.FinManager

                    Case InsERT.ProduktEnum.gtaProduktRewizor
                        result = LoRGT.FinManager

                    Case Else
                        _OstatniKomunikatBledu = "Obiekt nie wspierany przez program"

                End Select
            End If

        Catch ex As Exception
            _OstatniKomunikatBledu = blad_opis("Błąd ustawienia managera dokumentów. ", ex, Nothing, Nothing, True, False)
            If (LPokazujKomunikaty) Then
                MeTopMost(LMeForm)
                blad(OstatniKomunikatBledu, Nothing, Nothing, Nothing)
                System.Windows.Forms.Application.DoEvents()
            End If
            result = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the bank-statement manager for Navireo, Subiekt or Rewizor; other kinds return
    ''' Nothing with the "not supported" message.
    ''' </summary>
    Public Function WycBankManager() As InsERT.WyciagiBankoweManager
        Dim result As InsERT.WyciagiBankoweManager = Nothing
        Try
            _OstatniKomunikatBledu = ""
            If (CzyNavireo) Then
                result = LoNav.WyciagiBankoweManager

            Else
                Select Case RodzajProgramu
                    Case InsERT.ProduktEnum.gtaProduktSubiekt
                        result = LoMELRATRA.WyciagiBankoweManager

                    Case InsERT.ProduktEnum.gtaProduktRewizor
                        result = LoRGT.WyciagiBankoweManager

                    Case Else
                        _OstatniKomunikatBledu = "Obiekt nie wspierany przez program"

                End Select
            End If

        Catch ex As Exception
            _OstatniKomunikatBledu = blad_opis("Błąd ustawienia managera dokumentów. ", ex, Nothing, Nothing, True, False)
            If (LPokazujKomunikaty) Then
                MeTopMost(LMeForm)
                blad(OstatniKomunikatBledu, Nothing, Nothing, Nothing)
                System.Windows.Forms.Application.DoEvents()
            End If
            result = Nothing
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Returns the DkrManager object, available only for Navireo or Rewizor. As in the other
    ''' getters, an exception shows a message only when messages were enabled at start, and the
    ''' method still returns Nothing.
    ''' </summary>
    Public Function DkrManager() As InsERT.DkrManager
        Dim result As InsERT.DkrManager = Nothing
        Try
            _OstatniKomunikatBledu = ""
            If (CzyNavireo) Then
                result = LoNav.DkrManager

            Else
                Select Case RodzajProgramu
                    Case InsERT.ProduktEnum.gtaProduktRewizor
                        result = LoRGT.DkrManager

                    Case Else
                        _OstatniKomunikatBledu = "Obiekt nie wspierany przez program"

                End Select
            End If

        Catch ex As Exception
            _OstatniKomunikatBledu = blad_opis("Błąd ustawienia managera dokumentów. ", ex, Nothing, Nothing, True, False)
            If (LPokazujKomunikaty) Then
                MeTopMost(LMeForm)
                blad(OstatniKomunikatBledu, Nothing, Nothing, Nothing)
                System.Windows.Forms.Application.DoEvents()
            End If
            result = Nothing
        End Try

        Return result
    End Function

#End Region


End Class
