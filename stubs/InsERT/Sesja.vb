' Stand-in for the ERP's automation API (namespace InsERT). The ERP itself is not rebuilt: this
' opens a session on the ERP's SQL database through System.Data.SqlClient and offers the calls
' that the program makes on it.

Public Enum ProduktEnum
    gtaProduktSubiekt = 1
    gtaProduktRewizor = 2
    gtaProduktGratyfikant = 3
    gtaProduktGestor = 4
End Enum

Public Enum AutentykacjaEnum
    gtaAutentykacjaWindows = 1
    gtaAutentykacjaMieszana = 2
End Enum

Public Enum FiltrTowarRodzajEnum
    gtaFiltrTowarRodzajWszystkie = 0
End Enum

Public Enum FiltrElementEnum
    gtaFiltrElementDowolny = 0
End Enum

''' <summary>
''' Szyfruj encodes a password for GT.UzytkownikHaslo; GT decodes it when it connects.
''' </summary>
Public Class Dodatki
    Public Function Szyfruj(ByVal haslo As String) As String
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(If(haslo, "")))
    End Function

    Friend Shared Function Odszyfruj(ByVal zaszyfrowane As String) As String
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(If(zaszyfrowane, "")))
    End Function
End Class

''' <summary>
''' The main window of the ERP module: a plain empty window.
''' </summary>
Public Class Okno
    Private ReadOnly forma As New Form With {.Text = "ERP (stand-in)", .ShowInTaskbar = False}

    Public Property Widoczne As Boolean
        Get
            Return forma.Visible
        End Get
        Set(value As Boolean)
            forma.Visible = value
        End Set
    End Property

    Public Sub Aktywuj()
        forma.Activate()
    End Sub

    Friend Sub Zamknij()
        forma.Dispose()
    End Sub
End Class

''' <summary>
''' A session of one ERP module on the database: its SQL connection, operator and warehouse.
''' </summary>
Public MustInherit Class Modul
    Private conn As SqlConnection
    Private ReadOnly _okno As New Okno
    Private _operatorId As Integer
    Protected _magazynId As Integer
    Protected _towary As TowaryManager

    ''' <summary>
    ''' Connects and finds the operator by name (a String) or id; False when there is none.
    ''' </summary>
    Friend Function Polacz(serwer As String, baza As String, autentykacja As AutentykacjaEnum, uzytkownik As String, haslo As String, operatorKlucz As Object) As Boolean
        Dim cs As New SqlConnectionStringBuilder With {.DataSource = serwer, .InitialCatalog = baza, .Pooling = False}
        If autentykacja = AutentykacjaEnum.gtaAutentykacjaWindows Then
            cs.IntegratedSecurity = True
        Else
            cs.UserID = uzytkownik
            cs.Password = haslo
        End If
        conn = New SqlConnection(cs.ConnectionString)
        conn.Open()
        Dim id As Object = Wartosc("SELECT uz_Id FROM pd_Uzytkownik WHERE " & If(TypeOf operatorKlucz Is String, "uz_Nazwa", "uz_Id") & " = @klucz", "@klucz", operatorKlucz)
        If id Is Nothing Then
            conn.Close()
            Return False
        End If
        _operatorId = CInt(id)
        _magazynId = CInt(Wartosc("SELECT MIN(mag_Id) FROM sl_Magazyn"))
        _towary = New TowaryManager(Me)
        Return True
    End Function

    ''' <summary>
    ''' The first column of the first row, or Nothing when there is no row or it is NULL.
    ''' </summary>
    Friend Function Wartosc(sql As String, ParamArray parametry() As Object) As Object
        Using cmd As SqlCommand = Polecenie(sql, parametry)
            Dim w As Object = cmd.ExecuteScalar()
            Return If(IsDBNull(w), Nothing, w)
        End Using
    End Function

    Friend Function Polecenie(sql As String, parametry() As Object) As SqlCommand
        If conn Is Nothing OrElse conn.State <> ConnectionState.Open Then Throw New InvalidOperationException("Sesja ERP jest zakończona")
        Dim cmd As New SqlCommand(sql, conn)
        For i As Integer = 0 To parametry.Length - 2 Step 2
            cmd.Parameters.AddWithValue(CStr(parametry(i)), If(parametry(i + 1), DBNull.Value))
        Next
        Return cmd
    End Function

    Public ReadOnly Property Okno As Okno
        Get
            Return _okno
        End Get
    End Property

    Public ReadOnly Property IdentyfikatorProcesu As Integer
        Get
            Return Diagnostics.Process.GetCurrentProcess().Id
        End Get
    End Property

    ''' <summary>
    ''' The subscription is ERP billing: the stand-in answers unpaid.
    ''' </summary>
    Public ReadOnly Property AbonamentLiczbaDni As Integer
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property PodmiotNazwa As String
        Get
            Return CStr(Wartosc("SELECT pd_Nazwa FROM pd_Podmiot"))
        End Get
    End Property

    Public ReadOnly Property OperatorId As Integer
        Get
            Return _operatorId
        End Get
    End Property

    Public Sub Zakoncz()
        _okno.Zamknij()
        If conn IsNot Nothing Then conn.Close()
    End Sub
