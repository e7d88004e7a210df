' Wraps a JSON-over-HTTPS banking API for one company: it sends payments, queries payment status,
' details and lists, and reads accounts, bank statements, transactions and consents. The
' constructor picks the base URL and software id from the company options, and each public method
' follows the same steps. It fills a request object with credentials and company and PSU identity
' from kOpcijeTvrtka, serializes it with Json.NET, POSTs it to the base URL plus an endpoint name,
' and deserializes the reply. An error body from a failed HTTP status is returned in the
' response's ErrorResponse field instead of being thrown.
Imports System.IO
Imports System.Net
Imports System.Text
Imports ERacunConnector
Imports Newtonsoft.Json
Imports Tipovi

''' <summary>
''' One instance holds one company's connection settings, and every method call makes a single
''' synchronous HTTP round trip.
''' </summary>
Public Class MerTppApi

    ''' <summary>
    ''' This value is copied into the softwareId field of every request body. The constructor
    ''' overwrites it, so the value that is sent is the one from the production branch.
    ''' </summary>
    Public Property SoftwareId As String

    ''' <summary>
    ''' When this is True during construction, the base URL and software id are switched to the
    ''' production values.
    ''' </summary>
    Public Property Production As Boolean

    Public Property ConnectionString As String

    ''' <summary>
    ''' Payment status codes that callers can compare against to treat a payment as rejected. No
    ''' method in this class reads them.
    ''' </summary>
    Public ePaymentRejectedStatuses As String() = {"BLCK", "CANC", "RJCT"}

    ''' <summary>
    ''' Payment status codes that callers can compare against to treat a payment as finished. No
    ''' method in this class reads them.
    ''' </summary>
    Public ePaymentDoneStatuses As String() = {"ACCC", "ACSC"}

    ''' <summary>
    ''' Base address that each endpoint name is appended to. It must end with "/" so that
    ''' Path.Combine adds nothing between it and the endpoint name.
    ''' </summary>
    Private ApiUrl As String = "https://testapi.e-plati.hr/api/v1/"

    ''' <summary>
    ''' Endpoint name for the current call, kept as instance state. Each method sets it before
    ''' building the request URL, so the URL always uses the last value set on this instance.
    ''' </summary>
    Private ApiMethodName As String = String.Empty

    ''' <summary>
    ''' Stores the company options in kOpcijeTvrtka, which every method later reads for default
    ''' credentials, companyBu, the company OIB and the PSU identifiers.
    ''' </summary>
    Public Sub New(bOpcijeTvrtka As OpcijeTvrtka)
        kOpcijeTvrtka = bOpcijeTvrtka
        SoftwareId = "Test-001"
        Production = True
        ' Production is set just above, so this branch replaces the test base URL with the
        ' company's configured production URL and replaces SoftwareId as well.
        If Production Then
            ApiUrl = bOpcijeTvrtka.MerTpp_ProductionUrl
            SoftwareId = "<software-id>"
        End If
    End Sub

    ''' <summary>
    ''' Posts a batch of payments to the "Payments" endpoint and deserializes the whole reply body
    ''' straight into MerTppGetBasketPaymentsResponse. Empty username or password arguments fall
    ''' back to the values stored in the company options.
    ''' </summary>
    Public Function Payments(inPayments As List(Of Payment), Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetBasketPaymentsResponse

        ' Both Nothing and "" count as missing here, so a caller cannot send an empty credential
        ' on purpose.
        If String.IsNullOrEmpty(strUserName) Then strUserName = kOpcijeTvrtka.MerTpp_UserName
        If String.IsNullOrEmpty(strPassword) Then strPassword = kOpcijeTvrtka.MerTpp_Password

        Dim eError As MerTppErrorResponse = Nothing
        ' The endpoint name must be set before the URL is built further down.
        ApiMethodName = "Payments"
        Dim MerTppRequest = New MerTppPaymentRequest()

        MerTppRequest.username = strUserName
        MerTppRequest.password = strPassword
        MerTppRequest.companyBu = kOpcijeTvrtka.MerTpp_companyBu
        MerTppRequest.companyId = kOpcijeTvrtka.OIB
        MerTppRequest.psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId
        MerTppRequest.psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType
        MerTppRequest.psuId = kOpcijeTvrtka.MerTpp_psuId
        MerTppRequest.psuIdType = kOpcijeTvrtka.MerTpp_psuIdType
        ' The caller's list is assigned as is. An empty list is still serialized as an empty
        ' array, because only Nothing values are dropped.
        MerTppRequest.payments = inPayments
        MerTppRequest.softwareId = SoftwareId

        ' NullValueHandling.Ignore leaves out every property that is still Nothing, so unset
        ' optional fields do not appear in the JSON at all. Indented formatting only adds
        ' whitespace.
        Dim settings = New JsonSerializerSettings() With {.Formatting = Formatting.Indented, .NullValueHandling = NullValueHandling.Ignore}

        Dim payload As String = JsonConvert.SerializeObject(MerTppRequest, settings)

        ' With the base ending in "/", for example "…/v1/" plus "Payments", Path.Combine yields
        ' "…/v1/Payments". Without the trailing slash, Windows would insert a backslash.
        Dim HTTPReq As HttpWebRequest = WebRequest.Create(System.IO.Path.Combine(ApiUrl, ApiMethodName))
        HTTPReq.Method = "POST"
        HTTPReq.ContentType = "application/json"
        ' A fresh GUID per call gives each request its own X-Request-ID header.
        HTTPReq.Headers.Add("X-Request-ID", Guid.NewGuid().ToString())

        ' The body is written before the Try. A connection failure raised by GetRequestStream
        ' therefore propagates to the caller and is not turned into an ErrorResponse.
        Using requestStream As Stream = HTTPReq.GetRequestStream()
            requestStream.Write(
                Encoding.UTF8.GetBytes(payload),
                0,
                Encoding.UTF8.GetBytes(payload).Count())
        End Using
        Dim HTTPresp As HttpWebResponse = Nothing

        Try
            HTTPresp = HTTPReq.GetResponse()
            ' Returning from inside Try still runs Finally, which closes the response. A reply
            ' that is not valid JSON throws a Json.NET exception, which is not caught here.
            Return JsonConvert.DeserializeObject(Of MerTppGetBasketPaymentsResponse)(New StreamReader(HTTPresp.GetResponseStream()).ReadToEnd())
        Catch ex As WebException
            ' GetResponse throws WebException for error status codes, and then ex.Response carries
            ' the server's error body. For network failures with no response, eError stays
            ' Nothing, the method reaches its end without Return, and the caller gets Nothing.
            If ex.Response IsNot Nothing Then
                Using streamReader As New StreamReader(ex.Response.GetResponseStream())
                    eError = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(streamReader.ReadToEnd())
                End Using
            End If
        Finally
            ' HTTPresp is only non-Nothing when GetResponse succeeded, so only a successful
            ' response is closed here.
            If HTTPresp IsNot Nothing Then
                HTTPresp.Close()
            End If
        End Try

        ' A parsed error body is returned in an otherwise empty response object, so callers check
        ' ErrorResponse before reading the data fields.
        If eError IsNot Nothing Then
            Return New MerTppGetBasketPaymentsResponse() With {.ErrorResponse = eError}
        End If

    End Function

    ''' <summary>
    ''' Sends one payment through the same "Payments" endpoint by wrapping it in a one-element list.
    ''' Unlike Payments, it reads the reply as a single PaymentStatus inside a
    ''' MerTppGetPaymentResponse.
    ''' </summary>
    Public Function Payment(inPayment As Payment, Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetPaymentResponse

        If String.IsNullOrEmpty(strUserName) Then strUserName = kOpcijeTvrtka.MerTpp_UserName
        If String.IsNullOrEmpty(strPassword) Then strPassword = kOpcijeTvrtka.MerTpp_Password

        Dim eError As MerTppErrorResponse = Nothing
        ' The batch endpoint is used on purpose, and only the shape of the reply handling differs
        ' from Payments.
        ApiMethodName = "Payments"
        ' A list with exactly one entry makes the request body identical to a Payments call with a
        ' single payment.
        Dim inPayments = New List(Of Payment)
        inPayments.Add(inPayment)

        Dim MerTppRequest = New MerTppPaymentRequest()

        MerTppRequest.username = strUserName
        MerTppRequest.password = strPassword
        MerTppRequest.companyBu = kOpcijeTvrtka.MerTpp_companyBu
        MerTppRequest.companyId = kOpcijeTvrtka.OIB
        MerTppRequest.psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId
        MerTppRequest.psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType
        MerTppRequest.psuId = kOpcijeTvrtka.MerTpp_psuId
        MerTppRequest.psuIdType = kOpcijeTvrtka.MerTpp_psuIdType
        MerTppRequest.payments = inPayments
        MerTppRequest.softwareId = SoftwareId

        Dim settings = New JsonSerializerSettings() With {.Formatting = Formatting.Indented, .NullValueHandling = NullValueHandling.Ignore}

        Dim payload As String = JsonConvert.SerializeObject(MerTppRequest, settings)

        Dim HTTPReq As HttpWebRequest = WebRequest.Create(System.IO.Path.Combine(ApiUrl, ApiMethodName))
        HTTPReq.Method = "POST"
        HTTPReq.ContentType = "application/json"
        HTTPReq.Headers.Add("X-Request-ID", Guid.NewGuid().ToString())

        Using requestStream As Stream = HTTPReq.GetRequestStream()
            requestStream.Write(
                Encoding.UTF8.GetBytes(payload),
                0,
                Encoding.UTF8.GetBytes(payload).Count())
        End Using
        Dim HTTPresp As HttpWebResponse = Nothing

        Try
            HTTPresp = HTTPReq.GetResponse()

            Dim responseText As String = New StreamReader(HTTPresp.GetResponseStream()).ReadToEnd()

            ' The reply body is expected to be one PaymentStatus object. Parsing into a list here
            ' would fail, so this line and the request must stay in step.
            Return New MerTppGetPaymentResponse() With {.payment = JsonConvert.DeserializeObject(Of PaymentStatus)(responseText)}

        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Using streamReader As New StreamReader(ex.Response.GetResponseStream())
                    eError = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(streamReader.ReadToEnd())
                End Using
            End If
        Finally
            If HTTPresp IsNot Nothing Then
                HTTPresp.Close()
            End If
        End Try

        If eError IsNot Nothing Then
            Return New MerTppGetPaymentResponse() With {.ErrorResponse = eError}
        End If

    End Function

    ''' <summary>
    ''' Lists payments between two dates through "getPayments". The reply is parsed as a list of
    ''' PaymentStatus and wrapped in MerTppGetPaymentsResponse.payments.
    ''' </summary>
    Public Function GetPayments(dateFrom As Date, dateTo As Date, Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetPaymentsResponse

        If String.IsNullOrEmpty(strUserName) Then strUserName = kOpcijeTvrtka.MerTpp_UserName
        If String.IsNullOrEmpty(strPassword) Then strPassword = kOpcijeTvrtka.MerTpp_Password
        ApiMethodName = "getPayments"

        Dim eError As MerTppErrorResponse = Nothing

        Dim MerTppRequest = New MerTppGetPaymentsRequest

        MerTppRequest.username = strUserName
        MerTppRequest.password = strPassword
        MerTppRequest.companyBu = kOpcijeTvrtka.MerTpp_companyBu
        MerTppRequest.companyId = kOpcijeTvrtka.OIB
        MerTppRequest.psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId
        MerTppRequest.psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType
        MerTppRequest.psuId = kOpcijeTvrtka.MerTpp_psuId
        MerTppRequest.psuIdType = kOpcijeTvrtka.MerTpp_psuIdType
        MerTppRequest.softwareId = SoftwareId
        ' Both dates are passed through unchanged. The serializer settings below decide how they
        ' appear in the body.
        MerTppRequest.merDateFrom = dateFrom
        MerTppRequest.merDateTo = dateTo

        ' DateFormatString writes the dates as four-digit year, month and day with no time part.
        ' This is the only method here that sets it, so the dates in GetBankStatements and
        ' GetTransactions use Json.NET's default ISO 8601 form, which includes the time.
        Dim settings = New JsonSerializerSettings() With {.Formatting = Formatting.Indented, .NullValueHandling = NullValueHandling.Ignore, .DateFormatString = "yyyy-MM-dd"}

        Dim payload As String = JsonConvert.SerializeObject(MerTppRequest, settings)

        Dim HTTPReq As HttpWebRequest = WebRequest.Create(System.IO.Path.Combine(ApiUrl, ApiMethodName))
        HTTPReq.Method = "POST"
        HTTPReq.ContentType = "application/json"
        HTTPReq.Headers.Add("X-Request-ID", Guid.NewGuid().ToString())

        Using requestStream As Stream = HTTPReq.GetRequestStream()
            requestStream.Write(
                Encoding.UTF8.GetBytes(payload),
                0,
                Encoding.UTF8.GetBytes(payload).Count())
        End Using
        Dim HTTPresp As HttpWebResponse = Nothing

        Try
            HTTPresp = HTTPReq.GetResponse()

            Dim responseText As String = New StreamReader(HTTPresp.GetResponseStream()).ReadToEnd()

            ' A JSON null body would leave payments as Nothing rather than an empty list.
            Return New MerTppGetPaymentsResponse() With {.payments = JsonConvert.DeserializeObject(Of List(Of PaymentStatus))(responseText)}

        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Using streamReader As New StreamReader(ex.Response.GetResponseStream())
                    eError = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(streamReader.ReadToEnd())
                End Using
            End If
        Finally
            If HTTPresp IsNot Nothing Then
                HTTPresp.Close()
            End If
        End Try

        If eError IsNot Nothing Then
            Return New MerTppGetPaymentsResponse() With {.ErrorResponse = eError}
        End If

    End Function

    ''' <summary>
    ''' Looks up one payment by the service's payment id and the ERP-side payment id through
    ''' "getPaymentStatus". The reply is deserialized directly into MerTppGetPaymentStatusResponse.
    ''' </summary>
    Public Function GetPaymentStatus(merPaymentId As String, merERPPaymentId As String, Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetPaymentStatusResponse

        If String.IsNullOrEmpty(strUserName) Then strUserName = kOpcijeTvrtka.MerTpp_UserName
        If String.IsNullOrEmpty(strPassword) Then strPassword = kOpcijeTvrtka.MerTpp_Password
        Dim eError As MerTppErrorResponse = Nothing
        ApiMethodName = "getPaymentStatus"
        Dim MerTppRequest = New MerTppGetPaymentStatusRequest()

        MerTppRequest.username = strUserName
        MerTppRequest.password = strPassword
        MerTppRequest.companyBu = kOpcijeTvrtka.MerTpp_companyBu
        MerTppRequest.companyId = kOpcijeTvrtka.OIB
        MerTppRequest.psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId
        MerTppRequest.psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType
        MerTppRequest.psuId = kOpcijeTvrtka.MerTpp_psuId
        MerTppRequest.psuIdType = kOpcijeTvrtka.MerTpp_psuIdType
        MerTppRequest.softwareId = SoftwareId

        ' If either id is Nothing, that property is left out of the JSON by the null-ignoring
        ' settings.
        MerTppRequest.merPaymentId = merPaymentId
        MerTppRequest.merERPPaymentId = merERPPaymentId

        Dim settings = New JsonSerializerSettings() With {.Formatting = Formatting.Indented, .NullValueHandling = NullValueHandling.Ignore}

        Dim payload As String = JsonConvert.SerializeObject(MerTppRequest, settings)

        Dim HTTPReq As HttpWebRequest = WebRequest.Create(System.IO.Path.Combine(ApiUrl, ApiMethodName))
        HTTPReq.Method = "POST"
        HTTPReq.ContentType = "application/json"
        HTTPReq.Headers.Add("X-Request-ID", Guid.NewGuid().ToString())

        Using requestStream As Stream = HTTPReq.GetRequestStream()
            requestStream.Write(
                Encoding.UTF8.GetBytes(payload),
                0,
                Encoding.UTF8.GetBytes(payload).Count())
        End Using

        Dim HTTPresp As HttpWebResponse = Nothing

        Try
            HTTPresp = HTTPReq.GetResponse()
            ' The whole body maps onto the response type, so its data fields come from the
            ' server's JSON property names.
            Return JsonConvert.DeserializeObject(Of MerTppGetPaymentStatusResponse)(New StreamReader(HTTPresp.GetResponseStream()).ReadToEnd())
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Using streamReader As New StreamReader(ex.Response.GetResponseStream())
                    eError = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(streamReader.ReadToEnd())
                End Using
            End If
        Finally
            If HTTPresp IsNot Nothing Then
                HTTPresp.Close()
            End If
        End Try

        If eError IsNot Nothing Then
            Return New MerTppGetPaymentStatusResponse() With {.ErrorResponse = eError}
        End If

    End Function

    ''' <summary>
    ''' Same request as GetPaymentStatus aimed at "getPaymentDetails". The reply is parsed directly
    ''' into MerTppGetPaymentDetailsResponse.
    ''' </summary>
    Public Function GetPaymentDetails(merPaymentId As String, merERPPaymentId As String, Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetPaymentDetailsResponse

        If String.IsNullOrEmpty(strUserName) Then strUserName = kOpcijeTvrtka.MerTpp_UserName
        If String.IsNullOrEmpty(strPassword) Then strPassword = kOpcijeTvrtka.MerTpp_Password

        ApiMethodName = "getPaymentDetails"

        Dim eError As MerTppErrorResponse = Nothing

        ' The status request type is reused because this endpoint takes the same two ids plus the
        ' common identity fields.
        Dim MerTppRequest = New MerTppGetPaymentStatusRequest()

        MerTppRequest.username = strUserName
        MerTppRequest.password = strPassword
        MerTppRequest.companyBu = kOpcijeTvrtka.MerTpp_companyBu
        MerTppRequest.companyId = kOpcijeTvrtka.OIB
        MerTppRequest.psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId
        MerTppRequest.psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType
        MerTppRequest.psuId = kOpcijeTvrtka.MerTpp_psuId
        MerTppRequest.psuIdType = kOpcijeTvrtka.MerTpp_psuIdType
        MerTppRequest.softwareId = SoftwareId

        MerTppRequest.merPaymentId = merPaymentId
        MerTppRequest.merERPPaymentId = merERPPaymentId

        Dim settings = New JsonSerializerSettings() With {.Formatting = Formatting.Indented, .NullValueHandling = NullValueHandling.Ignore}

        Dim payload As String = JsonConvert.SerializeObject(MerTppRequest, settings)

        Dim HTTPReq As HttpWebRequest = WebRequest.Create(System.IO.Path.Combine(ApiUrl, ApiMethodName))
        HTTPReq.Method = "POST"
        HTTPReq.ContentType = "application/json"
        HTTPReq.Headers.Add("X-Request-ID", Guid.NewGuid().ToString())

        Using requestStream As Stream = HTTPReq.GetRequestStream()
            requestStream.Write(
                Encoding.UTF8.GetBytes(payload),
                0,
                Encoding.UTF8.GetBytes(payload).Count())
        End Using
        Dim HTTPresp As HttpWebResponse = Nothing

        Try
            HTTPresp = HTTPReq.GetResponse()
            Return JsonConvert.DeserializeObject(Of MerTppGetPaymentDetailsResponse)(New StreamReader(HTTPresp.GetResponseStream()).ReadToEnd())
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Using streamReader As New StreamReader(ex.Response.GetResponseStream())
                    eError = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(streamReader.ReadToEnd())
                End Using
            End If
        Finally
            If HTTPresp IsNot Nothing Then
                HTTPresp.Close()
            End If
        End Try

        If eError IsNot Nothing Then
            Return New MerTppGetPaymentDetailsResponse() With {.ErrorResponse = eError}
        End If

    End Function

    Public Function CancelPayment(Optional strUserName As String = "", Optional strPassword As String = "") As Boolean
        ApiMethodName = "deletePayment"

        If String.IsNullOrEmpty(strUserName) Then strUserName = kOpcijeTvrtka.MerTpp_UserName
        If String.IsNullOrEmpty(strPassword) Then strPassword = kOpcijeTvrtka.MerTpp_Password

    End Function

    Public Function BulkPayments(Optional strUserName As String = "", Optional strPassword As String = "") As Boolean
        ApiMethodName = "bulkPayments"
        If String.IsNullOrEmpty(strUserName) Then strUserName = kOpcijeTvrtka.MerTpp_UserName
        If String.IsNullOrEmpty(strPassword) Then strPassword = kOpcijeTvrtka.MerTpp_Password

    End Function

    ''' <summary>
    ''' Reads the company's bank accounts through "getAccounts". The reply array is parsed into a
    ''' list of BankAccount and wrapped in MerTppGetAccountsResponse.accounts.
    ''' </summary>
    Public Function GetAccounts(Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetAccountsResponse

        If String.IsNullOrEmpty(strUserName) Then strUserName = kOpcijeTvrtka.MerTpp_UserName
        If String.IsNullOrEmpty(strPassword) Then strPassword = kOpcijeTvrtka.MerTpp_Password

        Dim eError As MerTppErrorResponse = Nothing
        ApiMethodName = "getAccounts"
        Dim MerTppRequest = New MerTppGetAccountsRequest

        MerTppRequest.username = strUserName
        MerTppRequest.password = strPassword
        MerTppRequest.companyBu = kOpcijeTvrtka.MerTpp_companyBu
        MerTppRequest.companyId = kOpcijeTvrtka.OIB
        MerTppRequest.psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId
        MerTppRequest.psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType
        MerTppRequest.psuId = kOpcijeTvrtka.MerTpp_psuId
        MerTppRequest.psuIdType = kOpcijeTvrtka.MerTpp_psuIdType
        MerTppRequest.softwareId = SoftwareId
        ' consentStatus is sent as 1, the same value GetBankStatements and GetTransactions send.
        MerTppRequest.consentStatus = 1

        Dim settings = New JsonSerializerSettings() With {.Formatting = Formatting.Indented, .NullValueHandling = NullValueHandling.Ignore}

        Dim payload As String = JsonConvert.SerializeObject(MerTppRequest, settings)

        Dim HTTPReq As HttpWebRequest = WebRequest.Create(System.IO.Path.Combine(ApiUrl, ApiMethodName))
        HTTPReq.Method = "POST"
        HTTPReq.ContentType = "application/json"
        HTTPReq.Headers.Add("X-Request-ID", Guid.NewGuid().ToString())

        Using requestStream As Stream = HTTPReq.GetRequestStream()
            requestStream.Write(
                Encoding.UTF8.GetBytes(payload),
                0,
                Encoding.UTF8.GetBytes(payload).Count())
        End Using
        Dim HTTPresp As HttpWebResponse = Nothing

        Try
            HTTPresp = HTTPReq.GetResponse()

            Dim responseText As String = New StreamReader(HTTPresp.GetResponseStream()).ReadToEnd()

            ' A non-array reply body makes this deserialization throw, and that exception is not
            ' caught.
            Return New MerTppGetAccountsResponse() With {.accounts = JsonConvert.DeserializeObject(Of List(Of BankAccount))(responseText)}

        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Using streamReader As New StreamReader(ex.Response.GetResponseStream())
                    eError = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(streamReader.ReadToEnd())
                End Using
            End If
        Finally
            If HTTPresp IsNot Nothing Then
                HTTPresp.Close()
            End If
        End Try

        If eError IsNot Nothing Then
            Return New MerTppGetAccountsResponse() With {.ErrorResponse = eError}
        End If

    End Function

    ''' <summary>
    ''' Requests bank statements for a date range through "getBankStatements" and wraps the parsed
    ''' list of BankStatement in MerTppGetBankStatmentsResponse.items.
    ''' </summary>
    Public Function GetBankStatements(dateFrom As Date, dateTo As Date, Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetBankStatmentsResponse
        ApiMethodName = "getBankStatements"
        If String.IsNullOrEmpty(strUserName) Then strUserName = kOpcijeTvrtka.MerTpp_UserName
        If String.IsNullOrEmpty(strPassword) Then strPassword = kOpcijeTvrtka.MerTpp_Password

        Dim eError As MerTppErrorResponse = Nothing
        Dim MerTppRequest = New MerTppGetBankStatementsRequest

        MerTppRequest.username = strUserName
        MerTppRequest.password = strPassword
        MerTppRequest.companyBu = kOpcijeTvrtka.MerTpp_companyBu
        MerTppRequest.companyId = kOpcijeTvrtka.OIB
        MerTppRequest.psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId
        MerTppRequest.psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType
        MerTppRequest.psuId = kOpcijeTvrtka.MerTpp_psuId
        MerTppRequest.psuIdType = kOpcijeTvrtka.MerTpp_psuIdType
        MerTppRequest.softwareId = SoftwareId
        MerTppRequest.consentStatus = 1

        MerTppRequest.merDateFrom = dateFrom
        MerTppRequest.merDateTo = dateTo

        ' There is no DateFormatString here, so merDateFrom and merDateTo go out in Json.NET's
        ' default ISO 8601 date-time form, not as date-only strings.
        Dim settings = New JsonSerializerSettings() With {.Formatting = Formatting.Indented, .NullValueHandling = NullValueHandling.Ignore}

        Dim payload As String = JsonConvert.SerializeObject(MerTppRequest, settings)

        Dim HTTPReq As HttpWebRequest = WebRequest.Create(System.IO.Path.Combine(ApiUrl, ApiMethodName))
        HTTPReq.Method = "POST"
        HTTPReq.ContentType = "application/json"
        HTTPReq.Headers.Add("X-Request-ID", Guid.NewGuid().ToString())

        Using requestStream As Stream = HTTPReq.GetRequestStream()
            requestStream.Write(
                Encoding.UTF8.GetBytes(payload),
                0,
                Encoding.UTF8.GetBytes(payload).Count())
        End Using
        Dim HTTPresp As HttpWebResponse = Nothing

        Try
            HTTPresp = HTTPReq.GetResponse()

            Dim responseText As String = New StreamReader(HTTPresp.GetResponseStream()).ReadToEnd()

            Return New MerTppGetBankStatmentsResponse() With {.items = JsonConvert.DeserializeObject(Of List(Of BankStatement))(responseText)}

        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Using streamReader As New StreamReader(ex.Response.GetResponseStream())
                    eError = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(streamReader.ReadToEnd())
                End Using
            End If
        Finally
            If HTTPresp IsNot Nothing Then
                HTTPresp.Close()
            End If
        End Try

        If eError IsNot Nothing Then
            Return New MerTppGetBankStatmentsResponse() With {.ErrorResponse = eError}
        End If

    End Function

    ''' <summary>
    ''' Requests booked transactions for a date range through "getTransactions". It can be narrowed
    ''' to one account by IBAN, and the parsed list of AccountTransactionReport is wrapped in
    ''' MerTppGetTransactionsResponse.Items.
    ''' </summary>
    Public Function GetTransactions(dateFrom As Date, dateTo As Date, ownerAccount As String, Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetTransactionsResponse

        If String.IsNullOrEmpty(strUserName) Then strUserName = kOpcijeTvrtka.MerTpp_UserName
        If String.IsNullOrEmpty(strPassword) Then strPassword = kOpcijeTvrtka.MerTpp_Password

        Dim eError As MerTppErrorResponse = Nothing
        ApiMethodName = "getTransactions"
        ' bookingStatus is always "booked" and consentStatus is always 1. Callers can only choose
        ' the dates and the optional owner account.
        Dim MerTppRequest = New MerTppGetTransactionsRequest With {
                .username = strUserName,
                .password = strPassword,
                .companyBu = kOpcijeTvrtka.MerTpp_companyBu,
                .companyId = kOpcijeTvrtka.OIB,
                .psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId,
                .psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType,
                .psuId = kOpcijeTvrtka.MerTpp_psuId,
                .psuIdType = kOpcijeTvrtka.MerTpp_psuIdType,
                .softwareId = SoftwareId,
                .bookingStatus = "booked",
                .merDateFrom = dateFrom,
                .merDateTo = dateTo,
                .consentStatus = 1
            }

        ' For Nothing or "", ownerAccount stays Nothing and the null-ignoring settings drop it, so
        ' the request covers all accounts. Any other string is sent as the iban of a single
        ' OwnerAccount.
        If Not String.IsNullOrEmpty(ownerAccount) Then
            MerTppRequest.ownerAccount = New OwnerAccount With {.iban = ownerAccount}
        End If

        Dim settings = New JsonSerializerSettings() With {.Formatting = Formatting.Indented, .NullValueHandling = NullValueHandling.Ignore}

        Dim payload As String = JsonConvert.SerializeObject(MerTppRequest, settings)

        Dim HTTPReq As HttpWebRequest = WebRequest.Create(System.IO.Path.Combine(ApiUrl, ApiMethodName))
        HTTPReq.Method = "POST"
        HTTPReq.ContentType = "application/json"
        HTTPReq.Headers.Add("X-Request-ID", Guid.NewGuid().ToString())

        Using requestStream As Stream = HTTPReq.GetRequestStream()
            requestStream.Write(
                Encoding.UTF8.GetBytes(payload),
                0,
                Encoding.UTF8.GetBytes(payload).Count())
        End Using
        Dim HTTPresp As HttpWebResponse = Nothing

        Try
            HTTPresp = HTTPReq.GetResponse()

            Dim responseText As String = New StreamReader(HTTPresp.GetResponseStream()).ReadToEnd()

            Return New MerTppGetTransactionsResponse() With {.Items = JsonConvert.DeserializeObject(Of List(Of AccountTransactionReport))(responseText)}

        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Using streamReader As New StreamReader(ex.Response.GetResponseStream())
                    eError = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(streamReader.ReadToEnd())
                End Using
            End If
        Finally
            If HTTPresp IsNot Nothing Then
                HTTPresp.Close()
            End If
        End Try

        If eError IsNot Nothing Then
            Return New MerTppGetTransactionsResponse() With {.ErrorResponse = eError}
        End If

    End Function

    ''' <summary>
    ''' Asks "getConsentURL" for a consent link covering the given debtor IBANs. The reply is parsed
    ''' directly into MerTppGetConsentUrlResponse.
    ''' </summary>
    Public Function GetConsentURL(debtorAccount As List(Of String), Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetConsentUrlResponse

        If String.IsNullOrEmpty(strUserName) Then strUserName = kOpcijeTvrtka.MerTpp_UserName
        If String.IsNullOrEmpty(strPassword) Then strPassword = kOpcijeTvrtka.MerTpp_Password
        ApiMethodName = "getConsentURL"
        Dim eError As MerTppErrorResponse = Nothing

        ' debtorAccount starts as an empty list, not Nothing. With no IBANs supplied, the body
        ' still carries an empty array instead of omitting the field.
        Dim MerTppRequest = New MerTppGetConsentUrlRequest With {
            .username = strUserName,
            .password = strPassword,
            .companyBu = kOpcijeTvrtka.MerTpp_companyBu,
            .companyId = kOpcijeTvrtka.OIB,
            .psuCorporateId = kOpcijeTvrtka.MerTpp_psuCorporateId,
            .psuCorporateIdType = kOpcijeTvrtka.MerTpp_psuCorporateIdType,
            .psuId = kOpcijeTvrtka.MerTpp_psuId,
            .psuIdType = kOpcijeTvrtka.MerTpp_psuIdType,
            .softwareId = SoftwareId,
            .debtorAccount = New List(Of OwnerAccount)
        }

        ' Each string becomes one OwnerAccount, in input order. Duplicates are sent as given, and
        ' a Nothing list throws before any request is made.
        For Each account As String In debtorAccount
            MerTppRequest.debtorAccount.Add(New OwnerAccount With {.iban = account})
        Next

        Dim settings = New JsonSerializerSettings() With {.Formatting = Formatting.Indented, .NullValueHandling = NullValueHandling.Ignore}

        Dim payload As String = JsonConvert.SerializeObject(MerTppRequest, settings)

        Dim HTTPReq As HttpWebRequest = WebRequest.Create(System.IO.Path.Combine(ApiUrl, ApiMethodName))
        HTTPReq.Method = "POST"
        HTTPReq.ContentType = "application/json"
        HTTPReq.Headers.Add("X-Request-ID", Guid.NewGuid().ToString())

        Using requestStream As Stream = HTTPReq.GetRequestStream()
            requestStream.Write(
                Encoding.UTF8.GetBytes(payload),
                0,
                Encoding.UTF8.GetBytes(payload).Count())
        End Using
        Dim HTTPresp As HttpWebResponse = Nothing

        Try
            HTTPresp = HTTPReq.GetResponse()
            Return JsonConvert.DeserializeObject(Of MerTppGetConsentUrlResponse)(New StreamReader(HTTPresp.GetResponseStream()).ReadToEnd())
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Using streamReader As New StreamReader(ex.Response.GetResponseStream())
                    eError = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(streamReader.ReadToEnd())
                End Using
            End If
        Finally
            If HTTPresp IsNot Nothing Then
                HTTPresp.Close()
            End If
        End Try

        If eError IsNot Nothing Then
            Return New MerTppGetConsentUrlResponse() With {.ErrorResponse = eError}
        End If

    End Function

    ''' <summary>
    ''' Lists existing consents through "getConsents". The parsed list of Consent is wrapped in
    ''' MerTppGetConsentsResponse.Items.
    ''' </summary>
    Public Function GetConsents(Optional strUserName As String = "", Optional strPassword As String = "") As MerTppGetConsentsResponse
        Dim eError As MerTppErrorResponse = Nothing
        ApiMethodName = "getConsents"

        If String.IsNullOrEmpty(strUserName) Then strUserName = kOpcijeTvrtka.MerTpp_UserName
        If String.IsNullOrEmpty(strPassword) Then strPassword = kOpcijeTvrtka.MerTpp_Password

        ' The base request type carries only credentials, companyId, companyBu and softwareId. No
        ' PSU identifiers are sent for this endpoint.
        Dim MerTppRequest = New MerTppBaseRequest()

        MerTppRequest.username = strUserName
        MerTppRequest.password = strPassword
        MerTppRequest.companyId = kOpcijeTvrtka.OIB
        MerTppRequest.companyBu = kOpcijeTvrtka.MerTpp_companyBu
        MerTppRequest.softwareId = SoftwareId

        Dim settings = New JsonSerializerSettings() With {.Formatting = Formatting.Indented, .NullValueHandling = NullValueHandling.Ignore}

        Dim payload As String = JsonConvert.SerializeObject(MerTppRequest, settings)

        Dim HTTPReq As HttpWebRequest = WebRequest.Create(System.IO.Path.Combine(ApiUrl, ApiMethodName))
        HTTPReq.Method = "POST"
        HTTPReq.ContentType = "application/json"
        HTTPReq.Headers.Add("X-Request-ID", Guid.NewGuid().ToString())

        Using requestStream As Stream = HTTPReq.GetRequestStream()
            requestStream.Write(
                Encoding.UTF8.GetBytes(payload),
                0,
                Encoding.UTF8.GetBytes(payload).Count())
        End Using
        Dim HTTPresp As HttpWebResponse = Nothing

        Try
            HTTPresp = HTTPReq.GetResponse()

            Dim responseText As String = New StreamReader(HTTPresp.GetResponseStream()).ReadToEnd()

            ' As in the other list methods, only WebException is caught, so a malformed body
            ' surfaces to the caller as a Json.NET exception.
            Return New MerTppGetConsentsResponse() With {.Items = JsonConvert.DeserializeObject(Of List(Of Consent))(responseText)}

        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Using streamReader As New StreamReader(ex.Response.GetResponseStream())
                    eError = JsonConvert.DeserializeObject(Of MerTppErrorResponse)(streamReader.ReadToEnd())
                End Using
            End If
        Finally
            If HTTPresp IsNot Nothing Then
                HTTPresp.Close()
            End If
        End Try

        If eError IsNot Nothing Then
            Return New MerTppGetConsentsResponse() With {.ErrorResponse = eError}
        End If

    End Function
End Class
