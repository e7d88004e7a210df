/*
 * Adapts the connector's provider interface to a JSON-over-HTTP e-invoicing API whose endpoints
 * sit under api/v2. Public methods check their arguments and pass the work to private async
 * workers. Each worker builds a request DTO or a relative path and sends it through PostJsonAsync
 * or HttpClient.GetAsync. Every response then goes through ReadResponseContentAsync, which throws
 * on a non-success status, and through Deserialize, before the nested DTO classes are mapped to
 * the shared model types. The constructor creates one HttpClient with the base address and
 * Authorization header, plus one camelCase serializer setting, and all calls share them. The
 * service's numeric document ids leave the class as strings and are parsed back to int when they
 * come in.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using ERacunConnector.Abstractions;
using ERacunConnector.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace ERacunConnector.Providers
{
    /// <summary>
    /// Its constructor throws unless BaseUrl and ApiKey are set. After construction the instance
    /// holds no mutable state besides the HttpClient.
    /// </summary>
    public sealed class EPoslovanjeProvider : IERacunProvider
    {
        /// <summary>
        /// Keys looked up in ProviderOptions.AdditionalSettings, not on ProviderOptions itself.
        /// </summary>
        private const string SoftwareIdSetting = "SoftwareId";
        private const string SendAsEmailSetting = "SendAsEmail";
        private const string VatIdSetting = "VatId";
        private readonly ProviderOptions _options;
        private readonly HttpClient _httpClient;
        /// <summary>
        /// The camelCase resolver sends DTO properties as, for example, "softwareId" and
        /// "sendAsEmail". The same settings are used for reading responses.
        /// </summary>
        private readonly JsonSerializerSettings _serializerSettings;

        public EPoslovanjeProvider(ProviderOptions options)
        {
            if (options == null)
            {
                throw new ArgumentNullException(nameof(options));
            }

            _options = options;

            if (string.IsNullOrWhiteSpace(options.BaseUrl))
            {
                throw new ArgumentException("BaseUrl is required for ePoslovanje provider.", nameof(options));
            }

            _httpClient = new HttpClient
            {
                BaseAddress = new Uri(options.BaseUrl.TrimEnd('/') + "/", UriKind.Absolute)
            };

            if (string.IsNullOrWhiteSpace(options.ApiKey))
            {
                throw new ArgumentException("ApiKey is required for ePoslovanje provider.", nameof(options));
            }

            // The key is sent as the raw header value, with no scheme prefix, on every request
            // this client makes.
            _httpClient.DefaultRequestHeaders.Add("Authorization", options.ApiKey);
            _serializerSettings = new JsonSerializerSettings
            {
                ContractResolver = new CamelCasePropertyNamesContractResolver()
            };
        }

        public ProviderType ProviderType
        {
            get
            {
                return ProviderType.EPoslovanje;
            }
        }

        public Task<SendInvoiceResult> SendInvoiceAsync(InvoicePayload invoice, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (invoice == null)
            {
                throw new ArgumentNullException(nameof(invoice));
            }

            if (string.IsNullOrWhiteSpace(invoice.PayloadXml))
            {
                throw new ArgumentException("Invoice payload XML is required for ePoslovanje.", nameof(invoice));
            }

            return SendInvoiceInternalAsync(invoice.PayloadXml, cancellationToken);
        }

        /// <summary>
        /// When since is given it is forwarded as an insertedFrom query filter. When it is null,
        /// the full incoming list is requested.
        /// </summary>
        public Task<IReadOnlyList<ReceivedInvoice>> ReceiveInvoicesAsync(DateTime? since = null, CancellationToken cancellationToken = default(CancellationToken))
        {
            return ReceiveInvoicesInternalAsync(since, cancellationToken);
        }

        public Task<IReadOnlyList<IncomingInvoiceInfo>> QueryIncomingInvoicesAsync(DateTime? since = null, IncomingInvoiceQueryScope scope = IncomingInvoiceQueryScope.Undelivered, CancellationToken cancellationToken = default(CancellationToken))
        {
            // Any enum value other than Undelivered or All throws before a request is made,
            // including values cast from arbitrary integers.
            EnsureValidIncomingInvoiceQueryScope(scope);
            return QueryIncomingInvoicesInternalAsync(since, cancellationToken);
        }

        [Obsolete("Use QueryIncomingInvoicesAsync with IncomingInvoiceQueryScope.Undelivered.")]
        public Task<IReadOnlyList<IncomingInvoiceInfo>> QueryUnreceivedIncomingInvoicesAsync(DateTime? since = null, CancellationToken cancellationToken = default(CancellationToken))
        {
            return QueryIncomingInvoicesAsync(since, IncomingInvoiceQueryScope.Undelivered, cancellationToken);
        }

        public Task<IReadOnlyList<ReceivedInvoice>> ReceiveInvoiceAsync(string electronicId, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (string.IsNullOrWhiteSpace(electronicId))
            {
                throw new ArgumentException("ElectronicId is required.", nameof(electronicId));
            }

            // Ids are parsed with invariant culture and integer style, so leading and trailing
            // whitespace and a sign are accepted, while values like "12.0" or ones beyond int
            // range are rejected.
            if (!int.TryParse(electronicId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int documentId))
            {
                throw new ArgumentException("ElectronicId must be a numeric document id value.", nameof(electronicId));
            }

            return ReceiveInvoiceInternalAsync(documentId, cancellationToken);
        }

        public Task<InvoiceStatusResult> GetInvoiceStatusAsync(string providerInvoiceId, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (string.IsNullOrWhiteSpace(providerInvoiceId))
            {
                throw new ArgumentException("Provider invoice id is required.", nameof(providerInvoiceId));
            }

            return GetInvoiceStatusInternalAsync(providerInvoiceId, cancellationToken);
        }

        public Task MarkPaidAsync(MarkPaidRequest request, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (request == null)
            {
                throw new ArgumentNullException(nameof(request));
            }

            return MarkPaidInternalAsync(request, cancellationToken);
        }

        /// <summary>
        /// Requests are posted one at a time in list order, not in parallel. If one fails, or a
        /// later entry is null, the earlier ones have already been sent, and nothing is rolled
        /// back.
        /// </summary>
        public async Task MarkPaidBulkAsync(IReadOnlyList<MarkPaidRequest> requests, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (requests == null)
            {
                throw new ArgumentNullException(nameof(requests));
            }

            for (var index = 0; index < requests.Count; index++)
            {
                // Cancellation is checked before each item, so a cancel between items stops the
                // loop without sending the remaining requests.
                cancellationToken.ThrowIfCancellationRequested();

                var request = requests[index];
                if (request == null)
                {
                    throw new ArgumentException($"Request at index {index} is null.", nameof(requests));
                }

                await MarkPaidInternalAsync(request, cancellationToken).ConfigureAwait(false);
            }
        }

        public Task RejectAsync(RejectInvoiceRequest request, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (request == null)
            {
                throw new ArgumentNullException(nameof(request));
            }

            // The rejection type is checked up front because RejectInternalAsync sends it as a
            // plain integer cast.
            RejectionTypeMapper.EnsureDefined(request.RejectionType, nameof(RejectInvoiceRequest.RejectionType));

            return RejectInternalAsync(request, cancellationToken);
        }

        /// <summary>
        /// Exchanges account credentials for an API key. The request itself still carries the
        /// Authorization header set in the constructor.
        /// </summary>
        public async Task<string> GetApiKeyAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            // All four required values are read inside the initializer, so a missing option or
            // setting throws InvalidOperationException before any HTTP call.
            var payload = new AccountApiKeyRequest
            {
                Username = GetRequiredOption(_options.Username, nameof(ProviderOptions.Username)),
                Password = GetRequiredOption(_options.Password, nameof(ProviderOptions.Password)),
                VatId = GetRequiredSetting(VatIdSetting),
                SoftwareId = GetRequiredSetting(SoftwareIdSetting)
            };

            var responseJson = await PostJsonAsync("api/v2/account/apikey", payload, cancellationToken).ConfigureAwait(false);
            var result = Deserialize<AccountApiKeyResponse>(responseJson);
            if (result == null || string.IsNullOrWhiteSpace(result.ApiKey))
            {
                throw new InvalidOperationException("ePoslovanje API key response did not contain apiKey.");
            }

            return result.ApiKey;
        }

        public async Task<string> PingAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            // ReadResponseContentAsync throws for a non-success status, so only a successful body
            // reaches the parsing below.
            using var response = await _httpClient.GetAsync("api/v2/ping", cancellationToken).ConfigureAwait(false);
            var responseJson = await ReadResponseContentAsync(response).ConfigureAwait(false);
            PingResponse ping;
            try
            {
                ping = Deserialize<PingResponse>(responseJson);
            }
            catch (JsonException)
            {
                ping = null;
            }
            // If the body is not valid JSON, deserializes to null, or has an empty status, the raw
            // body text is returned instead. The caller therefore always gets some string on
            // success.
            return ping == null || string.IsNullOrWhiteSpace(ping.Status) ? responseJson : ping.Status;
        }

        private async Task<SendInvoiceResult> SendInvoiceInternalAsync(string payloadXml, CancellationToken cancellationToken)
        {
            // SoftwareId must be configured, or this throws before sending. SendAsEmail is null
            // when it is unset or unparsable, and because null values are not suppressed it is
            // then sent as "sendAsEmail": null.
            var payload = new DocumentSendRequest
            {
                Document = payloadXml,
                SoftwareId = GetRequiredSetting(SoftwareIdSetting),
                SendAsEmail = GetOptionalBooleanSetting(SendAsEmailSetting)
            };

            var responseJson = await PostJsonAsync("api/v2/document/send", payload, cancellationToken).ConfigureAwait(false);
            var response = Deserialize<DocumentSendResponse>(responseJson);
            // Id is an int, so a missing "id" in the response deserializes to 0 and counts as a
            // failure, just like an empty body does.
            if (response == null || response.Id == 0)
            {
                throw new InvalidOperationException("ePoslovanje send response did not contain document id.");
            }

            // A freshly sent document is always reported as Pending, whatever the service replied.
            // Real progress is read later through GetInvoiceStatusAsync.
            return new SendInvoiceResult
            {
                ElectronicId = response.Id.ToString(CultureInfo.InvariantCulture),
                UnifiedStatusCode = InvoiceStatusMapper.ToUnifiedStatusCode(InvoiceStatus.Pending)
            };
        }

        /// <summary>
        /// Lists incoming documents and then fetches each one's XML with a separate request, so N
        /// listed documents cost N + 1 HTTP calls.
        /// </summary>
        private async Task<IReadOnlyList<ReceivedInvoice>> ReceiveInvoicesInternalAsync(DateTime? since, CancellationToken cancellationToken)
        {
            var path = BuildIncomingDocumentsPath(since);

            using var response = await _httpClient.GetAsync(path, cancellationToken).ConfigureAwait(false);
            var responseJson = await ReadResponseContentAsync(response).ConfigureAwait(false);
            // An empty body yields an empty list instead of null, so the loop below needs no null
            // guard.
            var documentList = Deserialize<List<DocumentStatusResponse>>(responseJson) ?? new List<DocumentStatusResponse>();

            var results = new List<ReceivedInvoice>();
            foreach (var document in documentList)
            {
                // Null entries and entries whose id is missing (deserialized as 0) are skipped,
                // because no document request could be built for them.
                if (document == null || document.Id == 0)
                {
                    continue;
                }

                // Each response is disposed at the end of its loop iteration, not when the whole
                // method ends.
                using var documentResponse = await _httpClient
                    .GetAsync($"api/v2/document/get/{document.Id}", cancellationToken)
                    .ConfigureAwait(false);

                var documentJson = await ReadResponseContentAsync(documentResponse).ConfigureAwait(false);
                var parsed = Deserialize<DocumentGetResponse>(documentJson);
                // A single listed document with no XML aborts the whole call, and the results
                // gathered so far are discarded.
                if (parsed == null || string.IsNullOrWhiteSpace(parsed.Document))
                {
                    throw new InvalidOperationException("ePoslovanje document response did not include XML payload.");
                }

                results.Add(new ReceivedInvoice
                {
                    ElectronicId = document.Id.ToString(CultureInfo.InvariantCulture),
                    InvoiceNumber = document.DocumentId ?? string.Empty,
                    ReceivedAt = ParseDate(document.InsertedOn) ?? DateTime.UtcNow,
                    SenderName = document.SupplierPartyName ?? string.Empty,
                    PayloadXml = parsed.Document
                });
            }

            return results;
        }

        /// <summary>
        /// Unlike ReceiveInvoicesInternalAsync, this reads only the list endpoint and fetches no
        /// XML, so it costs a single request.
        /// </summary>
        private async Task<IReadOnlyList<IncomingInvoiceInfo>> QueryIncomingInvoicesInternalAsync(DateTime? since, CancellationToken cancellationToken)
        {
            using var response = await _httpClient
                .GetAsync(BuildIncomingDocumentsPath(since), cancellationToken)
                .ConfigureAwait(false);

            var responseJson = await ReadResponseContentAsync(response).ConfigureAwait(false);
            var documentList = Deserialize<List<DocumentStatusResponse>>(responseJson) ?? new List<DocumentStatusResponse>();

            var results = new List<IncomingInvoiceInfo>();
            foreach (var document in documentList)
            {
                if (document == null || document.Id == 0)
                {
                    continue;
                }

                results.Add(MapIncomingInvoiceInfo(document));
            }

            return results;
        }

        private static void EnsureValidIncomingInvoiceQueryScope(IncomingInvoiceQueryScope scope)
        {
            if (scope != IncomingInvoiceQueryScope.Undelivered && scope != IncomingInvoiceQueryScope.All)
            {
                throw new ArgumentOutOfRangeException(nameof(scope));
            }
        }

        /// <summary>
        /// Reads the document's metadata first and its XML second. The result is a list of zero or
        /// one item, matching the interface's list-shaped return type.
        /// </summary>
        private async Task<IReadOnlyList<ReceivedInvoice>> ReceiveInvoiceInternalAsync(int documentId, CancellationToken cancellationToken)
        {
            using var statusResponse = await _httpClient
                .GetAsync($"api/v2/document/status/{documentId}", cancellationToken)
                .ConfigureAwait(false);
            var statusJson = await ReadResponseContentAsync(statusResponse).ConfigureAwait(false);
            var document = Deserialize<DocumentStatusResponse>(statusJson);
            // A null status (an empty body) ends the call with an empty list before the XML is
            // requested.
            if (document == null)
            {
                return new List<ReceivedInvoice>();
            }

            using var documentResponse = await _httpClient
                .GetAsync($"api/v2/document/get/{documentId}", cancellationToken)
                .ConfigureAwait(false);
            var documentJson = await ReadResponseContentAsync(documentResponse).ConfigureAwait(false);
            var parsed = Deserialize<DocumentGetResponse>(documentJson);
            // Once the status lookup has succeeded, missing XML is treated as an error rather than
            // an empty result.
            if (parsed == null || string.IsNullOrWhiteSpace(parsed.Document))
            {
                throw new InvalidOperationException("ePoslovanje document response did not include XML payload.");
            }

            return new List<ReceivedInvoice>
            {
                new ReceivedInvoice
                {
                    ElectronicId = documentId.ToString(CultureInfo.InvariantCulture),
                    InvoiceNumber = document.DocumentId ?? string.Empty,
                    ReceivedAt = ParseDate(document.InsertedOn) ?? DateTime.UtcNow,
                    SenderName = document.SupplierPartyName ?? string.Empty,
                    PayloadXml = parsed.Document
                }
            };
        }

        private async Task<InvoiceStatusResult> GetInvoiceStatusInternalAsync(string providerInvoiceId, CancellationToken cancellationToken)
        {
            if (!int.TryParse(providerInvoiceId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int documentId))
            {
                throw new ArgumentException("Provider invoice id must be a numeric document id value.", nameof(providerInvoiceId));
            }

            using var response = await _httpClient
                .GetAsync($"api/v2/document/status/{documentId}", cancellationToken)
                .ConfigureAwait(false);
            var responseJson = await ReadResponseContentAsync(response).ConfigureAwait(false);
            var document = Deserialize<DocumentStatusResponse>(responseJson);

            // An empty status body yields Unknown with a fixed message instead of an exception.
            if (document == null)
            {
                return new InvoiceStatusResult
                {
                    InvoiceNumber = string.Empty,
                    Status = InvoiceStatus.Unknown,
                    ProviderStatusCode = null,
                    ProviderMessage = "No status returned from ePoslovanje.",
                    StatusTimestamp = null
                };
            }

            // The raw numeric status is kept in ProviderStatusCode next to the mapped enum, so
            // codes that map to Unknown are still visible to callers.
            var status = MapStatus(document.Status);
            return new InvoiceStatusResult
            {
                InvoiceNumber = document.DocumentId ?? string.Empty,
                Status = status,
                ProviderStatusCode = document.Status.ToString(CultureInfo.InvariantCulture),
                ProviderMessage = document.StatusHistory != null && document.StatusHistory.Count > 0
                    ? document.StatusHistory[0].StatusText
                    : null,
                StatusTimestamp = ParseDate(document.ModifiedOn) ?? ParseDate(document.InsertedOn)
            };
        }

        /// <summary>
        /// Chooses between two forms of the same report. With a numeric ElectronicId such as
        /// "1234", it posts to "api/v2/ereporting/paid/1234". Otherwise it posts to the bare path
        /// and needs all four identifying fields. The payload carries every field in both cases.
        /// </summary>
        private async Task MarkPaidInternalAsync(MarkPaidRequest request, CancellationToken cancellationToken)
        {
            var path = "api/v2/ereporting/paid";
            var payload = new EReportingPaidRequest
            {
                DocumentId = request.DocumentId,
                IssueDate = request.IssueDate?.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                SupplierPartyId = request.SupplierPartyId,
                CustomerPartyId = request.CustomerPartyId,
                PaymentDate = request.PaymentDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                PaidAmount = request.PaymentAmount,
                PaymentType = request.PaymentType
            };

            // int.TryParse returns false for a null or blank ElectronicId, so those requests fall
            // through to the field validation below.
            if (int.TryParse(request.ElectronicId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int documentId))
            {
                path = $"api/v2/ereporting/paid/{documentId}";
            }
            else if (string.IsNullOrWhiteSpace(request.DocumentId)
                || !request.IssueDate.HasValue
                || string.IsNullOrWhiteSpace(request.SupplierPartyId)
                || string.IsNullOrWhiteSpace(request.CustomerPartyId))
            {
                throw new ArgumentException("For ePoslovanje markPaid without ElectronicId, DocumentId, IssueDate, SupplierPartyId and CustomerPartyId are required.", nameof(request));
            }

            await PostJsonAsync(path, payload, cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// The reason is checked first, because both the status change and the report send it.
        /// </summary>
        private async Task RejectInternalAsync(RejectInvoiceRequest request, CancellationToken cancellationToken)
        {
            if (string.IsNullOrWhiteSpace(request.RejectionReason))
            {
                throw new ArgumentException("RejectionReason is required for ePoslovanje reject.", nameof(request));
            }

            var path = "api/v2/ereporting/rejected";
            var payload = new EReportingRejectedRequest
            {
                DocumentId = request.DocumentId,
                IssueDate = request.IssueDate?.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                SupplierPartyId = request.SupplierPartyId,
                CustomerPartyId = request.CustomerPartyId,
                RejectionDate = request.RejectionDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                RejectionType = (int)request.RejectionType,
                RejectionReason = request.RejectionReason
            };

            // With a numeric ElectronicId, two POSTs run in order: the document status change,
            // then the report. If the report fails, the status change has already been applied.
            if (int.TryParse(request.ElectronicId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int documentId))
            {
                await ChangeDocumentStatusToRejectedAsync(documentId, request.RejectionReason, cancellationToken).ConfigureAwait(false);
                path = $"api/v2/ereporting/rejected/{documentId}";
            }
            else if (string.IsNullOrWhiteSpace(request.DocumentId)
                || !request.IssueDate.HasValue
                || string.IsNullOrWhiteSpace(request.SupplierPartyId)
                || string.IsNullOrWhiteSpace(request.CustomerPartyId))
            {
                throw new ArgumentException("For ePoslovanje reject without ElectronicId, DocumentId, IssueDate, SupplierPartyId and CustomerPartyId are required.", nameof(request));
            }

            await PostJsonAsync(path, payload, cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Status 6 is the same code that MapStatus turns into InvoiceStatus.Rejected.
        /// </summary>
        private async Task ChangeDocumentStatusToRejectedAsync(int documentId, string rejectionReason, CancellationToken cancellationToken)
        {
            var payload = new DocumentChangeStatusRequest
            {
                Status = 6,
                ChangedOn = GetCurrentUtcTimestamp(),
                Note = rejectionReason
            };

            var path = $"api/v2/document/changestatus/{documentId}";
            await PostJsonAsync(path, payload, cancellationToken).ConfigureAwait(false);
        }

        private static string GetCurrentUtcTimestamp()
        {
            // The "o" format of a UTC DateTime ends in "Z" and keeps fractional seconds to seven
            // digits.
            return DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture);
        }

        private static string BuildIncomingDocumentsPath(DateTime? since)
        {
            const string basePath = "api/v2/document/incoming";
            if (!since.HasValue)
            {
                return basePath;
            }

            // The round-trip format carries the DateTime's Kind: Utc ends in "Z", Local adds an
            // offset such as "+01:00", and Unspecified has neither. EscapeDataString encodes the
            // colons and any "+" so the value survives as a query parameter.
            var encodedSince = Uri.EscapeDataString(since.Value.ToString("o", CultureInfo.InvariantCulture));
            return string.Format(CultureInfo.InvariantCulture, "{0}?insertedFrom={1}", basePath, encodedSince);
        }

        /// <summary>
        /// Shared by the incoming-list query. Unlike the ReceivedInvoice mappings, it leaves
        /// ReceivedAt null when the date is missing, instead of using the current time.
        /// </summary>
        private static IncomingInvoiceInfo MapIncomingInvoiceInfo(DocumentStatusResponse document)
        {
            var statusName = document.StatusHistory != null && document.StatusHistory.Count > 0
                ? document.StatusHistory[0].StatusText
                : null;

            return new IncomingInvoiceInfo
            {
                ElectronicId = document.Id.ToString(CultureInfo.InvariantCulture),
                InvoiceNumber = document.DocumentId ?? string.Empty,
                ReceivedAt = ParseDate(document.InsertedOn),
                IssuedAt = ParseDate(document.IssuedOn),
                SenderName = document.SupplierPartyName ?? string.Empty,
                SenderVatId = document.SupplierPartyVATId ?? string.Empty,
                ReceiverName = document.CustomerPartyName ?? string.Empty,
                ReceiverVatId = document.CustomerPartyVATId ?? string.Empty,
                Amount = document.Amount,
                Currency = document.Currency ?? string.Empty,
                ProviderStatusCode = document.Status.ToString(CultureInfo.InvariantCulture),
                ProviderStatusName = statusName
            };
        }

        /// <summary>
        /// Returns the raw response body so that callers can deserialize only when they need the
        /// reply. Both the content and the response are disposed once the body has been read.
        /// </summary>
        private async Task<string> PostJsonAsync(string path, object payload, CancellationToken cancellationToken)
        {
            var json = JsonConvert.SerializeObject(payload, _serializerSettings);
            using (var content = new StringContent(json, Encoding.UTF8, "application/json"))
            using (var response = await _httpClient.PostAsync(path, content, cancellationToken).ConfigureAwait(false))
            {
                return await ReadResponseContentAsync(response).ConfigureAwait(false);
            }
        }

        private async Task<string> ReadResponseContentAsync(HttpResponseMessage response)
        {
            // The body is read before the status is checked, so the exception text for a failed
            // call includes the service's error response.
            var responseBody = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            if (!response.IsSuccessStatusCode)
            {
                throw new InvalidOperationException($"ePoslovanje request failed ({(int)response.StatusCode}). Response: {responseBody}");
            }

            return responseBody;
        }

        /// <summary>
        /// A blank body gives default(T), which is null for the reference types used here. Callers
        /// rely on that to mean "nothing returned". Malformed JSON still throws a JsonException.
        /// </summary>
        private T Deserialize<T>(string json)
        {
            if (string.IsNullOrWhiteSpace(json))
            {
                return default(T);
            }

            return JsonConvert.DeserializeObject<T>(json, _serializerSettings);
        }

        private string GetRequiredSetting(string key)
        {
            var value = GetOptionalSetting(key);
            if (string.IsNullOrWhiteSpace(value))
            {
                throw new InvalidOperationException($"ePoslovanje setting '{key}' is required.");
            }

            return value;
        }

        private static string GetRequiredOption(string value, string optionName)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                throw new InvalidOperationException($"ePoslovanje option '{optionName}' is required.");
            }

            return value;
        }

        private string GetOptionalSetting(string key)
        {
            if (_options.AdditionalSettings == null)
            {
                return null;
            }

            // A missing settings dictionary and a missing key both give null. Key lookup follows
            // whatever comparer the dictionary was built with.
            return _options.AdditionalSettings.TryGetValue(key, out var value) ? value : null;
        }

        private bool? GetOptionalBooleanSetting(string key)
        {
            var value = GetOptionalSetting(key);
            if (string.IsNullOrWhiteSpace(value))
            {
                return null;
            }

            // bool.TryParse accepts "true" or "false" in any letter case, with surrounding
            // whitespace. Anything else, for example "yes" or "1", is treated as unset.
            return bool.TryParse(value, out var parsed) ? parsed : (bool?)null;
        }

        private static DateTime? ParseDate(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return null;
            }

            // With AssumeLocal, a string without an offset is read as local time. A string with an
            // offset or "Z" is converted to local time. The results therefore carry the local
            // Kind.
            return DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out var result)
                ? result
                : (DateTime?)null;
        }

        /// <summary>
        /// Several provider codes collapse onto one unified state, for example 5, 7 and 8 all
        /// become Accepted. Unlisted codes, including 0 from a missing status, become Unknown.
        /// </summary>
        private static InvoiceStatus MapStatus(int status)
        {
            switch (status)
            {
                case 1:
                case 2:
                case 3:
                    return InvoiceStatus.Pending;
                case 4:
                    return InvoiceStatus.Delivered;
                case 5:
                case 7:
                case 8:
                    return InvoiceStatus.Accepted;
                case 6:
                    return InvoiceStatus.Rejected;
                default:
                    return InvoiceStatus.Unknown;
            }
        }

        /// <summary>
        /// Only Status is read by PingAsync. Any other fields in the reply are ignored when
        /// deciding what to return.
        /// </summary>
        private sealed class PingResponse
        {
            public string Status { get; set; }

            public string Message { get; set; }
        }

        private sealed class DocumentSendRequest
        {
            public string Document { get; set; }

            public string SoftwareId { get; set; }
            public bool? SendAsEmail { get; set; }
        }

        /// <summary>
        /// Id is the value returned to callers as ElectronicId. The remaining fields are
        /// deserialized but not read.
        /// </summary>
        private sealed class DocumentSendResponse
        {
            public int Id { get; set; }

            public string InsertedOn { get; set; }

            public string Message { get; set; }
        }

        private sealed class AccountApiKeyRequest
        {
            public string Username { get; set; }

            public string Password { get; set; }

            public string VatId { get; set; }

            public string SoftwareId { get; set; }
        }

        /// <summary>
        /// GetApiKeyAsync throws when this is null or ApiKey is blank.
        /// </summary>
        private sealed class AccountApiKeyResponse
        {
            public string ApiKey { get; set; }
        }

        /// <summary>
        /// Document holds the invoice XML as a string, and it becomes PayloadXml in
        /// ReceivedInvoice.
        /// </summary>
        private sealed class DocumentGetResponse
        {
            public string Document { get; set; }
        }

        /// <summary>
        /// Shared by the incoming-list endpoint and the single status endpoint. Id and Status are
        /// non-nullable ints, so missing values read as 0, and the code treats a 0 Id as "no
        /// document". Dates stay as strings until ParseDate reads them.
        /// </summary>
        private sealed class DocumentStatusResponse
        {
            public int Id { get; set; }

            public string InsertedOn { get; set; }

            public string ModifiedOn { get; set; }

            public string DocumentId { get; set; }

            public string DocumentType { get; set; }

            public string IssuedOn { get; set; }

            public decimal? Amount { get; set; }

            public string Currency { get; set; }

            public string SupplierPartyName { get; set; }

            public string SupplierPartyVATId { get; set; }

            public string SupplierPartyBusinessUnit { get; set; }

            public string SupplierPartyGLN { get; set; }

            public string CustomerPartyName { get; set; }

            public string CustomerPartyVATId { get; set; }

            public string CustomerPartyBusinessUnit { get; set; }

            public string CustomerPartyGLN { get; set; }

            public int Status { get; set; }

            public List<DocumentStatusHistory> StatusHistory { get; set; }
        }

        /// <summary>
        /// Only StatusText from the first entry is used, as the provider message or status name.
        /// </summary>
        private sealed class DocumentStatusHistory
        {
            public int Status { get; set; }

            public string StatusText { get; set; }

            public string CreatedOn { get; set; }

            public decimal? PartialPaymentAmount { get; set; }

            public string Note { get; set; }
        }

        /// <summary>
        /// Serialized in camelCase, so PaidAmount goes out as "paidAmount". PaymentType is
        /// forwarded unchanged from the request.
        /// </summary>
        private sealed class EReportingPaidRequest
        {
            public string DocumentId { get; set; }

            public string IssueDate { get; set; }

            public string SupplierPartyId { get; set; }

            public string CustomerPartyId { get; set; }

            public string PaymentDate { get; set; }

            public decimal PaidAmount { get; set; }

            public int PaymentType { get; set; }
        }

        /// <summary>
        /// RejectionType holds the integer value of the request's enum, which RejectAsync has
        /// already checked as defined.
        /// </summary>
        private sealed class EReportingRejectedRequest
        {
            public string DocumentId { get; set; }

            public string IssueDate { get; set; }

            public string SupplierPartyId { get; set; }

            public string CustomerPartyId { get; set; }

            public string RejectionDate { get; set; }

            public int RejectionType { get; set; }

            public string RejectionReason { get; set; }
        }

        /// <summary>
        /// Body of the document status-change call. ChangedOn is an ISO round-trip UTC string, and
        /// Note carries the rejection reason.
        /// </summary>
        private sealed class DocumentChangeStatusRequest
        {
            public int Status { get; set; }

            public string ChangedOn { get; set; }

            public string Note { get; set; }
        }
    }
}