End Class

Public Class KontrahenciManager
End Class

Public Class InwentaryzacjaManager
End Class

Public Class SzanseSprzedazyManager
End Class

Public Class SuDokumentyManager
End Class

Public Class FinManager
End Class

Public Class WyciagiBankoweManager
End Class

Public Class DkrManager
End Class

''' <summary>
''' The modules with products and contractors: Gestor, Subiekt and Navireo.
''' </summary>
Public MustInherit Class ModulTowarowy
    Inherits Modul

    Public ReadOnly Property TowaryManager As TowaryManager
        Get
            Return _towary
        End Get
    End Property

    Public ReadOnly Property KontrahenciManager As New KontrahenciManager
End Class

''' <summary>
''' The modules with an active warehouse: Subiekt and Navireo.
''' </summary>
Public MustInherit Class ModulMagazynowy
    Inherits ModulTowarowy

    Public Property MagazynId As Integer
        Get
            Return _magazynId
        End Get
        Set(value As Integer)
            If Wartosc("SELECT mag_Id FROM sl_Magazyn WHERE mag_Id = @id", "@id", value) Is Nothing Then Throw New ArgumentException("Nie ma magazynu o id " & value)
            _magazynId = value
        End Set
    End Property

    Public ReadOnly Property InwentaryzacjaManager As New InwentaryzacjaManager
    Public ReadOnly Property SuDokumentyManager As New SuDokumentyManager
    Public ReadOnly Property FinManager As New FinManager
    Public ReadOnly Property WyciagiBankoweManager As New WyciagiBankoweManager
End Class

Public Class Subiekt
    Inherits ModulMagazynowy
End Class

Public Class Rewizor
    Inherits Modul

    Public ReadOnly Property KontrahenciManager As New KontrahenciManager
    Public ReadOnly Property FinManager As New FinManager
    Public ReadOnly Property WyciagiBankoweManager As New WyciagiBankoweManager
    Public ReadOnly Property DkrManager As New DkrManager
End Class

Public Class Gratyfikant
    Inherits Modul
End Class

Public Class Gestor
    Inherits ModulTowarowy

    Public ReadOnly Property SzanseSprzedazyManager As New SzanseSprzedazyManager
End Class

Public Class Navireo
    Inherits ModulMagazynowy

    ''' <summary>
    ''' Logs the operator in by id; an unknown operator throws.
    ''' </summary>
    Public Sub Zaloguj(serwer As String, autentykacja As AutentykacjaEnum, uzytkownik As String, haslo As String, baza As String,
                       parametr1 As String, parametr2 As String, autentykacjaOperatora As AutentykacjaEnum, operatorId As Integer, operatorHaslo As String)
        If Not Polacz(serwer, baza, autentykacja, uzytkownik, haslo, operatorId) Then Throw New ArgumentException("Nie ma operatora o id " & operatorId)
    End Sub

    Public ReadOnly Property SzanseSprzedazyManager As New SzanseSprzedazyManager
    Public ReadOnly Property DkrManager As New DkrManager
End Class

''' <summary>
''' Starts the module named by Produkt for the operator named by Operator.
''' </summary>
Public Class GT
    Public Property Produkt As ProduktEnum
    Public Property Serwer As String
    Public Property Baza As String
    Public Property [Operator] As String
    Public Property OperatorHaslo As String
    Public Property Autentykacja As AutentykacjaEnum
    Public Property Uzytkownik As String
    Public Property UzytkownikHaslo As String

    ''' <summary>
    ''' Returns Nothing when the database has no operator of that name; a failed connection throws.
    ''' </summary>
    Public Function Uruchom(ByVal tryb As Object, ByVal parametry As Object) As Object
        Dim m As Modul
        Select Case Produkt
            Case ProduktEnum.gtaProduktSubiekt : m = New Subiekt
            Case ProduktEnum.gtaProduktRewizor : m = New Rewizor
            Case ProduktEnum.gtaProduktGratyfikant : m = New Gratyfikant
            Case Else : m = New Gestor
        End Select
        Return If(m.Polacz(Serwer, Baza, Autentykacja, Uzytkownik, Dodatki.Odszyfruj(UzytkownikHaslo), [Operator]), m, Nothing)
    End Function
End Class
