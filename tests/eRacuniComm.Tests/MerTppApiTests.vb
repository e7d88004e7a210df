Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports LokalniServisi
Imports Newtonsoft.Json.Linq
Imports Tipovi
Imports Xunit

''' <summary>MerTppApi against the payments stand-in (stubs/LokalniServisi, /mertpp/) on a free port. MerTppApi sets the
''' global kOpcijeTvrtka, so other tests that set it belong in the same collection.</summary>
<Collection("kOpcijeTvrtka")>
Public Class MerTppApiTests
    Implements IDisposable

    Private Const Nas As String = "HR1210010051863000160"
    Private Const Drugi As String = "HR2323600001101234565"
    Private Const Vanjski As String = "HR6624020061100123456"
    Private ReadOnly Posluzitelj As Posluzitelj
    Private ReadOnly Api As MerTppApi

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own server on a new port
    ''' and starts with no payments; this is why the counts from GetPayments can be asserted
    ''' exactly.
    ''' </summary>
    Public Sub New()
        Dim port = SlobodanPort()
        ' The username, password and companyId here must match the options built in NovaApi, or
        ' every call gets the 401 that PogresnaLozinkaDajeOdgovorSGreskom expects only for a wrong
        ' password.
        Posluzitelj = New Posluzitelj(port, JObject.Parse("{mertpp: {username: 'korisnik', password: 'lozinka', companyId: '12345678903', accounts: ['" & Nas & "', '" & Drugi & "']}}"))
        Api = NovaApi(port)
    End Sub

    Private Shared Function SlobodanPort() As Integer
        ' Binding to port 0 lets the OS pick a free port; the listener is stopped so the server
        ' can bind to that port next.
        Dim slusac As New TcpListener(IPAddress.Loopback, 0)
        slusac.Start()
        SlobodanPort = CType(slusac.LocalEndpoint, IPEndPoint).Port
        slusac.Stop()
    End Function

    Private Shared Function NovaApi(port As Integer) As MerTppApi
        Return New MerTppApi(New OpcijeTvrtka With {.OIB = "12345678903", .MerTpp_UserName = "korisnik", .MerTpp_Password = "lozinka",
            .MerTpp_psuId = "12345678903", .MerTpp_psuIdType = "OIB", .MerTpp_ProductionUrl = "http://127.0.0.1:" & port & "/mertpp/"})
    End Function

    Private Shared Function Placanje(erpId As String, s As String, na As String, iznos As Decimal) As Payment
        Return New Payment With {.merERPPaymentId = erpId, .endToEndIdentification = "HR01 " & erpId, .DEBTAccount = s, .DEBTCurrency = "EUR",
            .CREDAccount = na, .CREDCurrency = "EUR", .CREDName = "Dobavljač d.o.o.", .paymentAmount = iznos, .paymentCurrency = "EUR"}
    End Function

    ''' <summary>
    ''' Opening a scaRedirect or consent URL with a plain GET counts as approval on the server; the
    ''' response body is discarded.
    ''' </summary>
    Private Shared Sub Odobri(adresa As String)
        Using klijent As New WebClient
            klijent.DownloadString(adresa)
        End Using
    End Sub

    <Fact>
    Public Sub PlacanjeCekaOdobrenjeIPotomJeProknjizeno()
        Dim poslano = Api.Payment(Placanje("R-1", Nas, Vanjski, 125.5D))
        Assert.Null(poslano.ErrorResponse)
        Assert.Equal("RCVD", poslano.payment.transactionStatus)
        Dim id = poslano.payment.merPaymentId
        Assert.Equal("RCVD", Api.GetPaymentStatus(id, Nothing).transactionStatus)

        Odobri(poslano.payment.scaRedirect)
        Dim stanje = Api.GetPaymentStatus(Nothing, "R-1")
        Assert.Equal(id, stanje.merPaymentId)
        Assert.Contains(stanje.transactionStatus, Api.ePaymentDoneStatuses)
        Dim detalji = Api.GetPaymentDetails(id, Nothing)
        Assert.Equal({"R-1", Vanjski, "Dobavljač d.o.o.", "ACSC"}, {detalji.merERPPaymentId, detalji.CREDAccount, detalji.CREDName, detalji.transactionStatus})
        Assert.Equal(125.5D, detalji.paymentAmount)

        Assert.Equal("R-1", Assert.Single(Api.GetPayments(Date.Today, Date.Today).payments).merERPPaymentId)
        ' A date range that leaves out today returns no payments, so the date filter is checked as
        ' well as the match.
        Assert.Empty(Api.GetPayments(Date.Today.AddDays(1), Date.Today.AddDays(9)).payments)
    End Sub

    <Fact>
    Public Sub KosaricaOdbijaPlacanjeSNepoznatogRacuna()
        ' The second payment debits Vanjski, which is not configured. It is rejected on its own,
        ' while the basket as a whole has no ErrorResponse and keeps the input order.
        Dim kosarica = Api.Payments(New List(Of Payment) From {Placanje("R-2", Nas, Vanjski, 10D), Placanje("R-3", Vanjski, Nas, 20D)})
        Assert.Null(kosarica.ErrorResponse)
        Assert.Equal({"R-2", "R-3"}, kosarica.payments.Select(Function(p) p.merERPPaymentId))
        Assert.Equal("RCVD", kosarica.payments(0).transactionStatus)
        Assert.Contains(kosarica.payments(1).transactionStatus, Api.ePaymentRejectedStatuses)
        ' The rejected payment is still listed, so GetPayments counts both.
        Assert.Equal(2, Api.GetPayments(Date.Today, Date.Today).payments.Count)
    End Sub

    <Fact>
    Public Sub IzvodiIPrometiSeIzvodeIzProknjizenihPlacanja()
        Assert.Equal({Nas, Drugi}, Api.GetAccounts().accounts.Select(Function(r) r.iban))
        ' R-6 is never approved, so it stays out of statements and transactions below.
        Dim kosarica = Api.Payments(New List(Of Payment) From {Placanje("R-4", Nas, Drugi, 100D), Placanje("R-5", Nas, Vanjski, 30D), Placanje("R-6", Nas, Vanjski, 7D)})
        Odobri(kosarica.payments(0).scaRedirect)
        Odobri(kosarica.payments(1).scaRedirect)

        ' The range ends one second before tomorrow, giving all of today. There is one statement
        ' per configured account: Nas closes at 0 - 100 - 30 = -130 without R-6's 7, and Drugi is
        ' credited the internal 100.
        Dim izvodi = Api.GetBankStatements(Date.Today, Date.Today.AddDays(1).AddSeconds(-1)).items
        Assert.Equal(2, izvodi.Count)
        Dim izvod = izvodi.Single(Function(i) i.iban = Nas)
        Assert.Equal({0D, -130D}, {izvod.openingBalance, izvod.closingBalance})
        Assert.Equal(100D, izvodi.Single(Function(i) i.iban = Drugi).closingBalance)
        Assert.Empty(Api.GetBankStatements(Date.Today.AddDays(-9), Date.Today.AddDays(-1)).items)

        ' Only the debits on Nas appear, in posting order. balanceAfterTransaction is a running
        ' total, so the second entry reads -100 - 30 = -130.
        Dim prometi = Api.GetTransactions(Date.Today, Date.Today, Nas).Items
        Assert.Equal({-100D, -30D}, prometi.Select(Function(t) t.transactionAmount))
        Assert.Equal({"HR01 R-4", "HR01 R-5"}, prometi.Select(Function(t) t.endToEndId))
        Assert.Equal(-130D, prometi(1).balanceAfterTransaction.Value)
        ' An empty IBAN covers all accounts. That gives 3 transactions: two debits on Nas and the
        ' credit on Drugi, with none for the external Vanjski.
        Assert.Equal(3, Api.GetTransactions(Date.Today, Date.Today, "").Items.Count)
    End Sub

    <Fact>
    Public Sub PrivolaVrijediKadSeOtvoriNjezinaAdresa()
        ' The consent exists with status 0 as soon as its URL is issued, and it becomes 1 with a
        ' future validTo only after the URL is opened.
        Dim adresa = Api.GetConsentURL(New List(Of String) From {Nas}).consentUrl
        Dim privola = Assert.Single(Api.GetConsents().Items)
        Assert.Equal(Nas, privola.iban)
        Assert.Equal(0, privola.consentStatus)

        Odobri(adresa)
        privola = Assert.Single(Api.GetConsents().Items)
        Assert.Equal(1, privola.consentStatus)
        Assert.True(privola.validTo > Date.Today)
        Assert.Equal("400", Api.GetConsentURL(New List(Of String) From {Vanjski}).ErrorResponse.code)
    End Sub

    ''' <summary>The ten calls, each with the given password.</summary>
    Private Shared Function SviPozivi(api As MerTppApi, lozinka As String) As Func(Of Object)()
        Dim p = Placanje("R-9", Nas, Vanjski, 1D)
        ' Each call passes the given password explicitly, so the same list serves both the
        ' wrong-password test and the silent-server test.
        Return {
            Function() api.Payments(New List(Of Payment) From {p}, "", lozinka), Function() api.Payment(p, "", lozinka),
            Function() api.GetPayments(Date.Today, Date.Today, "", lozinka), Function() api.GetPaymentStatus("x", Nothing, "", lozinka),
            Function() api.GetPaymentDetails("x", Nothing, "", lozinka), Function() api.GetAccounts("", lozinka),
            Function() api.GetBankStatements(Date.Today, Date.Today, "", lozinka), Function() api.GetTransactions(Date.Today, Date.Today, Nas, "", lozinka),
            Function() api.GetConsentURL(New List(Of String) From {Nas}, "", lozinka), Function() api.GetConsents("", lozinka)}
    End Function

    <Fact>
    Public Sub PogresnaLozinkaDajeOdgovorSGreskom()
        ' A wrong password comes back as a response carrying ErrorResponse code 401 from every
        ' call, rather than as an exception.
        For Each poziv In SviPozivi(Api, "kriva")
            Dim odgovor As Object = poziv()
            Assert.Equal("401", odgovor.ErrorResponse.code)
        Next
        ' The failed Payments and Payment calls recorded nothing.
        Assert.Empty(Api.GetPayments(Date.Today, Date.Today).payments)
    End Sub

    ''' <summary>A server that takes the request and closes the connection unanswered; none at all fails before the request is sent.</summary>
    <Fact>
    Public Sub BezOdgovoraJeNothing()
        Dim nijemi As New TcpListener(IPAddress.Loopback, 0)
        nijemi.Start()
        ' The background loop reads the request and closes the connection without replying. When
        ' Stop is called, AcceptTcpClient throws, which ends the loop, and the swallowed exception
        ' keeps it from escaping the task.
        Task.Run(Sub()
                     Try
                         Do
                             Using veza = nijemi.AcceptTcpClient()
                                 veza.GetStream().Read(New Byte(65535) {}, 0, 65536)
                             End Using
                         Loop
                     Catch ex As Exception
                     End Try
                 End Sub)
        Try
            ' When the connection closes without a response, each call returns Nothing.
            For Each poziv In SviPozivi(NovaApi(CType(nijemi.LocalEndpoint, IPEndPoint).Port), "")
                Assert.Null(poziv())
            Next
        Finally
            ' Stop runs in Finally, so the background loop ends even when an assertion fails.
            nijemi.Stop()
        End Try
        ' With nothing listening, the connection is refused before any request is sent, and that
        ' surfaces as a WebException rather than Nothing.
        Assert.Throws(Of WebException)(Function() NovaApi(SlobodanPort()).GetConsents())
    End Sub

    ''' <summary>
    ''' Shuts down this test's server so its port and state do not leak into the next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Posluzitelj.Dispose()
    End Sub
End Class
