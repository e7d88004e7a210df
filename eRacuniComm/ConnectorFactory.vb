''' <summary>
''' Builds the e-invoice connector for a company's provider (OpcijeTvrtka.eProvider). The base
''' URLs are Module1.MojERacunBaseUrl and EPoslovanjeBaseUrl.
''' </summary>
Public Class ConnectorFactory

    ''' <summary>
    ''' Throws InvalidOperationException for an unsupported provider, so callers must catch it.
    ''' </summary>
    Public Shared Function KreirajKonektor(ByVal opcije As Tipovi.OpcijeTvrtka) As ERacunConnector.ERacunConnector
        ' eProvider is compared with the description text of each eRacunProvider value, not with
        ' the enum itself, so the stored string must match that text.
        Select Case opcije.eProvider
            Case Tipovi.eRacunProviderExtensions.GetDescription(Tipovi.eRacunProvider.MojEracun)
                ' MojEracun signs in with the company's user name and password plus a constant API
                ' key; the company OIB goes in as CompanyId, and CompanyBu stays empty.
                Dim _MojEracunOptions As New ERacunConnector.ProviderOptions With
                    {.BaseUrl = MojERacunBaseUrl, .ApiKey = "MOJERACUN_API_KEY_PLACEHOLDER", .Username = opcije.eRacuniUser, .Password = opcije.eRacuniPass, .AdditionalSettings = New Dictionary(Of String, String) From
                    {
                         {"CompanyId", opcije.OIB},
                         {"CompanyBu", String.Empty},
                         {"SoftwareId", opcije.eSoftwareID}
                    }}

                Return ERacunConnector.ERacunConnector.Create(ERacunConnector.ProviderType.MojEracun, _MojEracunOptions)
            Case Tipovi.eRacunProviderExtensions.GetDescription(Tipovi.eRacunProvider.EPoslovanje)
                ' ePoslovanje gets only the company's API key and software ID; no user name,
                ' password or company ID is passed.
                Dim _ePoslovanjeOptions As New ERacunConnector.ProviderOptions With
                    {
                        .BaseUrl = EPoslovanjeBaseUrl,
                        .ApiKey = opcije.eRacuniApiKey,
                        .AdditionalSettings = New Dictionary(Of String, String) From
                        {
                            {"SoftwareId", opcije.eSoftwareID}
                        }
                    }
                Return ERacunConnector.ERacunConnector.Create(ERacunConnector.ProviderType.EPoslovanje, _ePoslovanjeOptions)
            ' Text matching neither description ends here, and
            ' KreirajConnectorZaTrenutnogProvidera passes the exception on to its callers.
            Case Else
                Throw New InvalidOperationException("Nepodržani provider.")
        End Select
    End Function

End Class
